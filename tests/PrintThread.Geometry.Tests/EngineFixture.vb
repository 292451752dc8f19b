''' <summary>
''' What a run of ThreadEngine needs around it: the user's data folders moved to a temp folder,
''' the licence service stand-in on the port that the shipped licensing.json names, accounts signed
''' in through it, and the modal dialogs answered as a user would.
''' </summary>
Public NotInheritable Class EngineFixture
    Implements IDisposable

    Public ReadOnly Root As String
    Private ReadOnly mail As New StringWriter()
    Private ReadOnly server As EntitlementServer

    Public Sub New()
        ' Another test run may hold the port for a while.
        Dim giveUp = Date.Now.AddMinutes(2)
        Do
            Try
                server = New EntitlementServer(5080, mail)
                Exit Do
            Catch ex As Exception When Date.Now < giveUp
                Threading.Thread.Sleep(500)
            End Try
        Loop
        Root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' Under Mono, LocalApplicationData (settings, device credential) and ApplicationData
        ' (ProtectedData's keys) follow these variables at each call.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
    End Sub

    ''' <summary>
    ''' The stand-in Inventor as the host starts it: the part (if any) open and active, MainFrameHWND
    ''' a window of this thread (Windows Forms under Mono needs an owner it knows).
    ''' </summary>
    Public Shared Function StartInventor(Optional part As String = Nothing) As Inventor.Application
        Dim app As New Inventor.Application() With {.MainFrameHWND = CInt(New Form().Handle)}
        If part IsNot Nothing Then app.Documents.Open(part)
        Return app
    End Function

    ''' <summary>
    ''' Creates a print copy as the add-in's button does, for a newly signed-in account (marked paid
    ''' or not) into a new output root, answering its dialogs; Shown holds what they showed, then the
    ''' message of an exception (which the add-in shows in a message box).
    ''' </summary>
    Public Function CreatePrintCopy(app As Inventor.Application, paid As Boolean, ParamArray answers As String()) As (Shown As String, Root As String)
        SignIn(paid)
        Dim outputRoot = Directory.CreateDirectory(Path.Combine(Root, Path.GetRandomFileName())).FullName
        UserSettingsService.SetOutputRoot(outputRoot)
        Dim failure = ""
        Dim shown = Answer(Sub() failure = If(Record.Exception(Sub() ThreadEngine.Execute(app))?.Message, ""), answers)
        Return (shown & failure, outputRoot)
    End Function

    ''' <summary>Signs a new account in for real; only a paid one is then marked paid on the stand-in.</summary>
    Private Sub SignIn(paid As Boolean)
        Dim email = Guid.NewGuid().ToString("N") & "@example.test"
        Using service = DirectCast(AddInServer.CreateLicensing(True), HostedEntitlementService)
            Assert.True(Task.Run(Function() service.RequestSignInCodeAsync(email)).Result.Success)
            Dim code = RegularExpressions.Regex.Match(mail.ToString(), "Sign-in code for " & email & ": (\d{8})").Groups(1).Value
            Assert.True(Task.Run(Function() service.SignInAsync(code)).Result.Success)
        End Using
        If paid Then server.MarkPaid(email)
    End Sub

    ''' <summary>
    ''' Runs the action while a timer on this thread clicks, in the window on top, the Generate box of
    ''' a grid row whose feature is one of the answers, else the first enabled button whose text is
    ''' one, each answer once; a folder browser first gets the answer that is a folder selected.
    ''' Returns each answered window's title and control texts (for a grid, its current row).
    ''' </summary>
    Private Shared Function Answer(action As Action, answers As String()) As String
        Dim shown As New StringBuilder()
        Dim unanswered As New Dictionary(Of Form, Date)
        Dim left As New List(Of String)(answers)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each form In Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).Reverse().Take(1).ToArray()
                        For Each tree In Descendants(form).OfType(Of TreeView)()
                            SelectFolder(tree, left.Find(AddressOf Path.IsPathRooted))
                        Next
                        Dim row = Descendants(form).OfType(Of DataGridView)().SelectMany(Function(g) g.Rows.Cast(Of DataGridViewRow)()).FirstOrDefault(Function(r) left.Contains(CStr(r.Cells(1).Value)))
                        If row IsNot Nothing Then
                            left.Remove(CStr(row.Cells(1).Value))
                            Click(row.DataGridView, row.DataGridView.GetCellDisplayRectangle(0, row.Index, False))
                            Continue For
                        End If
                        Dim button = Descendants(form).OfType(Of Button)().FirstOrDefault(Function(b) b.Visible AndAlso b.Enabled AndAlso left.Contains(b.Text))
                        If button Is Nothing Then
                            ' A window that no answer fits is closed after a while: the test then
                            ' fails instead of waiting for ever.
                            If Not unanswered.ContainsKey(form) Then unanswered(form) = Date.Now
                            If Date.Now - unanswered(form) > TimeSpan.FromSeconds(30) Then form.Close()
                            Continue For
                        End If
                        shown.AppendLine(form.Text)
                        For Each c In Descendants(form)
                            shown.AppendLine(If(TypeOf c Is DataGridView, "Current row " & DirectCast(c, DataGridView).CurrentCellAddress.Y, c.Text))
                        Next
                        left.Remove(button.Text)
                        ' Clicked after this tick: a window that the click opens gets its ticks.
                        form.BeginInvoke(New Action(AddressOf button.PerformClick))
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return shown.ToString()
    End Function

    ''' <summary>Presses and releases the left mouse button in the middle of the area, as the mouse does.</summary>
    Private Shared Sub Click(control As Control, area As Drawing.Rectangle)
        ' WM_LBUTTONDOWN with the button held, then WM_LBUTTONUP.
        For Each code In {&H201, &H202}
            Dim press = Message.Create(control.Handle, code, New IntPtr(If(code = &H201, 1, 0)), New IntPtr((area.Y + area.Height \ 2) << 16 Or (area.X + area.Width \ 2)))
            GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {press})
        Next
    End Sub

    ''' <summary>Selects the folder in a folder browser's tree, opening the folders on its way.</summary>
    Private Shared Sub SelectFolder(tree As TreeView, folder As String)
        Dim node = tree.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "My Computer")
        Do Until CStr(node.Tag) = folder
            node.Expand()
            node = node.Nodes.Cast(Of TreeNode)().First(Function(n) CStr(n.Tag) = folder OrElse folder.StartsWith(CStr(n.Tag).TrimEnd("/"c) & "/"))
        Loop
        tree.SelectedNode = node
    End Sub

    Private Shared Iterator Function Descendants(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each inner In Descendants(child)
                Yield inner
            Next
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
        Directory.Delete(Root, True)
    End Sub
End Class
