' Stand-in for Autodesk Inventor's application object model: the Application and its services
' (documents, views, transactions, commands, ribbon, add-ins, the STL translator), as the project
' calls them. A plain stand-in written from the project's calls, not the real API; InventorHost
' creates it and shows its ribbon buttons. Part files and modelling: Model.vb.
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Mimics Inventor's application objects. Application creates Documents and CommandManager with a
''' reference back to itself. Documents makes each visible document it opens or adds the
''' ActiveDocument, and CommandManager.Pick reads that document's first body. Ribbon collections are
''' looked up by internal name, and ButtonDefinition.Execute raises OnExecute only while the
''' definition is enabled.
''' </summary>
Public Enum DocumentTypeEnum
    kPartDocumentObject
    kUnknownDocumentObject
End Enum

Public Enum SystemOfMeasureEnum
    kDefaultSystemOfMeasure
    kEnglishSystemOfMeasure
    kMetricSystemOfMeasure
End Enum

Public Enum DraftingStandardEnum
    kDefault_DraftingStandard
    kANSI_DraftingStandard
    kISO_DraftingStandard
End Enum

Public Enum UnitsTypeEnum
    kCentimeterLengthUnits
    kMillimeterLengthUnits
    kInchLengthUnits
End Enum

Public Enum ValueTypeEnum
    kStringType
    kDoubleType
    kIntegerType
End Enum

Public Enum SelectionFilterEnum
    kPartFaceFilter
    kPartFaceCylindricalFilter
    kPartEdgeFilter
    kPartEdgeCircularFilter
End Enum

Public Enum IOMechanismEnum
    kFileBrowseIOMechanism
    kUnspecifiedIOMechanism
End Enum

Public Enum CommandTypesEnum
    kNonShapeEditCmdType
    kShapeEditCmdType
End Enum

Public Enum ButtonDisplayEnum
    kDisplayTextInLearningMode
    kAlwaysDisplayText
    kNoTextWithIcon
End Enum

Public Interface ApplicationAddInServer
    Sub Activate(AddInSiteObject As ApplicationAddInSite, FirstTime As Boolean)
    Sub Deactivate()
    Sub ExecuteCommand(CommandID As Integer)
    ReadOnly Property Automation As Object
End Interface

Public Class ApplicationAddInSite
    Public Sub New(application As Application)
        Me.Application = application
    End Sub

    Public ReadOnly Property Application As Application
End Class

Public Class Application
    Friend activeDoc As Document

    Public Sub New()
        Documents = New Documents(Me)
        CommandManager = New CommandManager(Me)
    End Sub

    ''' <summary>The host window's handle; InventorHost sets it when its window exists.</summary>
    Public Property MainFrameHWND As Integer
    Public Property StatusBarText As String = ""
    Public ReadOnly Property SoftwareVersion As New SoftwareVersion()
    Public ReadOnly Property Documents As Documents
    Public ReadOnly Property CommandManager As CommandManager
    Public ReadOnly Property FileManager As New FileManager()
    Public ReadOnly Property ActiveView As New View()
    Public ReadOnly Property TransientBRep As New TransientBRep()
    Public ReadOnly Property TransientGeometry As New TransientGeometry()
    Public ReadOnly Property TransientObjects As New TransientObjects()
    Public ReadOnly Property UserInterfaceManager As New UserInterfaceManager()
    Public ReadOnly Property TransactionManager As New TransactionManager()
    Public ReadOnly Property ApplicationAddIns As New ApplicationAddIns()

    Public ReadOnly Property ActiveDocument As Document
        Get
            Return activeDoc
        End Get
    End Property
End Class

Public Class SoftwareVersion
    ''' <summary>
    ''' Both version values are fixed here, whereas Inventor reports the release actually running.
    ''' </summary>
    Public Property Major As Integer = 30
    Public ReadOnly Property DisplayVersion As String = "2026"
End Class

Public Class View
    ''' <summary>
    ''' Fit and Update do nothing here; in Inventor they fit the model into the view and redraw it.
    ''' </summary>
    Public Sub Fit(Optional DoTransition As Boolean = True)
    End Sub

    Public Sub Update()
    End Sub
End Class

