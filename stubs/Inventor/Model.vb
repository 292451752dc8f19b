' Stand-in for Autodesk Inventor's part model: documents, bodies, faces, edges, features, sketches
' and transient B-rep, as the project calls them. A plain stand-in written from the project's
' calls, not the real API: there is no B-rep, only bookkeeping.
'
' PART FILE (.ipt here is plain JSON; Documents.Open reads it, PartDocument.SaveAs writes it).
' Lengths in cm, volumes in cm³, thread pitch in mm (as Inventor gives them); enums by name.
' {
'   "LengthUnits": "kMillimeterLengthUnits",                 (display only)
'   "Bodies": [ {                                            (one solid body)
'     "Volume": 1.23, "RangeBox": {"MinPoint": {"X":..,"Y":..,"Z":..}, "MaxPoint": {..}},
'     "Faces": [                                             (numbered from 1 in the refs below)
'       {"SurfaceType": "kCylinderSurface", "BasePoint": {..}, "Axis": {..}, "Radius": 0.4,
'        "Low": 0, "High": 2, "Bore": false},   axial extent Low..High from BasePoint along Axis;
'                   its rims are circles there; Bore = material outside (a hole), else inside
'       {"SurfaceType": "kPlaneSurface", "Edges": [ {"GeometryType": "kCircleCurve", "Center": {..},
'        "Normal": {..}, "Radius": 0.4}, {"GeometryType": "kLineSegmentCurve", "Start": {..},
'        "End": {..}} ]}                        any face may list its edges; a cylinder without
'                                               them gets its two rims
'     ] } ],
'   "Features": [                                            (in model order)
'     {"Name": "Extrusion1"},                                (any other feature; "Suppressed",
'                                                             "HealthStatus" as for all features)
'     {"Kind": "Thread", "Name": "Thread1", "FullDepth": false, "ThreadDepth": {"Value": 1.2},
'      "ThreadOffset": {"Value": 0}, "ThreadedFaces": [2], "StartEdges": [{"Face": 2, "Edge": 2}],
'      "ThreadInfo": {"ThreadDesignation": "M8x1.25", "ThreadType": "ISO Metric profile",
'        "ThreadTypeIdentifier": "..", "Pitch": 1.25, "Metric": true, "Internal": false,
'        "RightHanded": true, "ThreadBasePoints": [{..}], "ThreadDirection": {..}}},
'     {"Kind": "Hole", "Name": "Hole1", "Tapped": true, "HoleCenterPoints": [{..}], "SideFaces": [3],
'      "TapInfo": { same as ThreadInfo, plus "FullThreadDepth": false, "ThreadDepth": {"Value": 0.8}}},
'     {"Kind": "CircularPattern" | "RectangularPattern" | "SketchDrivenPattern" | "Mirror",
'      "Name": "..", "ParentFeatures": ["Hole1"] (a feature's name, or "Body" for the body),
'      "Elements": [{"Suppressed": false, "Faces": [4], "Transform": [16 numbers row by row,
'        translation in the 4th column]}]}              (element 1 is the seed)
'     Features made by modelling calls are saved by Kind and name only.
'   ],
'   "AttributeSets": [{"Name": "..", "Attributes": [{"Name": "..", "ValueType": "kStringType",
'     "Value": ".."}]}]
' }
'
' MODELLING. Bodies made by modelling calls (revolve, coil, cylinder) remember the solid of
' revolution they fill (axis, axial and radial range). A full revolve has the volume of its profile
' swept once (Pappus: area × 2π × centroid radius), a coil that times its turns. A cut removes, and
' a join adds, the part of the tool that the target's material holds (resp. lacks): read from the
' target's coaxial cylinder face nearest the tool (Bore or not), else from the body's own solid of
' revolution, else from how much of the tool's range box lies in the target's. Faces do not change
' with cuts or joins, and the range box only grows by joins. A transient intersect trims a coil to
' the other solid's axial range; coil edges are helices of the coil's pitch, radius and turning
' sense.
Imports System.IO

''' <summary>
''' Imitates the part side of the Inventor object model with bookkeeping numbers in place of
''' geometry: a PartDocument owns lists of bodies, features and attribute sets, and the wrapper
''' collections read and change those same lists. Modelling calls go from a work plane and sketch
''' lines, through a closed Profile and its ProfileSection about an axis line, to a Sweep and the
''' SurfaceBody it builds. ModelledFeature.Apply then joins, cuts or intersects that body into the
''' document's first body through SurfaceBody.Combine, which moves the volume by an estimated share
''' of the tool. Features read from a file name faces by number in that first body, so their face
''' and edge accessors only work once Load has given each feature its document.
''' </summary>
Public Enum SurfaceTypeEnum
    kCylinderSurface
    kPlaneSurface
    kConeSurface
    kBSplineSurface
    kUnknownSurface
End Enum

Public Enum CurveTypeEnum
    kCircleCurve
    kCircularArcCurve
    kLineSegmentCurve
    kHelixCurve
    kUnknownCurve
End Enum

Public Enum HealthStatusEnum
    kUpToDateHealth
    kOutOfDateHealth
    kDriverLostHealth
    kBeyondStopNodeHealth
    kUnknownHealth
End Enum

Public Enum BooleanTypeEnum
    kBooleanTypeUnion
    kBooleanTypeDifference
    kBooleanTypeIntersect
End Enum

Public Enum PartFeatureOperationEnum
    kJoinOperation
    kCutOperation
    kIntersectOperation
End Enum

Public Enum BaseFeatureOutputTypeEnum
    kSolidOutputType
    kSurfaceOutputType
End Enum

''' <summary>An Inventor collection: Count, a default Item numbered from 1, For Each.</summary>
Public Class ItemList(Of T)
    Implements IEnumerable
    Friend List As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Integer) As T
        Get
            If Index < 1 OrElse Index > List.Count Then Throw New ArgumentException("Index " & Index.ToString() & " is out of range 1.." & List.Count.ToString() & ".")
            Return List(Index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.ToArray().GetEnumerator()
    End Function
End Class

Public Class SurfaceBodies : Inherits ItemList(Of SurfaceBody)
End Class

Public Class Faces : Inherits ItemList(Of Face)
End Class

Public Class Edges : Inherits ItemList(Of Edge)
End Class

Public Class ObjectsEnumerator : Inherits ItemList(Of Object)
End Class

Public Class ObjectCollection : Inherits ItemList(Of Object)
    Public Sub Add(Item As Object)
        List.Add(Item)
    End Sub
End Class

Public Class FaceCollection : Inherits ItemList(Of Face)
    Public Sub Add(Item As Face)
        List.Add(Item)
    End Sub
End Class

Public Class FeaturePatternElements : Inherits ItemList(Of FeaturePatternElement)
End Class

Public Class Document
    Friend ReadOnly app As Application

    Friend Sub New(application As Application, visible As Boolean)
        app = application
        Me.Visible = visible
    End Sub

    Public ReadOnly Property DocumentType As DocumentTypeEnum = DocumentTypeEnum.kPartDocumentObject
    Public ReadOnly Property Visible As Boolean
    Public Property DisplayName As String = ""
    Public Property FullFileName As String = ""
    Public Property Dirty As Boolean

    Public Sub Activate()
        app.activeDoc = Me
    End Sub

    ''' <summary>Closes without saving; the last other visible document becomes the active one.</summary>
    Public Sub Close(Optional SkipSave As Boolean = False)
        app.Documents.List.Remove(Me)
        If app.activeDoc Is Me Then app.activeDoc = app.Documents.List.FindLast(Function(d) d.Visible)
    End Sub
