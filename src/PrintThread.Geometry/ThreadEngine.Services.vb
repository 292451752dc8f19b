' Keeps the rows of a thread-selection grid up to date, builds a plain-text diagnostic, and shows
' the final result window. Services from a separate add-in assembly (diagnostic draft, user
' settings, license, slicer launcher) are found by assembly-qualified type name and called through
' reflection. Each lookup is passed to Need together with the message to report when the type or
' method is missing. When a service throws, its inner exception is unwrapped so callers see the
' service's own message. The result window ties the pieces together: its copy button calls
' CopyDiagnostic, and its print button calls OpenCurrentStlInSlicer, which reads and stores the
' slicer path through the settings service.
Imports System.Text
Imports Inventor
Imports System.IO

Partial Public Module ThreadEngine

    ''' <summary>
    ''' Row i is assumed to belong to specs(i), so the grid needs at least specs.Count rows; any
    ''' extra rows are left as they are. The runs and through values only reach JobForMode, which
    ''' picks the job actually displayed and checked for each captured job.
    ''' </summary>
    Private Sub RefreshSelectionRows(
            table As DataGridView,
            specs As List(Of ThreadSpec),
            runs As List(Of CylinderRun),
            through As Boolean,
            clearance As Double,
            allowShallow As Boolean,
            fullProfile As Boolean)

        For i As Integer = 0 To specs.Count - 1
            Dim s = specs(i)
            Dim row = table.Rows(i)
            ' Cleared on every refresh and set again below only when a ready spec has a job
            ' shorter than two pitches.
            row.Cells("c2").Tag = ""
            Dim lengths As New List(Of String)
            For Each ordinaryJob In s.Jobs
                ' c5 shows the length of the job JobForMode selects, not the captured job, scaled
                ' ×10 to millimetres; a selected length of 1.5 shows as Fmt(15).
                Dim selectedJob = JobForMode(s, ordinaryJob, runs, through)
                lengths.Add(Fmt(selectedJob.Length * 10))
            Next
            row.Cells("c5").Value = String.Join("; ", lengths.ToArray())
            ' Blanked first so that deselected rows, or rows that are not ready, never show a
            ' depth or profile message left over from a previous refresh.
            row.Cells("RadialeTiefe").Value = ""
            row.Cells("RadialeTiefe").ToolTipText = ""
            row.Cells("c6").ToolTipText = ""

            ' Deselected rows get the muted style and no row error; their ErrorText still reaches
            ' the c6 tooltip at the end of the loop.
            If s.SelectedForConversion = False Then
                row.Cells("c6").Value = "Not selected"
                row.ErrorText = ""
                row.DefaultCellStyle.BackColor = LaTheme.Soft
                row.DefaultCellStyle.ForeColor = LaTheme.Muted
            Else
                ' Ready needs a supported spec with a positive expected count matched exactly by
                ' the mapped jobs. For example, 3 expected and 2 mapped gives "Map face", a
                ' supported spec with 0 expected also gives "Map face", and an unsupported spec
                ' gives "Unsupported" whatever the counts.
                Dim ok = s.Supported AndAlso s.ExpectedCount > 0 AndAlso s.Jobs.Count = s.ExpectedCount
                row.Cells("c6").Value = If(ok, "Ready", If(s.Supported, "Map face", "Unsupported"))
                row.ErrorText = s.ErrorText
                ' NoCurrentCylinder replaces either not-ready label with "No range"; it has no
                ' effect on a ready row.
                If s.NoCurrentCylinder AndAlso
                    Not ok Then

                    row.Cells("c6").Value = "No range"
                End If
                If Not ok Then row.Cells("c6").ToolTipText = s.ErrorText
                row.DefaultCellStyle.BackColor = If(ok, LaTheme.Paper, LaTheme.Soft)
                row.DefaultCellStyle.ForeColor = LaTheme.Ink

                ' Profile depths are worked out only for ready rows, because ConfigureProfile runs
                ' on every selected job.
                If ok Then
                    Dim profileDepths As New List(Of String)
                    Dim profileMessages As New List(Of String)
                    Dim shallow = False
                    Dim coreFill = False
                    ' Kept outside the loop so the Catch can still read the job that was being
                    ' configured when the exception occurred.
                    Dim checkedJob As ThreadJob = Nothing
                    ' Whether checkedJob's depth is already in profileDepths.
                    Dim checkedListed = False
                    Try
                        For Each j In s.Jobs
                            checkedJob = JobForMode(s, j, runs, through)
                            checkedListed = False
                            ' ConfigureProfile can change the job's radii, so the depth is read
                            ' afterwards: (MajorRadius − MinorRadius) × 10, for example 0.5 and
                            ' 0.43 give Fmt(0.7).
                            ConfigureProfile(checkedJob, clearance, allowShallow, fullProfile)
                            profileDepths.Add(Fmt((checkedJob.MajorRadius - checkedJob.MinorRadius) * 10))
                            ' Set straight after the Add so the Catch never lists the same job's
                            ' depth twice.
                            checkedListed = True
                            profileMessages.Add(
                                ProfileDepthMessage(checkedJob) & vbCrLf & checkedJob.Assignment)
                            shallow = shallow OrElse checkedJob.ShallowProfile
                            coreFill = coreFill OrElse checkedJob.NeedsCoreFill
                            ' Any single short job marks the whole row. With pitch 0.15, a length
                            ' of 0.25 is below 0.3 and sets the Tag.
                            If checkedJob.Length < 2 * checkedJob.Pitch Then row.Cells("c2").Tag = "Short thread · Length unchanged"
                        Next
                        row.Cells("RadialeTiefe").Value = String.Join("; ", profileDepths.ToArray())
                        row.Cells("RadialeTiefe").ToolTipText =
                            String.Join(vbCrLf, profileMessages.ToArray())
                        row.Cells("c6").ToolTipText =
                            String.Join(vbCrLf, profileMessages.ToArray())
                        ' Later checks override earlier ones, so a row needing both core fill and
                        ' a shallow profile shows "Shallow profile". The correction suffix further
                        ' down is appended to whichever label remains.
                        If fullProfile Then
                            row.Cells("c6").Value = "Full profile"
                        End If
                        ' This test reads the captured jobs in s.Jobs, not the jobs JobForMode
                        ' returned.
                        If s.Jobs.Exists(Function(j) j.LinkedOversize) Then
                            row.Cells("c6").Value = "Full profile / stock size"
                        End If
                        If coreFill Then
                            row.Cells("c6").Value = "Full profile + build-up"
                            row.DefaultCellStyle.BackColor = LaTheme.Soft
                        End If
                        If shallow Then
                            row.Cells("c6").Value = "Shallow profile"
                            row.DefaultCellStyle.BackColor = LaTheme.Soft
                        End If
                        If s.RecoverLostHole Then
                            ' The suffix is added only when RecoverLostHole is set and at least
                            ' one job's Assignment begins with that prefix; by then c6 always
                            ' holds a string.
                            If s.Jobs.Exists(Function(j) j.Assignment.StartsWith("Verlorenen Bezug")) Then
                                row.Cells("c6").Value = row.Cells("c6").Value.ToString() & " / Bezug korrigiert"
                            End If
                        End If
                    Catch ex As Exception
                        ' Depths from jobs that finished before the failure are kept. The failing
                        ' job's depth is added only when it is positive and not yet listed.
                        If checkedJob IsNot Nothing AndAlso Not checkedListed AndAlso
                            checkedJob.MajorRadius > checkedJob.MinorRadius Then

                            profileDepths.Add(Fmt((checkedJob.MajorRadius - checkedJob.MinorRadius) * 10))
                        End If
                        ' The depths listed so far stay visible, while the tooltip and the row
                        ' error both show the exception text. The grid marks the row with its
                        ' error icon, and "Profile blocked" replaces any status set earlier in the
                        ' Try.
                        row.Cells("RadialeTiefe").Value = String.Join("; ", profileDepths.ToArray())
                        row.Cells("RadialeTiefe").ToolTipText = ex.Message
                        row.Cells("c6").Value = "Profile blocked"
                        row.ErrorText = ex.Message
                        row.DefaultCellStyle.BackColor = LaTheme.Soft
                    End Try
                End If
            End If

            ' Deselected rows skip the branch above, so this is where their error text is exposed.
            If s.SelectedForConversion = False AndAlso
                s.ErrorText <> "" Then
                row.Cells("c6").ToolTipText = s.ErrorText
            End If
            ' Set on every row so the first column explains what selecting a feature does.
            row.Cells(0).ToolTipText = "Only selected features receive 3D thread cuts. Deselected regions retain their existing shape."
        Next
    End Sub

    ''' <summary>
    ''' Any clipboard failure ends in the second notice instead of an exception. Clipboard.SetText
    ''' raises an error for empty or null text and when it is called off an STA thread, so an empty
    ''' log also leads to the "unavailable" message.
    ''' </summary>
    Private Sub CopyDiagnostic(
        text As String,
        owner As IWin32Window)

        Try
            Clipboard.SetText(text)
            LaMessageBox.Show(
                owner,
                "Details copied. You can paste them into the chat.",
                "Details",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            LaMessageBox.Show(
                owner,
                "Clipboard unavailable. Please use the displayed error message.",
                "3D Print Thread",
                MessageBoxButtons.OK,
                MessageBoxIcon.None)
        End Try
    End Sub

    ''' <summary>
    ''' Writes key=value lines: the dialog settings first, then one line per thread and one per
    ''' mapped location, with 1-based indices. For two threads with 1 and 2 locations this gives 2
    ''' thread lines and 3 location lines. Only the major version of the host application is
    ''' recorded, and each location's length is the captured job length, not the JobForMode result
    ''' shown in the grid.
    ''' </summary>
    Private Function BuildSafeDiagnostic(
        app As Inventor.Application,
        specs As List(Of ThreadSpec),
        ready As Boolean,
        extendFull As Boolean,
        fullProfile As Boolean,
        allowShallow As Boolean,
        clearance As Double) As String

        Dim result As New StringBuilder()
        result.AppendLine("3D Print Thread diagnostic v0.19")
        result.AppendLine("InventorMajor=" & app.SoftwareVersion.Major.ToString())
        result.AppendLine("DialogReady=" & ready.ToString())
        result.AppendLine("ExtendFullThreads=" & extendFull.ToString())
        result.AppendLine("FullProfile=" & fullProfile.ToString())
        result.AppendLine("AllowShallowProfile=" & allowShallow.ToString())
        result.AppendLine("DiameterClearanceMM=" & Fmt(clearance))
        result.AppendLine("ThreadFeatures=" & specs.Count.ToString())
        ' ExpectedLocations against MappedLocations is the same count comparison that decides
        ' "Ready" in RefreshSelectionRows.
        For threadIndex As Integer = 0 To specs.Count - 1
            Dim thread = specs(threadIndex)
            result.AppendLine(
                "Thread[" & (threadIndex + 1).ToString() & "]=" &
                thread.Designation &
                "; Internal=" & thread.Internal.ToString() &
                "; FullDepth=" & thread.NativeFull.ToString() &
                "; ExpectedLocations=" & thread.ExpectedCount.ToString() &
                "; MappedLocations=" & thread.Jobs.Count.ToString())
            For locationIndex As Integer = 0 To thread.Jobs.Count - 1
                Dim job = thread.Jobs(locationIndex)
                result.AppendLine(
                    "Thread[" & (threadIndex + 1).ToString() &
                    "].Location[" & (locationIndex + 1).ToString() &
                    "].CapturedLengthMM=" & Fmt(job.Length * 10) &
                    "; AvailableLengthMM=" & Fmt(job.AvailableLength * 10) &
                    "; ManualMapping=" & job.ManualMapping.ToString())
            Next
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Returns whatever string PrepareAndOpen returns, and Nothing when that method returns
    ''' Nothing.
    ''' </summary>
    Private Function OpenDiagnosticDraft(text As String) As String
        ' With throwOnError set to False, a type or assembly that cannot be found gives Nothing,
        ' which Need then reports instead of a type-load exception.
        Dim type = System.Type.GetType(
            "PrintThread.AddIn.DiagnosticMailService, PrintThread.AddIn",
            False)
        Need(
            type IsNot Nothing,
            "3D Print Thread diagnostic service is unavailable.")

        ' Only public static members are searched; if PrepareAndOpen had several such overloads,
        ' GetMethod would raise AmbiguousMatchException.
        Dim method = type.GetMethod(
            "PrepareAndOpen",
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.Static)
        Need(
            method IsNot Nothing,
            "3D Print Thread diagnostic service is incomplete.")

        Try
            ' Invoke wraps anything the service throws in TargetInvocationException. Rethrowing as
            ' InvalidOperationException puts the service's own message in front while keeping the
            ' original as InnerException.
            Return CStr(method.Invoke(Nothing, New Object() {text}))
        Catch ex As Reflection.TargetInvocationException
            If ex.InnerException IsNot Nothing Then
                Throw New InvalidOperationException(
                    ex.InnerException.Message,
                    ex.InnerException)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shared by every settings wrapper below; the type is looked up again on each call.
    ''' </summary>
    Private Function SettingsServiceType() As System.Type
        Dim type = System.Type.GetType(
            "PrintThread.AddIn.UserSettingsService, PrintThread.AddIn",
            False)
        Need(
            type IsNot Nothing,
            "3D Print Thread settings service is unavailable.")
        Return type
    End Function

    ''' <summary>
    ''' The handle is passed as a boxed Long. Exceptions thrown by Show are not unwrapped, so
    ''' callers receive the TargetInvocationException itself.
    ''' </summary>
    Private Sub OpenLicenseSettings(ownerHandle As Long)
        Dim type = System.Type.GetType(
            "PrintThread.AddIn.LicenseManagementService, PrintThread.AddIn",
            False)
        Need(
            type IsNot Nothing,
            "3D Print Thread license settings are unavailable.")

        Dim method = type.GetMethod(
            "Show",
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.Static)
        Need(
            method IsNot Nothing,
            "3D Print Thread license settings are incomplete.")

        method.Invoke(
            Nothing,
            New Object() {ownerHandle})
    End Sub

    ''' <summary>
    ''' GetMethod with EmptyTypes matches only a public parameterless EnsureAllowed, and invoking it
    ''' with no target requires it to be static. The gate's own exception is rethrown unchanged, so
    ''' callers can act on its exact type.
    ''' </summary>
    Private Sub EnsureGenerationLicense()
        Dim type = System.Type.GetType(
            "PrintThread.AddIn.GenerationLicenseGate, PrintThread.AddIn",
            False)
        Need(
            type IsNot Nothing,
            "3D Print Thread generation license check is unavailable.")

        Dim method = type.GetMethod(
            "EnsureAllowed",
            System.Type.EmptyTypes)
        Need(
            method IsNot Nothing,
            "3D Print Thread generation license check is incomplete.")

        Try
            method.Invoke(
                Nothing,
                Nothing)

        Catch ex As Reflection.TargetInvocationException
            If ex.InnerException IsNot Nothing Then Throw ex.InnerException
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The returned object goes through CStr, so a Nothing result stays Nothing.
    ''' </summary>
    Private Function LoadOutputRoot() As String
        Dim method = SettingsServiceType().GetMethod(
            "GetOutputRoot",
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.Static)
        Need(
            method IsNot Nothing,
            "3D Print Thread output settings are incomplete.")

        Return CStr(method.Invoke(Nothing, Nothing))
    End Function

    ''' <summary>
    ''' Exceptions from SetOutputRoot come back wrapped in TargetInvocationException.
    ''' </summary>
    Private Sub SaveOutputRoot(path As String)
        Dim method = SettingsServiceType().GetMethod(
            "SetOutputRoot",
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.Static)
        Need(
            method IsNot Nothing,
            "3D Print Thread output settings are incomplete.")

        method.Invoke(
            Nothing,
            New Object() {path})
    End Sub

    ''' <summary>
    ''' Every validation failure from the service reaches the caller as an IOException carrying the
    ''' service's message.
    ''' </summary>
    Private Sub EnsureOutputRoot(path As String)
        Dim method = SettingsServiceType().GetMethod(
            "EnsureWritableOutputRoot",
            Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.Static)
        Need(
            method IsNot Nothing,
            "3D Print Thread output-folder validation is unavailable.")

        Try
            method.Invoke(
                Nothing,
                New Object() {path})
        Catch ex As Reflection.TargetInvocationException
            If ex.InnerException IsNot Nothing Then
                Throw New IO.IOException(
                    ex.InnerException.Message,
                    ex.InnerException)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The remembered folder is returned unchanged if it passes validation. Otherwise the user
    ''' picks a folder, starting from the remembered path. Cancelling rethrows the first failure as
    ''' an IOException. A chosen folder is validated before it is saved, so an unusable choice
    ''' throws without being remembered and without a second prompt.
    ''' </summary>
    Private Function PrepareOutputRoot(
        initialPath As String,
        owner As IWin32Window) As String

        Try
            EnsureOutputRoot(initialPath)
            Return initialPath
        Catch ex As Exception
            Using dialog As New FolderBrowserDialog()
                dialog.Description =
                    "The remembered output folder is unavailable. " &
                    "Choose another output folder."
                dialog.SelectedPath = initialPath
                If dialog.ShowDialog(owner) <> DialogResult.OK Then
                    Throw New IO.IOException(ex.Message, ex)
                End If
                EnsureOutputRoot(dialog.SelectedPath)
                SaveOutputRoot(dialog.SelectedPath)
                Return dialog.SelectedPath
            End Using
        End Try
    End Function

    ''' <summary>
    ''' All failures, including the Need checks, end in a warning box and are never rethrown.
    ''' Cancelling the slicer picker returns without any message.
    ''' </summary>
    Private Sub OpenCurrentStlInSlicer(
        stlPath As String,
        owner As IWin32Window)

        Try
            Need(
                stlPath <> "" AndAlso
                IO.File.Exists(stlPath),
                "The current STL file is unavailable. " &
                "Create a new print copy first.")
            Dim settingsType = SettingsServiceType()
            Dim getMethod = settingsType.GetMethod(
                "GetSlicerExecutable",
                Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.Static)
            Dim setMethod = settingsType.GetMethod(
                "SetSlicerExecutable",
                Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.Static)
            Need(
                getMethod IsNot Nothing AndAlso
                setMethod IsNot Nothing,
                "3D Print Thread slicer settings are unavailable.")

            Dim slicerPath =
                CStr(getMethod.Invoke(
                    Nothing,
                    Nothing))
            ' The user is asked only when no slicer is stored or the stored file no longer exists.
            If slicerPath = "" OrElse
                    Not IO.File.Exists(slicerPath) Then

                Using dialog As New OpenFileDialog()
                    dialog.Title = "Choose your slicer application"
                    dialog.Filter =
                        "Applications (*.exe)|*.exe"
                    dialog.CheckFileExists = True
                    dialog.Multiselect = False
                    If dialog.ShowDialog(owner) <> DialogResult.OK Then
                        Return
                    End If
                    slicerPath = dialog.FileName
                    ' Saved before the launch, so the choice is remembered even if Open fails
                    ' afterwards.
                    setMethod.Invoke(
                        Nothing,
                        New Object() {slicerPath})
                End Using
            End If

            Dim launcherType = System.Type.GetType(
                "PrintThread.AddIn.SlicerLauncher, PrintThread.AddIn",
                False)
            Need(
                launcherType IsNot Nothing,
                "3D Print Thread slicer launcher is unavailable.")

            Dim openMethod = launcherType.GetMethod(
                "Open",
                Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.Static)
            Need(
                openMethod IsNot Nothing,
                "3D Print Thread slicer launcher is incomplete.")

            Try
                ' Both paths go in as strings, slicer first, and failures are unwrapped to the
                ' launcher's own message for the warning box.
                openMethod.Invoke(
                    Nothing,
                    New Object() {slicerPath, stlPath})
            Catch ex As Reflection.TargetInvocationException
                If ex.InnerException IsNot Nothing Then
                    Throw New InvalidOperationException(
                        ex.InnerException.Message,
                        ex.InnerException)
                End If
                Throw
            End Try
            ' Shown only after Open returns without throwing.
            LaMessageBox.Show(
                owner,
                "STL opened in slicer." & vbCrLf &
                "No physical print was started.",
                "3D print",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            LaMessageBox.Show(
                owner,
                ex.Message,
                "3D print",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Two modes: when either model path is given, the header and success come from which files
    ''' exist on disk; with neither, success means the title equals "IPT and STL saved". For
    ''' example, an existing IPT and a missing STL give "Print copy created · STL failed", state
    ''' "IPT" and a failed result, so the copy button shows.
    ''' </summary>
    Private Sub ResultDialog(title As String, folder As String, message As String, log As StringBuilder, owner As IWin32Window, Optional iptPath As String = "", Optional stlPath As String = "", Optional threadCount As Integer = 0)
        Using form As New Form()
            Dim hasModels = iptPath <> "" OrElse stlPath <> ""
            Dim iptExists = iptPath <> "" AndAlso System.IO.File.Exists(iptPath)
            Dim stlExists = stlPath <> "" AndAlso System.IO.File.Exists(stlPath)
            Dim headerTitle = title
            If hasModels Then headerTitle = If(iptExists, If(stlExists, "Print copy created", "Print copy created · STL failed"), "No print copy created")
            Dim modelState = If(iptExists, If(stlExists, "IPT + STL", "IPT"), If(stlExists, "STL", "No output"))
            Dim folderPath = folder
            ' The folder shown is the STL's folder, then the IPT's, then the folder passed in.
            If stlExists Then
                folderPath = IO.Path.GetDirectoryName(stlPath)
            ElseIf iptExists Then

                folderPath = IO.Path.GetDirectoryName(iptPath)
            End If
            form.Text = "3D Print Thread – " & headerTitle
            ' The height is only a starting value; onLayoutChanged replaces it with the layout's
            ' preferred height once the form is shown.
            form.ClientSize = New Size(730, 235)
            form.MinimumSize = New Size(660, 0)
            form.Font = LaTheme.Typeface(12)
            form.BackColor = LaTheme.Paper
            form.ForeColor = LaTheme.Ink
            ' Scaling is turned off so the fixed pixel widths and sizes below apply exactly as
            ' written.
            form.AutoScaleMode = AutoScaleMode.None
            form.StartPosition = FormStartPosition.CenterParent
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.MaximizeBox = False
            form.MinimizeBox = False
            Dim root As New TableLayoutPanel()
            root.Dock = DockStyle.Top
            root.AutoSize = True
            root.AutoSizeMode = AutoSizeMode.GrowAndShrink
            root.Padding = New Padding(22, 18, 22, 18)
            root.ColumnCount = 1
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            root.RowCount = 4
            For i As Integer = 0 To 3
                root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Next
            Dim header As New LaHeader()
            header.TitleText = headerTitle
            header.Compact = True
            header.ShowBrand = False
            header.Subtitle = ""
            root.Controls.Add(header, 0, 0)
            Dim succeeded =
                If(hasModels,
                    iptExists AndAlso stlExists,
                    title = "IPT and STL saved")
            ' Split always returns at least one element, so an empty message gives an empty
            ' headline.
            Dim headline =
                message.Split(
                    New String() {vbCrLf},
                    StringSplitOptions.None)(0).Trim()
            ' When a model file exists, the summary counts locations, for example 4 with both
            ' files gives "4 thread locations created · IPT + STL". Otherwise the first message
            ' line is used, with the open-IPT sentence removed on success.
            Dim summary = If(hasModels AndAlso (iptExists OrElse stlExists), threadCount.ToString() & " thread locations created · " & modelState, If(succeeded, headline.Replace("The new IPT remains open.", "").Trim(), headline))
            Dim lead = LaTheme.Label(summary, False)
            lead.Font = form.Font
            ' Amber marks a failed result, except that "Check details" keeps the normal ink
            ' colour.
            lead.ForeColor = If(succeeded OrElse title = "Check details", LaTheme.Ink, LaTheme.Amber)
            lead.AutoSize = True
            lead.Dock = DockStyle.Top
            lead.MaximumSize = New Size(680, 0)
            lead.Margin = New Padding(0, 6, 0, 12)
            root.Controls.Add(lead, 0, 1)
            Dim detailText As New StringBuilder()
            detailText.AppendLine(message)
            If folderPath <> "" Then
                detailText.AppendLine()
                detailText.AppendLine("Output folder: " & folderPath)
                If IO.Directory.Exists(folderPath) Then
                    Try
                        ' Only files with these two suffixes are listed, matched
                        ' case-insensitively; a failure to read the folder is reported as a line
                        ' in the text.
                        For Each file In IO.Directory.GetFiles(folderPath)
                            Dim name = IO.Path.GetFileName(file)
                            If name.EndsWith("_3D_Threads.ipt", StringComparison.OrdinalIgnoreCase) OrElse
                                name.EndsWith("_3D_Threads_mm.stl", StringComparison.OrdinalIgnoreCase) Then

                                detailText.AppendLine(name)
                            End If
                        Next
                    Catch ex As Exception
                        detailText.AppendLine("Could not read the file list: " & ex.Message)
                    End Try
                End If
            End If
            Dim details As New System.Windows.Forms.TextBox()
            details.Multiline = True
            details.ReadOnly = True
            details.ScrollBars = ScrollBars.Vertical
            details.Dock = DockStyle.Top
            details.Height = 150
            details.Text = detailText.ToString()
            details.BackColor = LaTheme.Soft
            details.ForeColor = LaTheme.Ink
            details.BorderStyle = BorderStyle.FixedSingle
            ' The details start open only for "Check details"; elsewhere the Details button
            ' toggles them.
            details.Visible = (title = "Check details")
            details.TabStop = (title = "Check details")
            details.AccessibleName = "Full result details"
            root.Controls.Add(details, 0, 2)
            Dim actions As New FlowLayoutPanel()
            actions.Dock = DockStyle.Top
            actions.AutoSize = True
            actions.WrapContents = True
            actions.FlowDirection = FlowDirection.LeftToRight
            actions.Margin = New Padding(0, 5, 0, 0)
            Dim detailsButton = LaTheme.Button("Details", False, "")
            detailsButton.Width = 106
            Dim copyDetails = LaTheme.Button("Copy details", False, "")
            copyDetails.Width = 190
            ' Offered only for failures other than "Check details"; it copies the log, not the
            ' text shown in the details box.
            copyDetails.Visible = (Not succeeded AndAlso title <> "Check details")
            AddHandler copyDetails.Click, Sub() CopyDiagnostic(log.ToString(), form)
            Dim closeButton = LaTheme.Button("Close", False, "")
            closeButton.Width = 116
            closeButton.DialogResult = DialogResult.Cancel
            Dim openFolderButton = LaTheme.Button("Open folder", True, "arrow")
            openFolderButton.Width = 224
            ' The button is hidden when no existing folder is known, and Enter then falls back to
            ' Close.
            Dim canOpenFolder = folderPath <> "" AndAlso IO.Directory.Exists(folderPath)
            openFolderButton.Visible = canOpenFolder
            openFolderButton.Enabled = canOpenFolder
            AddHandler openFolderButton.Click, Sub()
                                               ' Shell execution opens the folder in the system
                                               ' file browser.
                                               Process.Start(New ProcessStartInfo(folderPath) With {.UseShellExecute = True})
                                           End Sub
            Dim slicerButton = LaTheme.Button("3D print", False, "printer")
            slicerButton.Width = 150
            slicerButton.Visible = stlExists
            slicerButton.Enabled = stlExists
            AddHandler slicerButton.Click, Sub() OpenCurrentStlInSlicer(stlPath, form)
            actions.Controls.AddRange(New Control() {detailsButton, copyDetails, closeButton, openFolderButton, slicerButton})
            root.Controls.Add(actions, 0, 3)
            form.Controls.Add(root)
            ' The width stays as it is, and the height follows the layout, so the dialog grows and
            ' shrinks as the details are shown or hidden.
            Dim onLayoutChanged As Action = Sub()
                                                form.ClientSize = New Size(form.ClientSize.Width, root.PreferredSize.Height)
                                            End Sub
            AddHandler detailsButton.Click, Sub()
                                                Dim detailsVisible = details.Visible
                                                detailsButton.Text = If(detailsVisible, "Details", "Details (Hide)")
                                                details.Visible = Not detailsVisible
                                                details.TabStop = Not detailsVisible
                                                onLayoutChanged()
                                            End Sub
            ' Sized on Shown, after the controls have been laid out, so PreferredSize is final;
            ' focus starts on Close.
            AddHandler form.Shown, Sub()
                                       onLayoutChanged()
                                       closeButton.Focus()
                                   End Sub
            form.AcceptButton = If(canOpenFolder, openFolderButton, closeButton)
            form.CancelButton = closeButton
            ' Blocks until the dialog closes; the Using block then disposes the form and every
            ' control on it.
            form.ShowDialog(owner)
        End Using

    End Sub


End Module