Public Class FileManager
    ''' <summary>
    ''' The template path for the document type and measure; Documents.Add reads it when that file
    ''' exists and otherwise starts an empty part.
    ''' </summary>
    Public Function GetTemplateFile(DocumentType As DocumentTypeEnum, Optional SystemOfMeasure As SystemOfMeasureEnum = SystemOfMeasureEnum.kDefaultSystemOfMeasure,
                                    Optional DraftingStandard As DraftingStandardEnum = DraftingStandardEnum.kDefault_DraftingStandard,
                                    Optional CustomData As Object = Nothing) As String
        ' DraftingStandard and CustomData are ignored here, and any measure other than English
        ' gives the millimetre template; Inventor's result also depends on the drafting standard.
        Dim folder = Path.Combine(Path.GetDirectoryName(GetType(FileManager).Assembly.Location), "Templates")
        Return Path.Combine(folder, If(SystemOfMeasure = SystemOfMeasureEnum.kEnglishSystemOfMeasure, "Standard (in).ipt", "Standard (mm).ipt"))
    End Function
End Class

Public Class Documents
    Inherits ItemList(Of Document)
    Private ReadOnly app As Application
    Private created As Integer

    Friend Sub New(application As Application)
        app = application
    End Sub

    ''' <summary>Reads a part file (JSON, see Model.vb); a visible document becomes the active one.</summary>
    Public Function Open(FullDocumentName As String, Optional OpenVisible As Boolean = True) As Document
        Dim doc = New PartDocument(app, OpenVisible)
        doc.Load(File.ReadAllText(FullDocumentName))
        doc.FullFileName = Path.GetFullPath(FullDocumentName)
        doc.DisplayName = Path.GetFileName(FullDocumentName)
        Return Register(doc)
    End Function

    Public Function Add(DocumentType As DocumentTypeEnum, Optional TemplateFileName As String = "", Optional CreateVisible As Boolean = True) As Document
        ' Only part documents can be added here, whereas Inventor also creates assemblies,
        ' drawings and other document types.
        If DocumentType <> DocumentTypeEnum.kPartDocumentObject Then Throw New NotSupportedException("The stand-in makes part documents only.")
        Dim doc = New PartDocument(app, CreateVisible)
        If Not String.IsNullOrEmpty(TemplateFileName) AndAlso File.Exists(TemplateFileName) Then doc.Load(File.ReadAllText(TemplateFileName))
        created += 1
        doc.DisplayName = "Part" & created.ToString()
        Return Register(doc)
    End Function

    Private Function Register(doc As Document) As Document
        List.Add(doc)
        If doc.Visible Then app.activeDoc = doc
        Return doc
    End Function
End Class

Public Class TransactionManager
    Public Function StartTransaction(Document As Object, DisplayName As String) As Transaction
        Return New Transaction(DirectCast(Document, PartDocument), DisplayName)
    End Function
End Class

''' <summary>Abort puts the document back as it was when the transaction started.</summary>
Public Class Transaction
    Private ReadOnly doc As PartDocument
    Private ReadOnly before As String

    Friend Sub New(document As PartDocument, name As String)
        doc = document
        DisplayName = name
        before = document.Serialize()
    End Sub

    Public ReadOnly Property DisplayName As String

    ''' <summary>
    ''' End does nothing here; in Inventor it commits the transaction as one undo step.
    ''' </summary>
    Public Sub [End]()
    End Sub

    Public Sub Abort()
        doc.Load(before)
    End Sub
End Class

Public Class TransientObjects
    ''' <summary>
    ''' Both collection factories ignore the Collection argument and start empty, whereas Inventor
    ''' copies the given objects into the new collection.
    ''' </summary>
    Public Function CreateObjectCollection(Optional Collection As Object = Nothing) As ObjectCollection
        Return New ObjectCollection()
    End Function

    Public Function CreateFaceCollection(Optional Collection As Object = Nothing) As FaceCollection
        Return New FaceCollection()
    End Function

    Public Function CreateTranslationContext() As TranslationContext
        Return New TranslationContext()
    End Function

    Public Function CreateNameValueMap() As NameValueMap
        Return New NameValueMap()
    End Function

    Public Function CreateDataMedium() As DataMedium
        Return New DataMedium()
    End Function
End Class

Public Class TranslationContext
    Public Property Type As IOMechanismEnum = IOMechanismEnum.kUnspecifiedIOMechanism
End Class

Public Class DataMedium
    Public Property FileName As String = ""
End Class

Public Class NameValueMap
    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Count As Integer
        Get
            Return values.Count
        End Get
    End Property

    Public Property Value(Name As String) As Object
        Get
            Dim v As Object = Nothing
            Return If(values.TryGetValue(Name, v), v, Nothing)
        End Get
        Set(v As Object)
            values(Name) = v
        End Set
    End Property

    Public Sub Add(Name As String, Value As Object)
        values.Add(Name, Value)
    End Sub
End Class

Public Class UserInterfaceManager
    Public Property UserInteractionDisabled As Boolean
    Public ReadOnly Property Ribbons As New Ribbons()
End Class

''' <summary>Ribbons, tabs, panels and commands, also by internal name; a ribbon or tab asked for and missing is made.</summary>
Public Class NamedList(Of T)
    Inherits ItemList(Of T)
    Private ReadOnly make As Func(Of String, T)
    Private ReadOnly nameOf_ As Func(Of T, String)

    Friend Sub New(make As Func(Of String, T), nameOf_ As Func(Of T, String))
        Me.make = make
        Me.nameOf_ = nameOf_
    End Sub

    Default Public Overloads ReadOnly Property Item(Name As String) As T
        Get
            Dim found = List.Find(Function(x) nameOf_(x) = Name)
            ' Inventor fails instead when asked for a ribbon or tab name it does not have.
            If found Is Nothing AndAlso make IsNot Nothing Then
                found = make(Name)
                List.Add(found)
            End If
            If found Is Nothing Then Throw New ArgumentException("No item named " & Name & ".")
            Return found
        End Get
    End Property