End Class

Public Class PartDocument
    Inherits Document
    Friend Bodies As New List(Of SurfaceBody)
    Friend Features As New List(Of PartFeature)
    Friend Sets As New List(Of AttributeSet)
    Friend Units As UnitsTypeEnum

    Friend Sub New(application As Application, visible As Boolean)
        MyBase.New(application, visible)
        ComponentDefinition = New PartComponentDefinition(Me)
    End Sub

    Public ReadOnly Property ComponentDefinition As PartComponentDefinition

    Public ReadOnly Property AttributeSets As AttributeSets
        Get
            Return New AttributeSets(Me)
        End Get
    End Property

    Public ReadOnly Property UnitsOfMeasure As UnitsOfMeasure
        Get
            Return New UnitsOfMeasure(Me)
        End Get
    End Property

    ''' <summary>Drops bodies that modelling left without volume; True when every body is sound.</summary>
    Public Function Update2(Optional AcceptErrorsAndContinue As Boolean = False) As Boolean
        ' Unlike Inventor's Update2, no feature is recomputed and AcceptErrorsAndContinue is never
        ' read; the result comes only from IsEntityValid on the bodies that remain.
        Bodies.RemoveAll(Function(b) b.VolumeCm3 <= 0)
        Return Bodies.TrueForAll(Function(b) b.IsEntityValid())
    End Function

    Public Sub SaveAs(FileName As String, SaveCopyAs As Boolean)
        File.WriteAllText(FileName, Serialize())
        If Not SaveCopyAs Then
            FullFileName = Path.GetFullPath(FileName)
            DisplayName = Path.GetFileName(FileName)
            Dirty = False
        End If
    End Sub

    Private Shared ReadOnly options As JsonSerializerOptions = JsonOptions()

    Private Shared Function JsonOptions() As JsonSerializerOptions
        Dim o As New JsonSerializerOptions With {
            .WriteIndented = True, .PropertyNameCaseInsensitive = True,
            .AllowOutOfOrderMetadataProperties = True, .ReadCommentHandling = JsonCommentHandling.Skip,
            .AllowTrailingCommas = True, .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull}
        o.Converters.Add(New JsonStringEnumConverter())
        ' Only what can be read back is written: members without a setter are the object model's.
        Dim resolver As New Metadata.DefaultJsonTypeInfoResolver()
        resolver.Modifiers.Add(Sub(info)
                                   For i = info.Properties.Count - 1 To 0 Step -1
                                       If info.Properties(i).Set Is Nothing Then info.Properties.RemoveAt(i)
                                   Next
                               End Sub)
        o.TypeInfoResolver = resolver
        Return o
    End Function

    Friend Function Serialize() As String
        Dim json = JsonSerializer.Serialize(New PartFile With {.LengthUnits = Units, .Bodies = Bodies, .Features = Features, .AttributeSets = Sets}, options)
        ' Numbers in their shortest form that reads back the same (0.65, not 0.65000000000000002).
        Return System.Text.RegularExpressions.Regex.Replace(json, "-?\d+\.\d{14,}(E[-+]?\d+)?",
            Function(m)
                Dim value = Double.Parse(m.Value, Globalization.CultureInfo.InvariantCulture)
                Dim text = value.ToString("G15", Globalization.CultureInfo.InvariantCulture)
                Return If(Double.Parse(text, Globalization.CultureInfo.InvariantCulture) = value, text, m.Value)
            End Function)
    End Function

    Friend Sub Load(json As String)
        Dim data = JsonSerializer.Deserialize(Of PartFile)(json, options)
        Units = data.LengthUnits
        Bodies = If(data.Bodies, New List(Of SurfaceBody))
        Features = If(data.Features, New List(Of PartFeature))
        Sets = If(data.AttributeSets, New List(Of AttributeSet))
        Bodies.ForEach(Sub(b) b.Bind())
        Features.ForEach(Sub(f) f.Doc = Me)
    End Sub

    ''' <summary>A body as an independent copy (the JSON round trip of the body).</summary>
    Friend Shared Function CopyOf(body As SurfaceBody) As SurfaceBody
        Dim copy = JsonSerializer.Deserialize(Of SurfaceBody)(JsonSerializer.Serialize(body, options), options)
        copy.Bind()
        Return copy
    End Function

    Private Class PartFile
        Public Property LengthUnits As UnitsTypeEnum
        Public Property Bodies As List(Of SurfaceBody)
        Public Property Features As List(Of PartFeature)
        Public Property AttributeSets As List(Of AttributeSet)
    End Class
End Class

Public Class UnitsOfMeasure
    Private ReadOnly doc As PartDocument

    Friend Sub New(document As PartDocument)
        doc = document
    End Sub

    Public Property LengthUnits As UnitsTypeEnum
        Get
            Return doc.Units
        End Get
        Set(value As UnitsTypeEnum)
            doc.Units = value
        End Set
    End Property
End Class

Public Class AttributeSets
    Implements IEnumerable
    Private ReadOnly doc As PartDocument

    Friend Sub New(document As PartDocument)
        doc = document
    End Sub

    Public ReadOnly Property NameIsUsed(AttributeSetName As String) As Boolean
        Get
            Return doc.Sets.Exists(Function(s) s.Name = AttributeSetName)
        End Get
    End Property

    Public Function Add(AttributeSetName As String, Optional CopyWithOwner As Boolean = False) As AttributeSet
        ' CopyWithOwner is never read here, whereas in Inventor it decides whether the set is
        ' copied along with its owner.
        If NameIsUsed(AttributeSetName) Then Throw New ArgumentException("Attribute set " & AttributeSetName & " already exists.")
        Dim s As New AttributeSet With {.Name = AttributeSetName}
        doc.Sets.Add(s)
        doc.Dirty = True
        Return s
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return doc.Sets.ToArray().GetEnumerator()
    End Function
End Class

Public Class AttributeSet
    Public Property Name As String
    Public Property Attributes As New List(Of Attribute)

    Public Function Add(AttributeName As String, ValueType As ValueTypeEnum, Value As Object) As Attribute
        Dim a As New Attribute With {.Name = AttributeName, .ValueType = ValueType, .Value = Value}
        Attributes.Add(a)
        Return a
    End Function
End Class

Public Class Attribute
    Public Property Name As String
    Public Property ValueType As ValueTypeEnum
    Public Property Value As Object
End Class

Public Class PartComponentDefinition
    Private ReadOnly doc As PartDocument

    Friend Sub New(document As PartDocument)
        doc = document
        Features = New PartFeatures(document)
        WorkPlanes = New WorkPlanes()
        Sketches = New PlanarSketches()
    End Sub

    Public ReadOnly Property SurfaceBodies As SurfaceBodies
        Get
            Return New SurfaceBodies With {.List = doc.Bodies}
        End Get
    End Property

    Public ReadOnly Property Features As PartFeatures
    Public ReadOnly Property WorkPlanes As WorkPlanes
    Public ReadOnly Property Sketches As PlanarSketches
End Class

Public Class SurfaceBody
    <JsonInclude, JsonPropertyName("Volume")> Friend Property VolumeCm3 As Double
    <JsonPropertyName("RangeBox")> Public Property PreciseRangeBox As Box
    <JsonInclude, JsonPropertyName("Faces")> Friend Property FaceList As New List(Of Face)
    <JsonInclude> Friend Property Sweep As Sweep

    Public ReadOnly Property IsSolid As Boolean
        Get
            Return VolumeCm3 > 0
        End Get
    End Property

    <JsonIgnore> Public ReadOnly Property Faces As Faces
        Get
            Return New Faces With {.List = FaceList}
        End Get
    End Property

    Public Function Volume(Optional Tolerance As Double = 0) As Double
        ' Tolerance is ignored and the stored number is returned as is, whereas Inventor evaluates
        ' the volume of the actual B-rep to the given tolerance.
        Return VolumeCm3
    End Function

    ''' <summary>Valid: a finite positive volume, faces, and a range box with extent on each axis.</summary>
    Public Function IsEntityValid(Optional Tolerance As Object = Nothing, Optional Level As Integer = 1, Optional ByRef Details As Object = Nothing) As Boolean
        ' Tolerance and Level are never read, and Details only receives a plain string; Inventor
        ' checks the B-rep's topology and geometry, while this tests three stored values.
        Dim b = PreciseRangeBox
        Dim valid = VolumeCm3 > 0 AndAlso Not Double.IsInfinity(VolumeCm3) AndAlso FaceList.Count > 0 AndAlso b IsNot Nothing AndAlso
                    b.MinPoint.X < b.MaxPoint.X AndAlso b.MinPoint.Y < b.MaxPoint.Y AndAlso b.MinPoint.Z < b.MaxPoint.Z
        Details = If(valid, "", "Body without volume, faces or extent.")
        Return valid
    End Function

    Friend Sub Bind()
        For Each f In FaceList
            f.Owner = Me
        Next
    End Sub

    ''' <summary>The share (0..1) of tool's volume that lies in this body's material.</summary>
    Friend Function MaterialShare(tool As SurfaceBody) As Double
        Dim s = tool.Sweep
        Dim boxPart = If(tool.PreciseRangeBox.Volume() > 0, PreciseRangeBox.Intersect(tool.PreciseRangeBox).Volume() / tool.PreciseRangeBox.Volume(), 0)
        If s Is Nothing Then Return boxPart
        Dim ring = s.OuterRadius ^ 2 - s.InnerRadius ^ 2
        Dim best As Face = Nothing
        Dim axial As Double = 0
        For Each f In FaceList
            If f.SurfaceType <> SurfaceTypeEnum.kCylinderSurface OrElse Not s.IsCoaxial(f.BasePoint, f.Axis) Then Continue For
            Dim a = s.Position(f.BasePoint.Along(f.Unit, f.Low)), b = s.Position(f.BasePoint.Along(f.Unit, f.High))
            Dim overlap = Math.Min(s.High, Math.Max(a, b)) - Math.Max(s.Low, Math.Min(a, b))
            If overlap <= 0 OrElse (best IsNot Nothing AndAlso
                Math.Abs(f.Radius - (s.InnerRadius + s.OuterRadius) / 2) >= Math.Abs(best.Radius - (s.InnerRadius + s.OuterRadius) / 2)) Then Continue For
            best = f
            axial = If(s.High > s.Low, Math.Min(1, overlap / (s.High - s.Low)), 1)
        Next
        If best IsNot Nothing AndAlso ring > 0 Then
            Dim r2 = Math.Min(s.OuterRadius ^ 2, Math.Max(s.InnerRadius ^ 2, best.Radius ^ 2))
            Return axial * If(best.Bore, s.OuterRadius ^ 2 - r2, r2 - s.InnerRadius ^ 2) / ring + (1 - axial) * boxPart
        End If
        If Sweep IsNot Nothing AndAlso Sweep.IsCoaxial(s.Origin, s.Axis) AndAlso s.AnnulusVolume() > 0 Then
            Return Math.Min(1, Sweep.Fill(VolumeCm3) * Sweep.OverlapVolume(s) / s.AnnulusVolume())
        End If
        Return boxPart
    End Function

    ''' <summary>Joins, cuts or intersects tool into this body; gives the volume change.</summary>
    Friend Function Combine(tool As SurfaceBody, operation As PartFeatureOperationEnum) As Double
        Dim before = VolumeCm3
        Dim inside = tool.VolumeCm3 * MaterialShare(tool)
        Select Case operation
            Case PartFeatureOperationEnum.kJoinOperation
                VolumeCm3 += tool.VolumeCm3 - inside
                PreciseRangeBox = PreciseRangeBox.Union(tool.PreciseRangeBox)
            Case PartFeatureOperationEnum.kCutOperation
                VolumeCm3 -= Math.Min(VolumeCm3, inside)
            Case Else
                VolumeCm3 = Math.Min(VolumeCm3, inside)
                PreciseRangeBox = PreciseRangeBox.Intersect(tool.PreciseRangeBox)
        End Select
        Sweep = Nothing
        Return VolumeCm3 - before
    End Function
End Class

''' <summary>
''' The solid of revolution a modelled body fills: about Axis through Origin, from Low to High along
''' it, between InnerRadius and OuterRadius. A coil also has its Pitch and the volume per length of
''' its full turns (LengthDensity).
''' </summary>
Friend Class Sweep
    Public Property Origin As Point
    Public Property Axis As Vector
    Public Property Low As Double
    Public Property High As Double
    Public Property InnerRadius As Double
    Public Property OuterRadius As Double
    Public Property Pitch As Double
    Public Property LengthDensity As Double

    Friend Function Position(p As Point) As Double
        Return Origin.VectorTo(p).DotProduct(Axis)
    End Function

    Friend Function IsCoaxial(p As Point, direction As Vector) As Boolean
        Dim d = direction.Copy() : d.Normalize()
        Return Math.Abs(d.DotProduct(Axis)) > 0.999999 AndAlso Origin.VectorTo(p).CrossProduct(Axis).Length < 0.00001
    End Function

    Friend Function AnnulusVolume() As Double
        Return Math.PI * (OuterRadius ^ 2 - InnerRadius ^ 2) * (High - Low)
    End Function

    ''' <summary>The share of the annulus that a body of this volume fills.</summary>
    Friend Function Fill(volume As Double) As Double
        Return If(AnnulusVolume() > 0, Math.Min(1, volume / AnnulusVolume()), 0)
    End Function

    ''' <summary>The volume common to both annuli (coaxial).</summary>
    Friend Function OverlapVolume(other As Sweep) As Double
        Dim a = other.Position(Origin.Along(Axis, Low)), b = other.Position(Origin.Along(Axis, High))
        Dim axial = Math.Min(other.High, Math.Max(a, b)) - Math.Max(other.Low, Math.Min(a, b))
        Dim rIn = Math.Max(InnerRadius, other.InnerRadius), rOut = Math.Min(OuterRadius, other.OuterRadius)
        Return If(axial > 0 AndAlso rOut > rIn, Math.PI * (rOut ^ 2 - rIn ^ 2) * axial, 0)
    End Function

    Friend Function Box() As Box
        Dim c0 = Origin.Along(Axis, Low), c1 = Origin.Along(Axis, High)
        Dim ex = OuterRadius * Math.Sqrt(Math.Max(0, 1 - Axis.X ^ 2)), ey = OuterRadius * Math.Sqrt(Math.Max(0, 1 - Axis.Y ^ 2)), ez = OuterRadius * Math.Sqrt(Math.Max(0, 1 - Axis.Z ^ 2))
        Return New Box With {
            .MinPoint = New Point With {.X = Math.Min(c0.X, c1.X) - ex, .Y = Math.Min(c0.Y, c1.Y) - ey, .Z = Math.Min(c0.Z, c1.Z) - ez},
            .MaxPoint = New Point With {.X = Math.Max(c0.X, c1.X) + ex, .Y = Math.Max(c0.Y, c1.Y) + ey, .Z = Math.Max(c0.Z, c1.Z) + ez}}
    End Function

    ''' <summary>A body filling this sweep with the given volume: cylinder faces at its radii and plane ends, or the given faces.</summary>
    Friend Function Body(volume As Double, Optional faces As List(Of Face) = Nothing) As SurfaceBody
        If faces Is Nothing Then
            faces = New List(Of Face) From {
                New Face With {.SurfaceType = SurfaceTypeEnum.kCylinderSurface, .BasePoint = Origin.Copy(), .Axis = Axis.Copy(), .Radius = OuterRadius, .Low = Low, .High = High},
                New Face With {.SurfaceType = SurfaceTypeEnum.kPlaneSurface}, New Face With {.SurfaceType = SurfaceTypeEnum.kPlaneSurface}}
            If InnerRadius > 0 Then faces.Add(New Face With {.SurfaceType = SurfaceTypeEnum.kCylinderSurface, .BasePoint = Origin.Copy(), .Axis = Axis.Copy(), .Radius = InnerRadius, .Low = Low, .High = High, .Bore = True})
        End If
        Dim b As New SurfaceBody With {.VolumeCm3 = volume, .PreciseRangeBox = Box(), .FaceList = faces, .Sweep = Me}
        b.Bind()
        Return b
    End Function
End Class

Public Class Face
    Public Property SurfaceType As SurfaceTypeEnum
    <JsonInclude> Friend Property BasePoint As Point
    <JsonInclude> Friend Property Axis As Vector
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property Radius As Double
    <JsonInclude> Friend Property Low As Double
    <JsonInclude> Friend Property High As Double
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property Bore As Boolean
    <JsonInclude, JsonPropertyName("Edges")> Friend Property EdgeList As List(Of Edge)
    Friend Owner As SurfaceBody
    Private rims As List(Of Edge)

    Friend Function Unit() As Vector
        Dim u = Axis.Copy() : u.Normalize()
        Return u
    End Function

    Public ReadOnly Property Geometry As Object
        Get
            ' Every surface other than a cylinder gives Nothing here, whereas Inventor returns a
            ' geometry object for each face, such as a Plane, Cone or BSplineSurface.
            If SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return Nothing
            Return New Cylinder With {.BasePoint = BasePoint.Copy(), .AxisVector = Axis.AsUnitVector(), .Radius = Radius}
        End Get
    End Property

    <JsonIgnore> Public ReadOnly Property Edges As Edges
        Get
            If rims Is Nothing Then
                rims = If(EdgeList, New List(Of Edge))
                If rims.Count = 0 AndAlso SurfaceType = SurfaceTypeEnum.kCylinderSurface Then
                    For Each at In {Low, High}
                        rims.Add(New Edge With {.GeometryType = CurveTypeEnum.kCircleCurve, .Center = BasePoint.Along(Unit(), at), .Normal = Unit(), .Radius = Radius})
                    Next
                End If
                rims.ForEach(Sub(e) If e.Owner Is Nothing Then e.Owner = Me)
            End If
            Return New Edges With {.List = rims}
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim number = If(Owner Is Nothing, 0, Owner.FaceList.IndexOf(Me) + 1)
        If SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return "Face " & number.ToString() & ": " & SurfaceType.ToString()
        Dim a = BasePoint.Along(Unit(), Low), b = BasePoint.Along(Unit(), High)
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "Face {0}: {1} Ø{2:0.###} mm from ({3:0.###}, {4:0.###}, {5:0.###}) to ({6:0.###}, {7:0.###}, {8:0.###}) mm",
                             number, If(Bore, "bore", "cylinder"), Radius * 20, a.X * 10, a.Y * 10, a.Z * 10, b.X * 10, b.Y * 10, b.Z * 10)
    End Function
End Class

Public Class Edge
    Private Shared lastKey As Integer
    Private ReadOnly key As Integer = Threading.Interlocked.Increment(lastKey)
    Public Property GeometryType As CurveTypeEnum
    <JsonInclude> Friend Property Center As Point
    <JsonInclude> Friend Property Normal As Vector
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property Radius As Double
    <JsonInclude> Friend Property StartDirection As Vector
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property SweepAngle As Double
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property Pitch As Double
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property Turns As Double
    <JsonInclude, JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Friend Property Clockwise As Boolean
    <JsonInclude> Friend Property Start As Point
    <JsonInclude> Friend Property [End] As Point
    Friend Owner As Face

    Public ReadOnly Property TransientKey As Integer
        Get
            Return key
        End Get
    End Property

    Public ReadOnly Property Geometry As Object
        Get
            ' Line segments, helices and unknown curves give Nothing here, whereas Inventor
            ' returns a curve object for every edge.
            Select Case GeometryType
                Case CurveTypeEnum.kCircleCurve : Return New Circle With {.Center = Center.Copy(), .Normal = Normal.AsUnitVector(), .Radius = Radius}
                Case CurveTypeEnum.kCircularArcCurve : Return New Arc3d With {.Center = Center.Copy(), .Normal = Normal.AsUnitVector(), .Radius = Radius}
                Case Else : Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property Evaluator As CurveEvaluator
        Get
            Return New CurveEvaluator(Me)
        End Get
    End Property

    ''' <summary>The faces of the body that hold this edge (or one lying on it).</summary>
    Public ReadOnly Property Faces As Faces
        Get
            Dim all = If(Owner?.Owner IsNot Nothing, Owner.Owner.FaceList, New List(Of Face) From {Owner})
            Return New Faces With {.List = all.FindAll(Function(f) f.Edges.List.Exists(Function(e) e.SameAs(Me)))}
        End Get
    End Property

    ''' <summary>The unit direction from the centre to the point at parameter 0.</summary>
    Friend Function RadialStart() As Vector
        Dim n = Normal.Copy() : n.Normalize()
        Dim u = If(StartDirection, n.CrossProduct(If(Math.Abs(n.X) < 0.8, New Vector With {.X = 1}, New Vector With {.Y = 1})))
        Dim along = u.DotProduct(n)
        u = New Vector With {.X = u.X - along * n.X, .Y = u.Y - along * n.Y, .Z = u.Z - along * n.Z}
        u.Normalize()
        Return u
    End Function

    Friend Function SameAs(other As Edge) As Boolean
        If other Is Me Then Return True
        If other.GeometryType <> GeometryType Then Return False
        If GeometryType = CurveTypeEnum.kLineSegmentCurve Then
            Return (Start.IsEqualTo(other.Start, 0.000001) AndAlso [End].IsEqualTo(other.End, 0.000001)) OrElse
                   (Start.IsEqualTo(other.End, 0.000001) AndAlso [End].IsEqualTo(other.Start, 0.000001))
        End If
        Return Center.IsEqualTo(other.Center, 0.000001) AndAlso Math.Abs(Radius - other.Radius) < 0.000001 AndAlso
               Math.Abs(Math.Abs(Normal.DotProduct(other.Normal)) - Normal.Length * other.Normal.Length) < 0.000001 AndAlso
               GeometryType <> CurveTypeEnum.kHelixCurve
    End Function

    Public Overrides Function ToString() As String
        Dim c = If(GeometryType = CurveTypeEnum.kLineSegmentCurve, Start, Center)
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "Edge: {0} Ø{1:0.###} mm at ({2:0.###}, {3:0.###}, {4:0.###}) mm{5}",
                             GeometryType.ToString().Substring(1).Replace("Curve", "").ToLowerInvariant(), Radius * 20, c.X * 10, c.Y * 10, c.Z * 10,
                             If(Owner Is Nothing, "", " on " & Owner.ToString().Split(":"c)(0)))
    End Function
End Class

Public Class Parameter
    Public Property Value As Double
End Class

Public Class ThreadInfo
    Public Property ThreadDesignation As String
    Public Property ThreadType As String
    Public Property ThreadTypeIdentifier As String
    Public Property Pitch As Double
    Public Property Metric As Boolean
    Public Property Internal As Boolean
    Public Property RightHanded As Boolean
    Public Property ThreadDirection As Vector
    <JsonInclude, JsonPropertyName("ThreadBasePoints")> Friend Property BasePointList As List(Of Point)

    <JsonIgnore> Public ReadOnly Property ThreadBasePoints As ObjectsEnumerator
        Get
            Return If(BasePointList Is Nothing, Nothing, New ObjectsEnumerator With {.List = BasePointList.ConvertAll(Function(p) CObj(p))})
        End Get
    End Property
End Class

Public Class StandardThreadInfo : Inherits ThreadInfo
End Class

Public Class HoleTapInfo : Inherits StandardThreadInfo
    Public Property FullThreadDepth As Boolean
    Public Property ThreadDepth As Parameter
End Class

<JsonPolymorphic(TypeDiscriminatorPropertyName:="Kind")>
<JsonDerivedType(GetType(ThreadFeature), "Thread"), JsonDerivedType(GetType(HoleFeature), "Hole")>
<JsonDerivedType(GetType(CircularPatternFeature), "CircularPattern"), JsonDerivedType(GetType(RectangularPatternFeature), "RectangularPattern")>
<JsonDerivedType(GetType(SketchDrivenPatternFeature), "SketchDrivenPattern"), JsonDerivedType(GetType(MirrorFeature), "Mirror")>
<JsonDerivedType(GetType(NonParametricBaseFeature), "NonParametricBase"), JsonDerivedType(GetType(CombineFeature), "Combine")>
<JsonDerivedType(GetType(RevolveFeature), "Revolve"), JsonDerivedType(GetType(CoilFeature), "Coil")>
<JsonDerivedType(GetType(DeleteFaceFeature), "DeleteFace")>
Public Class PartFeature
    Friend Doc As PartDocument
    Public Property Name As String
    <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingDefault)> Public Property Suppressed As Boolean
    Public Property HealthStatus As HealthStatusEnum

    ''' <summary>Faces of the body by their numbers (from 1).</summary>
    Friend Function BodyFaces(numbers As List(Of Integer)) As Faces
        If numbers Is Nothing Then Return Nothing
        Return New Faces With {.List = numbers.ConvertAll(Function(n) Doc.Bodies(0).FaceList(n - 1))}
    End Function