End Class

Public Class Ribbons
    Inherits NamedList(Of Ribbon)

    Friend Sub New()
        MyBase.New(Function(n) New Ribbon With {.InternalName = n}, Function(r) r.InternalName)
    End Sub
End Class

Public Class Ribbon
    Public Property InternalName As String
    Public ReadOnly Property RibbonTabs As New RibbonTabs()
End Class

Public Class RibbonTabs
    Inherits NamedList(Of RibbonTab)

    Friend Sub New()
        MyBase.New(Function(n) New RibbonTab With {.InternalName = n}, Function(t) t.InternalName)
    End Sub
End Class

Public Class RibbonTab
    Public Property InternalName As String
    Public ReadOnly Property RibbonPanels As New RibbonPanels()
End Class

Public Class RibbonPanels
    Inherits NamedList(Of RibbonPanel)

    Friend Sub New()
        MyBase.New(Nothing, Function(p) p.InternalName)
    End Sub

    Public Function Add(DisplayName As String, InternalName As String, ClientId As String, Optional TargetControlInternalName As String = "", Optional InsertBeforeTargetControl As Boolean = False) As RibbonPanel
        ' ClientId, TargetControlInternalName and InsertBeforeTargetControl are ignored, so the
        ' panel always goes last; Inventor places it next to the target control.
        If List.Exists(Function(p) p.InternalName = InternalName) Then Throw New ArgumentException("Panel " & InternalName & " already exists.")
        Dim panel As New RibbonPanel(Me) With {.DisplayName = DisplayName, .InternalName = InternalName}
        List.Add(panel)
        Return panel
    End Function
End Class

Public Class RibbonPanel
    Private ReadOnly owner As RibbonPanels

    Friend Sub New(panels As RibbonPanels)
        owner = panels
    End Sub

    Public Property DisplayName As String
    Public Property InternalName As String
    Public ReadOnly Property CommandControls As New CommandControls()

    Public Sub Delete()
        owner.List.Remove(Me)
    End Sub
End Class

Public Class CommandControls
    Inherits NamedList(Of CommandControl)

    Friend Sub New()
        MyBase.New(Nothing, Function(c) c.ControlDefinition.InternalName)
    End Sub

    Public Function AddButton(ButtonDefinition As ButtonDefinition, Optional UseLargeIcon As Boolean = False, Optional ShowText As Boolean = True) As CommandControl
        ' UseLargeIcon and ShowText are ignored here, unlike Inventor, which sizes the button and
        ' shows its label by them.
        Dim control As New CommandControl With {.ControlDefinition = ButtonDefinition}
        List.Add(control)
        Return control
    End Function
End Class

Public Class CommandControl
    Public Property ControlDefinition As ButtonDefinition
End Class

Public Delegate Sub ButtonDefinitionSink_OnExecuteEventHandler(Context As NameValueMap)

Public Class ControlDefinitions
    Inherits NamedList(Of ButtonDefinition)

    Friend Sub New()
        MyBase.New(Nothing, Function(b) b.InternalName)
    End Sub

    Public Function AddButtonDefinition(DisplayName As String, InternalName As String, Classification As CommandTypesEnum,
                                        Optional ClientId As Object = Nothing, Optional DescriptionText As String = "",
                                        Optional ToolTipText As String = "", Optional StandardIcon As Object = Nothing,
                                        Optional LargeIcon As Object = Nothing,
                                        Optional ButtonDisplay As ButtonDisplayEnum = ButtonDisplayEnum.kDisplayTextInLearningMode) As ButtonDefinition
        ' Classification, ClientId and ButtonDisplay are not kept here, whereas Inventor stores
        ' them on the definition.
        If List.Exists(Function(b) b.InternalName = InternalName) Then Throw New ArgumentException("Control definition " & InternalName & " already exists.")
        Dim button As New ButtonDefinition(Me) With {
            .DisplayName = DisplayName, .InternalName = InternalName, .DescriptionText = DescriptionText,
            .ToolTipText = ToolTipText, .StandardIcon = StandardIcon, .LargeIcon = LargeIcon}
        List.Add(button)
        Return button
    End Function