End Class

Public Class ThreadFeature : Inherits PartFeature
    Public Property ThreadInfo As StandardThreadInfo
    Public Property FullDepth As Boolean
    Public Property ThreadDepth As Parameter
    Public Property ThreadOffset As Parameter
    <JsonInclude> Friend Property ThreadedFaces As List(Of Integer)
    <JsonInclude> Friend Property StartEdges As List(Of EdgeReference)

    Public ReadOnly Property ThreadedFace As Faces
        Get
            Return BodyFaces(ThreadedFaces)
        End Get
    End Property

    Public ReadOnly Property StartEdge As Edges
        Get
            If StartEdges Is Nothing Then Return Nothing
            Return New Edges With {.List = StartEdges.ConvertAll(Function(r) Doc.Bodies(0).FaceList(r.Face - 1).Edges(r.Edge))}
        End Get
    End Property
End Class

Friend Class EdgeReference
    Public Property Face As Integer
    Public Property Edge As Integer
End Class

Public Class HoleFeature : Inherits PartFeature
    Public Property Tapped As Boolean
    Public Property TapInfo As HoleTapInfo
    <JsonInclude, JsonPropertyName("HoleCenterPoints")> Friend Property CenterPointList As List(Of Point)
    <JsonInclude, JsonPropertyName("SideFaces")> Friend Property SideFaceNumbers As List(Of Integer)

    <JsonIgnore> Public ReadOnly Property HoleCenterPoints As ObjectsEnumerator
        Get
            Return If(CenterPointList Is Nothing, Nothing, New ObjectsEnumerator With {.List = CenterPointList.ConvertAll(Function(p) CObj(p))})
        End Get
    End Property

    <JsonIgnore> Public ReadOnly Property SideFaces As Faces
        Get
            Return BodyFaces(SideFaceNumbers)
        End Get
    End Property
End Class

''' <summary>What the four pattern features share: parent features and elements.</summary>
Public MustInherit Class PatternFeatureBase : Inherits PartFeature
    <JsonInclude, JsonPropertyName("ParentFeatures")> Friend Property ParentNames As List(Of String)
    <JsonInclude, JsonPropertyName("Elements")> Friend Property ElementList As List(Of FeaturePatternElement)

    Public ReadOnly Property Definition As FeaturePatternDefinition
        Get
            Dim parents As New ObjectCollection()
            For Each n In If(ParentNames, New List(Of String))
                parents.Add(If(n = "Body", CObj(Doc.Bodies(0)), Doc.Features.Find(Function(f) f.Name = n)))
            Next
            Return New FeaturePatternDefinition With {.ParentFeatures = parents}
        End Get
    End Property

    Public ReadOnly Property PatternElements As FeaturePatternElements
        Get
            For Each e In If(ElementList, New List(Of FeaturePatternElement))
                e.Feature = Me
            Next
            Return New FeaturePatternElements With {.List = If(ElementList, New List(Of FeaturePatternElement))}
        End Get
    End Property
End Class

Public Class CircularPatternFeature : Inherits PatternFeatureBase
End Class

Public Class RectangularPatternFeature : Inherits PatternFeatureBase
End Class

Public Class SketchDrivenPatternFeature : Inherits PatternFeatureBase
End Class

Public Class MirrorFeature : Inherits PatternFeatureBase
End Class

Public Class FeaturePatternDefinition
    Public Property ParentFeatures As ObjectCollection
End Class

Public Class FeaturePatternElement
    Friend Feature As PatternFeatureBase
    Public Property Suppressed As Boolean
    <JsonInclude, JsonPropertyName("Transform")> Friend Property Cells As Double()
    <JsonInclude, JsonPropertyName("Faces")> Friend Property FaceNumbers As List(Of Integer)

    <JsonIgnore> Public ReadOnly Property Transform As Matrix
        Get
            Return If(Cells Is Nothing, Nothing, New Matrix(Cells))
        End Get
    End Property

    <JsonIgnore> Public ReadOnly Property Faces As Faces
        Get
            Return Feature.BodyFaces(FaceNumbers)
        End Get
    End Property
End Class

''' <summary>A feature made by a modelling call: the body it changed and by how much, for Delete.</summary>
Public Class ModelledFeature : Inherits PartFeature
    Friend Target As SurfaceBody
    Friend Change As Double
    Friend Created As Boolean

    ''' <summary>Applies tool to the document's body (the tool becomes the body when there is none).</summary>
    Friend Sub Apply(document As PartDocument, tool As SurfaceBody, operation As PartFeatureOperationEnum)
        Doc = document
        If document.Bodies.Count = 0 Then
            If operation <> PartFeatureOperationEnum.kJoinOperation Then
                HealthStatus = HealthStatusEnum.kUnknownHealth
            Else
                document.Bodies.Add(tool)
                Target = tool
                Created = True
            End If
        Else
            Target = document.Bodies(0)
            Change = Target.Combine(tool, operation)
        End If
        document.Features.Add(Me)
        document.Dirty = True
    End Sub

    ''' <summary>Takes the feature and its change back out of the model.</summary>
    Public Sub Delete(Optional RetainConsumedSketches As Boolean = False, Optional RetainDependentFeaturesAndSketches As Boolean = False, Optional RetainDependentWorkFeatures As Boolean = False)
        ' The three Retain options are never read, and only the stored volume change is undone;
        ' the faces and the range box stay as they are. In Inventor, by default, deleting a
        ' feature also removes the features that depend on it.
        If Created Then
            Doc.Bodies.Remove(Target)
        ElseIf Target IsNot Nothing Then
            Target.VolumeCm3 -= Change
        End If
        Doc.Features.Remove(Me)
    End Sub