End Class

Public Class ButtonDefinition
    Private ReadOnly owner As ControlDefinitions

    Friend Sub New(definitions As ControlDefinitions)
        owner = definitions
    End Sub

    Public Event OnExecute As ButtonDefinitionSink_OnExecuteEventHandler
    Public Property DisplayName As String
    Public Property InternalName As String
    Public Property DescriptionText As String
    Public Property ToolTipText As String
    Public Property StandardIcon As Object
    Public Property LargeIcon As Object
    Public Property Enabled As Boolean = True

    ''' <summary>Runs the command, as a click on one of its controls does.</summary>
    Public Sub Execute()
        If Enabled Then RaiseEvent OnExecute(New NameValueMap())
    End Sub

    Public Sub Delete()
        owner.List.Remove(Me)
        Enabled = False
    End Sub
End Class

Public Class CommandManager
    Private ReadOnly app As Application

    Friend Sub New(application As Application)
        app = application
    End Sub

    Public ReadOnly Property ControlDefinitions As New ControlDefinitions()

    ''' <summary>
    ''' Lists the active part's faces or edges that fit the filter in a small modal list; the chosen
    ''' one is returned, Nothing on cancel.
    ''' </summary>
    Public Function Pick(SelectionFilter As SelectionFilterEnum, Prompt As String) As Object
        ' Unlike Inventor's Pick, which waits for a selection in the graphics window, only the
        ' active part's first body is searched here.
        Dim part = TryCast(app.ActiveDocument, PartDocument)
        Dim candidates As New List(Of Object)
        If part IsNot Nothing AndAlso part.Bodies.Count > 0 Then
            For Each f In part.Bodies(0).FaceList
                If SelectionFilter = SelectionFilterEnum.kPartFaceFilter OrElse
                   (SelectionFilter = SelectionFilterEnum.kPartFaceCylindricalFilter AndAlso f.SurfaceType = SurfaceTypeEnum.kCylinderSurface) Then candidates.Add(f)
                If SelectionFilter = SelectionFilterEnum.kPartEdgeFilter OrElse SelectionFilter = SelectionFilterEnum.kPartEdgeCircularFilter Then
                    For Each e As Edge In f.Edges
                        If (SelectionFilter = SelectionFilterEnum.kPartEdgeFilter OrElse e.GeometryType = CurveTypeEnum.kCircleCurve) AndAlso
                           Not candidates.Exists(Function(c) DirectCast(c, Edge).SameAs(e)) Then candidates.Add(e)
                    Next
                End If
            Next
        End If
        Using dialog As New Form With {.Text = Prompt, .Width = 620, .Height = 420, .StartPosition = FormStartPosition.CenterParent,
                                       .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
            Dim list As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
            For i = 0 To candidates.Count - 1
                list.Items.Add((i + 1).ToString() & ". " & candidates(i).ToString())
            Next
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim ok As New Button With {.Text = "Select", .DialogResult = DialogResult.OK}
            buttons.Controls.AddRange({cancel, ok})
            dialog.Controls.AddRange({list, buttons})
            dialog.AcceptButton = ok
            dialog.CancelButton = cancel
            AddHandler list.DoubleClick, Sub() dialog.DialogResult = DialogResult.OK
            If dialog.ShowDialog(New HostWindow(app.MainFrameHWND)) <> DialogResult.OK OrElse list.SelectedIndex < 0 Then Return Nothing
            Return candidates(list.SelectedIndex)
        End Using
    End Function

    Private Class HostWindow
        Implements IWin32Window

        Public Sub New(handle As Integer)
            Me.Handle = New IntPtr(handle)
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
    End Class
End Class

Public Class ApplicationAddIns
    ''' <summary>
    ''' Only these two translator add-ins exist here, so ItemById throws for any other ClientId,
    ''' whereas Inventor lists every installed add-in.
    ''' </summary>
    Private ReadOnly list As New List(Of ApplicationAddIn) From {New TranslatorAddIn("{533E9A98-FC3B-11D4-8E7E-0010B541CD80}", "Translator: STL"),
        New TranslatorAddIn("{81CA7D27-2DBE-4058-8188-9136F85FC859}", "Translator: STL Import", False)}

    Public Function ItemById(ClientId As String) As ApplicationAddIn
        Dim found = list.Find(Function(a) String.Equals(a.ClientId, ClientId, StringComparison.OrdinalIgnoreCase))
        If found Is Nothing Then Throw New ArgumentException("No add-in " & ClientId & ".")
        Return found
    End Function
End Class

Public Class ApplicationAddIn
    Friend Sub New(id As String, name As String)
        ClientId = id
        DisplayName = name
    End Sub

    Public ReadOnly Property ClientId As String
    Public ReadOnly Property DisplayName As String
    Public Property Activated As Boolean

    Public Sub Activate()
        Activated = True
    End Sub
End Class

''' <summary>
''' The STL translator: writes the part's bodies as the 12 triangles of their range box, in the
''' units the options ask for (ExportUnits 2 in, 4 cm, 5 mm, 6 m), as binary STL (OutputFileType 0).
''' The STL import translator offers no save options.
''' </summary>
Public Class TranslatorAddIn
    Inherits ApplicationAddIn

    Private ReadOnly saves As Boolean

    Friend Sub New(id As String, name As String, Optional saves As Boolean = True)
        MyBase.New(id, name)
        Me.saves = saves
    End Sub

    Public Function HasSaveCopyAsOptions(SourceObject As Object, Context As TranslationContext, Options As NameValueMap) As Boolean
        If Not saves OrElse Not TypeOf SourceObject Is PartDocument Then Return False
        For Each pair In {("Resolution", CObj(1)), ("ExportUnits", CObj(4)), ("OutputFileType", CObj(0)), ("ExportFileStructure", CObj(0)), ("ExportColor", CObj(True))}
            If Options.Value(pair.Item1) Is Nothing Then Options.Value(pair.Item1) = pair.Item2
        Next
        Return True
    End Function

    Public Sub SaveCopyAs(SourceObject As Object, Context As TranslationContext, Options As NameValueMap, TargetData As DataMedium)
        If Not Activated Then Throw New InvalidOperationException("The translator is not activated.")
        Dim part = DirectCast(SourceObject, PartDocument)
        If CInt(If(Options.Value("OutputFileType"), 0)) <> 0 Then Throw New NotSupportedException("The stand-in writes binary STL only.")
        If part.Bodies.Count = 0 Then Throw New InvalidOperationException("The part has no body to export.")
        ' Inventor's STL translator tessellates the actual faces; here all bodies are reduced to
        ' one overall range box, and Resolution, ExportFileStructure and ExportColor have no
        ' effect.
        Dim box = part.Bodies(0).PreciseRangeBox
        For Each b In part.Bodies
            box = box.Union(b.PreciseRangeBox)
        Next
        Dim scale As Double
        Select Case CInt(If(Options.Value("ExportUnits"), 4))
            Case 2 : scale = 1 / 2.54
            Case 4 : scale = 1
            Case 5 : scale = 10
            Case 6 : scale = 0.01
            Case Else : Throw New ArgumentException("Unsupported ExportUnits.")
        End Select
        Dim lo = {box.MinPoint.X * scale, box.MinPoint.Y * scale, box.MinPoint.Z * scale}
        Dim hi = {box.MaxPoint.X * scale, box.MaxPoint.Y * scale, box.MaxPoint.Z * scale}
        ' Corner i has bit 0 → x, bit 1 → y, bit 2 → z at the high side; two triangles per side.
        Dim corner = Function(i As Integer) New Single() {CSng(If((i And 1) = 0, lo(0), hi(0))), CSng(If((i And 2) = 0, lo(1), hi(1))), CSng(If((i And 4) = 0, lo(2), hi(2)))}
        Dim triangles = {0, 2, 1, 1, 2, 3, 4, 5, 6, 5, 7, 6, 0, 1, 4, 1, 5, 4, 2, 6, 3, 3, 6, 7, 0, 4, 2, 2, 4, 6, 1, 3, 5, 3, 7, 5}
        Using w As New BinaryWriter(File.Create(TargetData.FileName))
            w.Write(New Byte(79) {})
            w.Write(CUInt(12))
            For t = 0 To 11
                w.Write(New Byte(11) {})
                For k = 0 To 2
                    For Each c In corner(triangles(3 * t + k))
                        w.Write(c)
                    Next
                Next
                w.Write(CUShort(0))
            Next
        End Using
    End Sub
End Class