End Class

Public Class RevolveFeature : Inherits ModelledFeature
End Class

Public Class CombineFeature : Inherits ModelledFeature
End Class

Public Class DeleteFaceFeature : Inherits ModelledFeature
End Class

Public Class CoilFeature : Inherits ModelledFeature
    Friend Shape As SurfaceBody

    Public ReadOnly Property Faces As Faces
        Get
            Return Shape.Faces
        End Get
    End Property
End Class

Public Class NonParametricBaseFeature : Inherits PartFeature
    Friend Bodies As New List(Of SurfaceBody)

    Public ReadOnly Property IsSolid As Boolean
        Get
            Return Bodies.Count > 0 AndAlso Bodies.TrueForAll(Function(b) b.IsSolid)
        End Get
    End Property

    Public ReadOnly Property SurfaceBodies As SurfaceBodies
        Get
            Return New SurfaceBodies With {.List = Bodies}
        End Get
    End Property
End Class

Public Class NonParametricBaseFeatureDefinition
    Public Property BRepEntities As ObjectCollection
    Public Property OutputType As BaseFeatureOutputTypeEnum
    Public Property IsAssociative As Boolean = True
End Class

Public Class PartFeatures
    Implements IEnumerable
    Private ReadOnly doc As PartDocument

    Friend Sub New(document As PartDocument)
        doc = document
        ThreadFeatures = New FeatureList(Of ThreadFeature)(document)
        HoleFeatures = New FeatureList(Of HoleFeature)(document)
        NonParametricBaseFeatures = New NonParametricBaseFeatures(document)
        CombineFeatures = New CombineFeatures(document)
        RevolveFeatures = New RevolveFeatures(document)
        CoilFeatures = New CoilFeatures(document)
        DeleteFaceFeatures = New DeleteFaceFeatures(document)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return doc.Features.ToArray().GetEnumerator()
    End Function

    Public ReadOnly Property ThreadFeatures As FeatureList(Of ThreadFeature)
    Public ReadOnly Property HoleFeatures As FeatureList(Of HoleFeature)
    Public ReadOnly Property NonParametricBaseFeatures As NonParametricBaseFeatures
    Public ReadOnly Property CombineFeatures As CombineFeatures
    Public ReadOnly Property RevolveFeatures As RevolveFeatures
    Public ReadOnly Property CoilFeatures As CoilFeatures
    Public ReadOnly Property DeleteFaceFeatures As DeleteFaceFeatures
End Class

''' <summary>The document's features of one kind.</summary>
Public Class FeatureList(Of T As PartFeature)
    Implements IEnumerable
    Friend ReadOnly doc As PartDocument

    Friend Sub New(document As PartDocument)
        doc = document
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return doc.Features.OfType(Of T)().Count()
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return doc.Features.OfType(Of T)().ToArray().GetEnumerator()
    End Function
End Class

Public Class NonParametricBaseFeatures : Inherits FeatureList(Of NonParametricBaseFeature)
    Friend Sub New(document As PartDocument)
        MyBase.New(document)
    End Sub

    ''' <summary>Puts an independent copy of the body into the part as a body of its own.</summary>
    Public Function Add(BRepEntities As Object) As NonParametricBaseFeature
        Dim definition = CreateDefinition()
        definition.BRepEntities = New ObjectCollection()
        definition.BRepEntities.Add(BRepEntities)
        Return AddByDefinition(definition)
    End Function

    Public Function CreateDefinition() As NonParametricBaseFeatureDefinition
        Return New NonParametricBaseFeatureDefinition()
    End Function

    Public Function AddByDefinition(Definition As NonParametricBaseFeatureDefinition) As NonParametricBaseFeature
        Dim feature As New NonParametricBaseFeature With {.Doc = doc, .Name = "Base" & (Count + 1).ToString()}
        For Each body As SurfaceBody In Definition.BRepEntities
            Dim copy = PartDocument.CopyOf(body)
            feature.Bodies.Add(copy)
            doc.Bodies.Add(copy)
        Next
        ' For kSurfaceOutputType, Inventor produces surface bodies; here the copies keep their
        ' volume and stay solid, and only HealthStatus changes. IsAssociative is never read.
        If Definition.OutputType <> BaseFeatureOutputTypeEnum.kSolidOutputType Then feature.HealthStatus = HealthStatusEnum.kUnknownHealth
        doc.Features.Add(feature)
        doc.Dirty = True
        Return feature
    End Function
End Class

Public Class CombineFeatures : Inherits FeatureList(Of CombineFeature)
    Friend Sub New(document As PartDocument)
        MyBase.New(document)
    End Sub

    ''' <summary>Combines the tool bodies into BaseBody; they leave the part unless kept.</summary>
    Public Function Add(BaseBody As SurfaceBody, ToolBodies As ObjectCollection, Operation As PartFeatureOperationEnum, Optional KeepToolBodies As Boolean = False) As CombineFeature
        Dim feature As New CombineFeature With {.Doc = doc, .Target = BaseBody, .Name = "Combine" & (Count + 1).ToString()}
        For Each tool As SurfaceBody In ToolBodies
            feature.Change += BaseBody.Combine(tool, Operation)
            If Not KeepToolBodies Then doc.Bodies.Remove(tool)
        Next
        doc.Features.Add(feature)
        doc.Dirty = True
        Return feature
    End Function
End Class

Public Class RevolveFeatures : Inherits FeatureList(Of RevolveFeature)
    Friend Sub New(document As PartDocument)
        MyBase.New(document)
    End Sub

    Public Function AddFull(Profile As Profile, AxisEntity As Object, Operation As PartFeatureOperationEnum) As RevolveFeature
        ' AxisEntity has to be a SketchLine, or DirectCast throws; Inventor also accepts a work
        ' axis or a linear edge as the axis. The same limit applies to the coil's axis.
        Dim section = Profile.Section(DirectCast(AxisEntity, SketchLine))
        Dim feature As New RevolveFeature With {.Name = "Revolution" & (Count + 1).ToString()}
        feature.Apply(doc, section.Sweep().Body(section.SweptVolume()), Operation)
        Return feature
    End Function
End Class

Public Class CoilFeatures : Inherits FeatureList(Of CoilFeature)
    Friend Sub New(document As PartDocument)
        MyBase.New(document)
    End Sub

    ''' <summary>
    ''' Sweeps the profile Height/Pitch turns along the axis line (from its start to its end point,
    ''' or back when AxisDirectionReversed), turning clockwise about that direction when Clockwise.
    ''' </summary>
    Public Function AddByPitchAndHeight(Profile As Profile, AxisEntity As Object, Pitch As Double, Height As Double,
                                        Optional Operation As PartFeatureOperationEnum = PartFeatureOperationEnum.kJoinOperation,
                                        Optional AxisDirectionReversed As Boolean = False, Optional Clockwise As Boolean = False,
                                        Optional TaperAngle As Object = 0, Optional StartIsFlat As Boolean = False,
                                        Optional StartTransitionAngle As Object = Nothing, Optional StartFlatAngle As Object = Nothing,
                                        Optional EndIsFlat As Boolean = False) As CoilFeature
        ' Inventor can build tapered coils and flat start or end transitions; this stub refuses
        ' them. StartTransitionAngle and StartFlatAngle are never read.
        If CDbl(TaperAngle) <> 0 OrElse StartIsFlat OrElse EndIsFlat Then Throw New NotSupportedException("The stand-in makes plain coils only.")
        If Pitch <= 0 OrElse Height <= 0 Then Throw New ArgumentException("Pitch and height must be positive.")
        Dim section = Profile.Section(DirectCast(AxisEntity, SketchLine), AxisDirectionReversed)
        Dim sweep = section.Sweep()
        sweep.High += Height
        sweep.Pitch = Pitch
        sweep.LengthDensity = section.SweptVolume() / Pitch
        ' One helix through each profile corner; face i lies between helices i and i + 1.
        Dim helices = section.Points.ConvertAll(Function(p) New Edge With {
            .GeometryType = CurveTypeEnum.kHelixCurve, .Center = sweep.Origin.Along(sweep.Axis, p.Z), .Normal = sweep.Axis.Copy(),
            .Radius = p.R, .StartDirection = p.Direction, .Pitch = Pitch, .Turns = Height / Pitch, .Clockwise = Clockwise})
        Dim faces As New List(Of Face)
        For i = 0 To helices.Count - 1
            faces.Add(New Face With {.SurfaceType = SurfaceTypeEnum.kBSplineSurface, .EdgeList = New List(Of Edge) From {helices(i), helices((i + 1) Mod helices.Count)}})
        Next
        Dim feature As New CoilFeature With {.Name = "Coil" & (Count + 1).ToString()}
        feature.Shape = sweep.Body(section.SweptVolume() * Height / Pitch, faces)
        ' A profile wider than the pitch runs into its next turn.
        If section.Width() >= Pitch Then feature.HealthStatus = HealthStatusEnum.kUnknownHealth
        feature.Apply(doc, feature.Shape, Operation)
        Return feature
    End Function
End Class

Public Class DeleteFaceFeatures : Inherits FeatureList(Of DeleteFaceFeature)
    Friend Sub New(document As PartDocument)
        MyBase.New(document)
    End Sub

    ''' <summary>Removes the faces; healing fills a bore face's hole (π·r²·length).</summary>
    Public Function Add(Faces As FaceCollection, Optional Heal As Boolean = False) As DeleteFaceFeature
        Dim feature As New DeleteFaceFeature With {.Doc = doc, .Name = "Delete Face" & (Count + 1).ToString()}
        For Each f As Face In Faces
            feature.Target = f.Owner
            ' Inventor heals the gap left by any deleted face. Here only a bore face adds its
            ' cylinder's volume, and any other face is removed without changing the body's volume.
            If Heal AndAlso f.Bore Then f.Owner.VolumeCm3 += Math.PI * f.Radius ^ 2 * (f.High - f.Low)
            f.Owner.FaceList.Remove(f)
        Next
        doc.Features.Add(feature)
        doc.Dirty = True
        Return feature
    End Function
End Class

Public Class TransientBRep
    Public Function Copy(Body As SurfaceBody) As SurfaceBody
        Return PartDocument.CopyOf(Body)
    End Function

    ''' <summary>A cylinder (or cone frustum) from BottomCenter to TopCenter.</summary>
    Public Function CreateSolidCylinderCone(BottomCenter As Point, TopCenter As Point, MajorRadius As Double, MinorRadius As Double, TopRadius As Double, Optional ApexPosition As Object = Nothing) As SurfaceBody
        Dim axis = BottomCenter.VectorTo(TopCenter)
        Dim h = axis.Length
        axis.Normalize()
        ' MinorRadius and ApexPosition are never read, so the section is always circular. For a
        ' frustum the body gets a single cylinder face at the larger radius, whereas Inventor
        ' gives a cone face; the volume, however, follows the frustum formula.
        Dim sweep As New Sweep With {.Origin = BottomCenter.Copy(), .Axis = axis, .Low = 0, .High = h, .OuterRadius = Math.Max(MajorRadius, TopRadius)}
        Return sweep.Body(Math.PI * h / 3 * (MajorRadius ^ 2 + MajorRadius * TopRadius + TopRadius ^ 2))
    End Function

    ''' <summary>Changes Blank in place. Coaxial solids of revolution meet exactly; others by range box.</summary>
    Public Sub DoBoolean(Blank As SurfaceBody, Tool As SurfaceBody, BooleanType As BooleanTypeEnum)
        Dim s = Blank.Sweep, t = Tool.Sweep
        Dim coaxial = s IsNot Nothing AndAlso t IsNot Nothing AndAlso s.IsCoaxial(t.Origin, t.Axis)
        Select Case BooleanType
            Case BooleanTypeEnum.kBooleanTypeUnion
                Blank.Combine(Tool, PartFeatureOperationEnum.kJoinOperation)
            Case BooleanTypeEnum.kBooleanTypeDifference
                Blank.Combine(Tool, PartFeatureOperationEnum.kCutOperation)
                If coaxial Then
                    ' A tool through the whole length from the axis out leaves a bore (or an end cut).
                    Dim a = s.Position(t.Origin.Along(t.Axis, t.Low)), b = s.Position(t.Origin.Along(t.Axis, t.High))
                    If Math.Min(a, b) <= s.Low AndAlso Math.Max(a, b) >= s.High AndAlso t.InnerRadius <= s.InnerRadius AndAlso t.OuterRadius < s.OuterRadius Then
                        s.InnerRadius = Math.Max(s.InnerRadius, t.OuterRadius)
                        Blank.FaceList.Add(New Face With {.SurfaceType = SurfaceTypeEnum.kCylinderSurface, .BasePoint = s.Origin.Copy(), .Axis = s.Axis.Copy(), .Radius = s.InnerRadius, .Low = s.Low, .High = s.High, .Bore = True, .Owner = Blank})
                    End If
                    Blank.Sweep = s
                End If
            Case Else
                If coaxial Then
                    Dim a = s.Position(t.Origin.Along(t.Axis, t.Low)), b = s.Position(t.Origin.Along(t.Axis, t.High))
                    Dim low = Math.Max(s.Low, Math.Min(a, b)), high = Math.Min(s.High, Math.Max(a, b))
                    Dim rIn = Math.Max(s.InnerRadius, t.InnerRadius), rOut = Math.Min(s.OuterRadius, t.OuterRadius)
                    Dim kept = If(high > low AndAlso rOut > rIn, (rOut ^ 2 - rIn ^ 2) / (s.OuterRadius ^ 2 - s.InnerRadius ^ 2), 0)
                    ' A coil keeps its volume per length of full turns; other solids their fill.
                    Blank.VolumeCm3 = kept * If(s.Pitch > 0, Math.Min(Blank.VolumeCm3, s.LengthDensity * (high - low)), s.Fill(Blank.VolumeCm3) * Math.PI * (s.OuterRadius ^ 2 - s.InnerRadius ^ 2) * Math.Max(0, high - low))
                    s.Low = low : s.High = Math.Max(low, high) : s.InnerRadius = rIn : s.OuterRadius = Math.Max(rIn, rOut)
                    Blank.PreciseRangeBox = s.Box()
                Else
                    Blank.Combine(Tool, PartFeatureOperationEnum.kIntersectOperation)
                End If
        End Select
    End Sub
End Class

Public Class WorkPlanes
    Public Function AddFixed(Origin As Point, XAxis As UnitVector, YAxis As UnitVector, Optional Construction As Boolean = False) As WorkPlane
        ' Construction is never read, and the new plane is not added to this collection, whereas
        ' Inventor's WorkPlanes keeps each work plane it adds.
        Return New WorkPlane With {.Origin = Origin.Copy(), .XAxis = XAxis.AsVector(), .YAxis = YAxis.AsVector()}
    End Function
End Class

Public Class WorkPlane
    Friend Origin As Point
    Friend XAxis As Vector
    Friend YAxis As Vector
    Public Property Visible As Boolean = True
End Class

Public Class PlanarSketches
    Public Function Add(PlanarEntity As Object, Optional UseFaceEdges As Boolean = False) As PlanarSketch
        ' PlanarEntity has to be a WorkPlane, or DirectCast throws; Inventor also accepts planar
        ' faces. UseFaceEdges is never read.
        Return New PlanarSketch(DirectCast(PlanarEntity, WorkPlane))
    End Function
End Class

Public Class PlanarSketch
    Friend ReadOnly Plane As WorkPlane

    Friend Sub New(plane As WorkPlane)
        Me.Plane = plane
        SketchLines = New SketchLines()
        Profiles = New Profiles(Me)
    End Sub

    Public Property Visible As Boolean = True
    Public ReadOnly Property SketchLines As SketchLines
    Public ReadOnly Property Profiles As Profiles

    Public Function ModelToSketchSpace(ModelCoordinates As Point) As Point2d
        Dim d = Plane.Origin.VectorTo(ModelCoordinates)
        Return New Point2d With {.X = d.DotProduct(Plane.XAxis), .Y = d.DotProduct(Plane.YAxis)}
    End Function

    Friend Function SketchToModel(p As Point2d) As Point
        Return Plane.Origin.Along(Plane.XAxis, p.X).Along(Plane.YAxis, p.Y)
    End Function
End Class

Public Class SketchPoint
    Public Property Geometry As Point2d
End Class

Public Class SketchLine
    Public Property StartSketchPoint As SketchPoint
    Public Property EndSketchPoint As SketchPoint
    Public Property Construction As Boolean
End Class

Public Class SketchLines
    Friend ReadOnly List As New List(Of SketchLine)

    ''' <summary>Each end is a Point2d (a new sketch point) or an existing SketchPoint.</summary>
    Public Function AddByTwoPoints(StartPoint As Object, EndPoint As Object) As SketchLine
        Dim asPoint = Function(o As Object) If(TryCast(o, SketchPoint), New SketchPoint With {.Geometry = DirectCast(o, Point2d)})
        Dim line As New SketchLine With {.StartSketchPoint = asPoint(StartPoint), .EndSketchPoint = asPoint(EndPoint)}
        List.Add(line)
        Return line
    End Function
End Class

Public Class Profiles
    Private ReadOnly sketch As PlanarSketch

    Friend Sub New(owner As PlanarSketch)
        sketch = owner
    End Sub

    ''' <summary>The closed loop of the sketch's lines that are not construction lines.</summary>
    Public Function AddForSolid(Optional Combine As Boolean = True) As Profile
        ' Combine is never read, and only sketch lines take part, joined into a single loop;
        ' Inventor also builds profiles from arcs and other curves and can find several loops in
        ' one sketch.
        Dim lines = sketch.SketchLines.List.FindAll(Function(l) Not l.Construction)
        Dim same = Function(a As SketchPoint, b As SketchPoint) a Is b OrElse (Math.Abs(a.Geometry.X - b.Geometry.X) < 0.0000001 AndAlso Math.Abs(a.Geometry.Y - b.Geometry.Y) < 0.0000001)
        If lines.Count < 3 Then Throw New InvalidOperationException("No closed profile in the sketch.")
        Dim loop_ As New List(Of Point2d)
        Dim current = lines(0)
        lines.RemoveAt(0)
        loop_.Add(current.StartSketchPoint.Geometry)
        Dim tip = current.EndSketchPoint
        Do While lines.Count > 0
            Dim nextLine = lines.Find(Function(l) same(l.StartSketchPoint, tip) OrElse same(l.EndSketchPoint, tip))
            If nextLine Is Nothing Then Throw New InvalidOperationException("The sketch lines do not form one closed profile.")
            lines.Remove(nextLine)
            loop_.Add(tip.Geometry)
            tip = If(same(nextLine.StartSketchPoint, tip), nextLine.EndSketchPoint, nextLine.StartSketchPoint)
        Loop
        If Not same(tip, current.StartSketchPoint) Then Throw New InvalidOperationException("The sketch profile is open.")
        Return New Profile With {.Sketch = sketch, .Corners = loop_}
    End Function
End Class

Public Class Profile
    Friend Sketch As PlanarSketch
    Friend Corners As List(Of Point2d)

    ''' <summary>The profile seen about an axis line: each corner's axial position, radius and radial direction.</summary>
    Friend Function Section(axisLine As SketchLine, Optional reversed As Boolean = False) As ProfileSection
        Dim origin = Sketch.SketchToModel(axisLine.StartSketchPoint.Geometry)
        Dim axis = origin.VectorTo(Sketch.SketchToModel(axisLine.EndSketchPoint.Geometry))
        axis.Normalize()
        If reversed Then axis.ScaleBy(-1)
        Dim result As New ProfileSection With {.Origin = origin, .Axis = axis}
        For Each c In Corners
            Dim d = origin.VectorTo(Sketch.SketchToModel(c))
            Dim z = d.DotProduct(axis)
            Dim radial = New Vector With {.X = d.X - z * axis.X, .Y = d.Y - z * axis.Y, .Z = d.Z - z * axis.Z}
            Dim r = radial.Length
            If r > 0 Then radial.ScaleBy(1 / r)
            result.Points.Add(New SectionPoint With {.Z = z, .R = r, .Direction = radial})
        Next
        Return result
    End Function
End Class

Friend Class SectionPoint
    Public Z As Double
    Public R As Double
    Public Direction As Vector
End Class

Friend Class ProfileSection
    Public Origin As Point
    Public Axis As Vector
    Public ReadOnly Points As New List(Of SectionPoint)

    ''' <summary>Pappus: the area times the path of its centroid in one turn.</summary>
    Friend Function SweptVolume() As Double
        Dim area As Double = 0, moment As Double = 0
        For i = 0 To Points.Count - 1
            Dim a = Points(i), b = Points((i + 1) Mod Points.Count)
            Dim cross = a.Z * b.R - b.Z * a.R
            area += cross / 2
            moment += (a.R + b.R) * cross / 6
        Next
        Return Math.Abs(2 * Math.PI * moment)
    End Function

    Friend Function Width() As Double
        Return Points.Max(Function(p) p.Z) - Points.Min(Function(p) p.Z)
    End Function

    Friend Function Sweep() As Sweep
        Return New Sweep With {.Origin = Origin.Copy(), .Axis = Axis.Copy(), .Low = Points.Min(Function(p) p.Z), .High = Points.Max(Function(p) p.Z),
                               .InnerRadius = Points.Min(Function(p) p.R), .OuterRadius = Points.Max(Function(p) p.R)}
    End Function
End Class
