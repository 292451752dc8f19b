' Event handlers for a thread-conversion dialog. RefreshDialogState rebuilds the switches, grid
' marks, report text, notices, tooltips and log from DialogHandlers.RunState and the option
' controls. The option, selection and folder handlers change RunState.Threads or OutputPath and
' then invoke CheckAction. The closing handlers set RunState.ResultCode and Owner.DialogResult.
' Grid row i is treated as RunState.Threads(i) throughout. IsBusy, DetailsRow, ConflictRows,
' ConflictIndex and LoggedReportText are shared between the handlers. Three small holder classes
' follow: one checks a cylinder run against a thread spec, and two copy diagnostic and dialog
' fields.
Imports System.Text

Partial Module ThreadEngine
    Partial Friend NotInheritable Class DialogControls

        ''' <summary>
        ''' The order of steps matters. Grid rows and ConflictRows are refreshed first, and the Try
        ''' block then decides CreateButton.Enabled and ReportTextBox.Text. Everything after End Try
        ''' reads those two as the outcome of validation.
        ''' </summary>
        Friend Sub RefreshDialogState()
            ' When full profile is on, the shallow switch is hidden and disabled, but
            ' ShallowSwitch.Checked is still passed to every call below.
            ShallowSwitch.Enabled = Not FullProfileSwitch.Checked
            ShallowSwitch.Visible = Not FullProfileSwitch.Checked
            ' A fixed en-US culture keeps the decimal point as '.'. For example, a clearance of
            ' 0.2 gives "Internal +0.20 mm · External −0.20 mm".
            HintLabel.Text = "Internal +" & ClearanceInput.Value.ToString(
                "0.00", Globalization.CultureInfo.GetCultureInfo("en-US")
            ) & " mm · External −" & ClearanceInput.Value.ToString(
                "0.00", Globalization.CultureInfo.GetCultureInfo("en-US")
            ) & " mm"
            ' The stepper buttons are disabled at the input's bounds, so they can never push the
            ' value past Minimum or Maximum.
            ClearanceUp.Enabled = ClearanceInput.Value < ClearanceInput.Maximum
            ClearanceDown.Enabled = ClearanceInput.Value > ClearanceInput.Minimum
            ConversionOptions.AccessibleDescription = If(FullProfileSwitch.Checked, "Full profile", "Existing bore") & "; Fortsetzen " & If(ExtendFullSwitch.Checked, "ein", "aus")
            SelectMappedMenuItem.Enabled = DialogHandlers.RunState.Threads.Exists(Function(s As ThreadSpec) MappingComplete(s))
            StatusLabel.Text = If(FullProfileSwitch.Checked, "Full profile: internal crests are about 25% flat. Bore adjustments are shown " &
                         "before generation.", "Shallow profile: reduced flank height. The existing bore limits the depth.")
            RefreshSelectionRows(Grid, DialogHandlers.RunState.Threads, DialogHandlers.RunState.BodyRuns, ExtendFullSwitch.Checked, ClearanceInput.Value, ShallowSwitch.Checked, FullProfileSwitch.Checked)
            ' ConflictRows is recomputed on every refresh. CycleConflicts, DescriptionLabel and
            ' the notice button text below read it.
            ConflictRows = MarkThreadConflictRows(Grid, DialogHandlers.RunState.Threads, DialogHandlers.RunState.BodyRuns, ExtendFullSwitch.Checked, ClearanceInput.Value, ShallowSwitch.Checked, FullProfileSwitch.Checked)
            ' The index check guards against grid rows past the end of Threads. Only a selected,
            ' supported thread can be mapped.
            MapButton.Enabled = Not Grid.CurrentRow Is Nothing AndAlso
                        Grid.CurrentRow.Index < DialogHandlers.RunState.Threads.Count AndAlso
                        DialogHandlers.RunState.Threads(Grid.CurrentRow.Index).SelectedForConversion AndAlso
                        DialogHandlers.RunState.Threads(Grid.CurrentRow.Index).Supported
            ' Deselected threads are ignored. Each selected thread must be supported and have
            ' exactly ExpectedCount jobs, and an ExpectedCount of 0 blocks printing. With nothing
            ' selected, TrueForAll returns True.
            PrintButton.Enabled = DialogHandlers.RunState.Threads.TrueForAll(Function(s As ThreadSpec) _
                           Not s.SelectedForConversion OrElse
                           (s.Supported AndAlso s.ExpectedCount > 0 AndAlso s.Jobs.Count = s.ExpectedCount))
            Dim jobs As List(Of ThreadJob) = Nothing
            Try
                ' The output path is limited to 110 characters. A rejection here ends in the
                ' Catch, just like a ValidateJobs failure.
                Need(DialogHandlers.RunState.OutputPath.Length <= 110, "Choose a shorter output folder, for example C:\3D_Print.")
                Dim check As List(Of ThreadJob) =
                ValidateJobs(DialogHandlers.RunState.PartDoc, DialogHandlers.RunState.Threads, ClearanceInput.Value, ExtendFullSwitch.Checked, ShallowSwitch.Checked, FullProfileSwitch.Checked)
                ' jobs is set only after ValidateJobs returns. If anything above throws, it stays
                ' Nothing, and the notices check below relies on that.
                jobs = check
                ' CreateButton is enabled only when validation returns without throwing.
                CreateButton.Enabled = True
                Dim shallow As List(Of ThreadJob) = check.FindAll(Function(j As ThreadJob) j.ShallowProfile)
                ' Red marks a shallow profile, but the build-up check below resets the colour to Ink
                ' when any job needs core fill, so build-up wins over shallow.
                ReportTextBox.ForeColor = If(shallow.Count > 0, LaTheme.Red, LaTheme.Ink)
                ' For example, 3 jobs and 2 deselected specs give "3 selected thread locations
                ' ready; 2 features deselected".
                ReportTextBox.Text = check.Count.ToString() & " selected thread locations ready; " & DialogHandlers.RunState.Threads.FindAll(Function(s As ThreadSpec) Not s.SelectedForConversion).Count.ToString() & " features deselected. Output: IPT + STL (high resolution / mm)."
                For Each job As ThreadJob In check
                    ' Job lengths are multiplied by 10 for display in mm. For example, Length 1.5
                    ' gives "Länge=15 mm".
                    If job.Assignment.StartsWith("Verlorenen Bezug") OrElse job.Assignment.StartsWith("Anordnung aus") OrElse job.LinkedOversize Then ReportTextBox.Text &= vbCrLf &
                        job.Name & ": " & job.Assignment & "; Länge=" & Fmt(job.Length * 10) & " mm"
                Next
                For Each job As ThreadJob In check
                    ' A thread shorter than two pitches is reported but not lengthened. For
                    ' example, Length 0.15 and Pitch 0.1 give a ratio of 1.5 and a reported length
                    ' of 1.5 mm.
                    If job.Length < 2 * job.Pitch Then ReportTextBox.Text &= vbCrLf &
                        "KURZES GEWINDE " & job.Name & ": " & Fmt(job.Length / job.Pitch) & " pitches; length remains " & Fmt(job.Length * 10) & " mm."
                    ' OriginalRadius × 20 turns the stored radius into a diameter in mm. The
                    ' target is DiameterMM minus the clearance. For example, radius 0.4 and
                    ' DiameterMM 8 with clearance 0.2 give Ø8 to 7.8.
                    If job.LinkedOversize Then ReportTextBox.Text &= vbCrLf &
                        "ROHMASS " & job.Name & ": Ø" & Fmt(job.OriginalRadius * 20) & " to target outside diameter" & Fmt(job.DiameterMM - ClearanceInput.Value) & " mm; only in the selected print-copy region."
                Next
                Dim build As List(Of ThreadJob) = check.FindAll(Function(j As ThreadJob) j.NeedsCoreFill)
                ' The full-profile note appears only when at least one internal job exists.
                If FullProfileSwitch.Checked AndAlso check.Exists(Function(j As ThreadJob) j.Internal) Then ReportTextBox.Text &= vbCrLf &
                    "FULL PROFILE: internal threads have about 25% flat crest per pitch; pitch and " & "target outside diameter remain unchanged."
                If build.Count > 0 Then
                    ReportTextBox.ForeColor = LaTheme.Ink
                    ReportTextBox.Text &= vbCrLf & "BUILD-UP IN THE PRINT COPY ONLY: healing of curved bore edges is checked during generation."
                    For Each j As ThreadJob In build
                        ReportTextBox.Text &= vbCrLf & ProfileDepthMessage(j)
                    Next
                End If
                ' A job that needs core fill and is also shallow gets its ProfileDepthMessage
                ' twice, once in each section.
                If shallow.Count > 0 Then
                    ReportTextBox.Text &= vbCrLf & "SHALLOW PRINT PROFILE: reduced flank height; fit and load capacity unverified."
                    For Each j As ThreadJob In shallow
                        ReportTextBox.Text &= vbCrLf & ProfileDepthMessage(j)
                    Next
                End If
            Catch ex As Exception
                ' Any failure disables creation and replaces the whole report with the exception
                ' message in red.
                CreateButton.Enabled = False
                ReportTextBox.ForeColor = LaTheme.Red
                ReportTextBox.Text = ex.Message
                ' The mapping hint is added only when some selected thread still fails
                ' MappingComplete.
                If DialogHandlers.RunState.Threads.Exists(Function(s As ThreadSpec) s.SelectedForConversion AndAlso Not MappingComplete(s)) Then ReportTextBox.Text &=
                vbCrLf & "Map or deselect missing locations. 'Select fully mapped threads' selects all fully captured locations."
            End Try
            ' This resets the caret so the report box shows its first line after each rebuild.
            ReportTextBox.SelectionStart = 0
            ReportTextBox.SelectionLength = 0
            ReportTextBox.ScrollToCaret()
            ' These two actions run after the report is final, so they see the current
            ' CreateButton and report state.
            RefreshAction.Invoke()
            ApplyAction.Invoke()
            DialogHandlers.Tips.SetToolTip(OutputFolderBox, DialogHandlers.RunState.OutputPath)
            ' While creation is blocked, the button's tooltip shows the full report text as the
            ' reason.
            DialogHandlers.Tips.SetToolTip(CreateButton, If(CreateButton.Enabled, "Create threads in the print copy and save IPT and STL.", ReportTextBox.Text))
            DescriptionLabel.ForeColor = If(CreateButton.Enabled, LaTheme.Ink, LaTheme.Amber)
            Dim notices As New List(Of String)
            ' On failure, jobs is Nothing or CreateButton is off, and the notices fall back to the
            ' report text.
            If Not jobs Is Nothing AndAlso CreateButton.Enabled Then
                ' One thread can yield several jobs. For example, 2 selected threads and 5 jobs
                ' give "2 threads · 5 thread locations selected", while equal counts give the
                ' short form.
                Dim selected As Integer = DialogHandlers.RunState.Threads.FindAll(Function(s As ThreadSpec) s.SelectedForConversion).Count
                DescriptionLabel.Text = If(selected <> jobs.Count,
                    selected.ToString() & " threads · " & jobs.Count.ToString() & " thread locations selected",
                    jobs.Count.ToString() & " threads selected")
                For Each j As ThreadJob In jobs
                    If j.NeedsCoreFill Then notices.Add(j.Name & ": the bore is adjusted in the print copy only.")
                    ' The part of the name before '#' is kept, and '.' becomes ',' in both
                    ' diameters. For example, "M8 # 2" with radius 0.4 gives "M8: outside diameter
                    ' 8 → 7,8 mm" at a clearance of 0.2.
                    If j.LinkedOversize Then notices.Add(j.Name.Split("#"c)(0).Trim() & ": outside diameter " & Fmt(j.OriginalRadius * 20).Replace(".", ",") & " → " & Fmt(j.DiameterMM - ClearanceInput.Value).Replace(".", ",") & " mm · Only in the selected print-copy region")
                    If j.ShallowProfile Then notices.Add(j.Name & ": shallow print profile, reduced flank height; fit and load capacity are unverified.")
                    ' The grid tooltip is set only when a short thread exists. This method never
                    ' clears it.
                    If j.Length < 2 * j.Pitch Then DialogHandlers.Tips.SetToolTip(Grid, "Short threads: length stays unchanged. See the affected row for details.")
                Next
            Else
                ' The failure description is chosen in priority order: nothing selected (or no
                ' threads at all), then the first unmapped selected thread, then conflicts, and
                ' finally the first report line.
                Dim failed As ThreadSpec = DialogHandlers.RunState.Threads.Find(Function(s As ThreadSpec) s.SelectedForConversion AndAlso Not MappingComplete(s))
                If Not DialogHandlers.RunState.Threads.Exists(Function(s As ThreadSpec) s.SelectedForConversion) Then
                    DescriptionLabel.Text = If(DialogHandlers.RunState.Threads.Count = 0, "No thread detected. Add a thread.", "Select at least one thread.")
                ElseIf failed IsNot Nothing Then
                    DescriptionLabel.Text = If(failed.Supported, "Face for " & failed.Name & " missing. Map or deselect it.", failed.Name & ": unsupported thread type. Deselect it.")
                ElseIf ConflictRows.Count > 0 Then
                    DescriptionLabel.Text = ConflictRows.Count.ToString() & " conflicting threads · Please check"
                Else
                    DescriptionLabel.Text = ReportTextBox.Text.Split(New String() {vbCrLf}, StringSplitOptions.None)(0)
                End If
                ' On failure the report is always added as a notice, so the notice panel is shown
                ' in that case.
                notices.Add(ReportTextBox.Text)
            End If
            DialogHandlers.Tips.SetToolTip(DescriptionLabel, ReportTextBox.Text)
            ImportantNotices.Message = String.Join(vbCrLf, notices.ToArray())
            ImportantNotices.MessageLabel.ForeColor = If(CreateButton.Enabled, LaTheme.Ink, LaTheme.Amber)
            ImportantNotices.Visible = notices.Count > 0
            ' The notice button's text matches what CycleConflicts will do: step through
            ' conflicts, or open the details dialog when there are none.
            ImportantNotices.ActionButton.Text = If(ConflictRows.Count > 0, "Show conflict", "Check details")
            OutputFormatLabel.Visible = CreateButton.Enabled
            LaTheme.SizeThreadRows(Grid, DialogHandlers.RunState.Threads)
            ' With no threads, the empty-state panel shrinks to its label height plus 24 px.
            ' Otherwise it matches the grid height.
            EmptyStatePanel.Height = If(DialogHandlers.RunState.Threads.Count = 0, EmptyStateLabel.PreferredHeight + 24, Grid.Height)
            Grid.Invalidate()
            ReportText = ReportTextBox.Text
            ' The log and file are written only when the report text changes, so repeated
            ' refreshes with the same outcome add no duplicate entries.
            If ReportText <> LoggedReportText Then
                DialogHandlers.RunState.ReportBuilder.AppendLine("DIALOGSTATUS v0.20 | Spiel=" & Fmt(ClearanceInput.Value) & " mm | Durchgehend=" & ExtendFullSwitch.Checked.ToString() &
                    " | Flaches Druckprofil zugelassen=" & ShallowSwitch.Checked.ToString() & " | Vollprofil=" & FullProfileSwitch.Checked.ToString() & vbCrLf & ReportText)
                ' The log is saved next to the source path. Each entry records the current options
                ' and whether OK is enabled.
                SaveLog(DialogHandlers.RunState.SourcePath, DialogHandlers.RunState.ReportBuilder, "Einstellungen prüfen; OK aktiviert=" & CreateButton.Enabled.ToString())
                LoggedReportText = ReportText
            End If
        End Sub
        ''' <summary>
        ''' All four option handlers do nothing of their own; they only invoke CheckAction.
        ''' </summary>
        Friend Sub OnBoreOptionChanged(sender As Object, e As EventArgs)
            CheckAction.Invoke()
        End Sub
        Friend Sub OnThroughOptionChanged(sender As Object, e As EventArgs)
            CheckAction.Invoke()
        End Sub
        Friend Sub OnFlatOptionChanged(sender As Object, e As EventArgs)
            CheckAction.Invoke()
        End Sub
        Friend Sub OnFullProfileChanged(sender As Object, e As EventArgs)
            CheckAction.Invoke()
        End Sub
        ''' <summary>
        ''' This commits a pending checkbox edit in column 0 at once, so the cell value read in
        ''' HandleCellContentClick is already the new one.
        ''' </summary>
        Friend Sub CommitCheckboxEdit(sender As Object, e As EventArgs)
            If Grid.IsCurrentCellDirty AndAlso
            Not Grid.CurrentCell Is Nothing AndAlso Grid.CurrentCell.ColumnIndex = 0 Then Grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub
        Friend Sub HandleCellContentClick(sender As Object, e As DataGridViewCellEventArgs)
            ' Header clicks (RowIndex -1), rows past Threads and columns other than the checkbox
            ' column are ignored.
            If e.RowIndex < 0 OrElse e.RowIndex >= DialogHandlers.RunState.Threads.Count OrElse e.ColumnIndex <> 0 Then Exit Sub
            DialogHandlers.RunState.Threads(e.RowIndex).SelectedForConversion = CBool(Grid.Rows(e.RowIndex).Cells(0).Value)
            ' While IsBusy is set by a bulk update, the per-click re-check is skipped. The bulk
            ' method runs CheckAction once at the end.
            If Not IsBusy Then CheckAction.Invoke()
        End Sub
        ''' <summary>
        ''' IsBusy stays True while cells are written. The Finally resets it even if a row write
        ''' throws, so clicks are never left suppressed.
        ''' </summary>
        Friend Sub SetAllSelection(value As Boolean)
            IsBusy = True
            Try
                ' Ending the edit first stops an open cell edit from being committed over the
                ' values written below.
                Grid.EndEdit()
                ' This assumes the grid has at least Threads.Count rows, kept in the same order as
                ' Threads.
                For i As Integer = 0 To DialogHandlers.RunState.Threads.Count - 1
                    DialogHandlers.RunState.Threads(i).SelectedForConversion = value
                    Grid.Rows(i).Cells(0).Value = value
                Next
            Finally
                IsBusy = False
            End Try
            CheckAction.Invoke()
        End Sub
        Friend Sub SelectAllThreads(sender As Object, e As EventArgs)
            ToggleAction.Invoke(True)
        End Sub
        Friend Sub DeselectAllThreads(sender As Object, e As EventArgs)
            ToggleAction.Invoke(False)
        End Sub
        ''' <summary>
        ''' Each thread's selection is set to its MappingComplete result, so any unmapped thread is
        ''' deselected. Every decision is also logged.
        ''' </summary>
        Friend Sub SelectFullyMappedThreads(sender As Object, e As EventArgs)
            IsBusy = True
            Try
                Grid.EndEdit()
                For i As Integer = 0 To DialogHandlers.RunState.Threads.Count - 1
                    Dim mapped As Boolean = MappingComplete(DialogHandlers.RunState.Threads(i))
                    DialogHandlers.RunState.Threads(i).SelectedForConversion = mapped
                    Grid.Rows(i).Cells(0).Value = mapped
                    DialogHandlers.RunState.ReportBuilder.AppendLine(
                        "AUSWAHL ZUGEORDNET " & DialogHandlers.RunState.Threads(i).Name & " | " &
                        If(mapped, "Generate", "Deselected; mapping incomplete"))
                Next
            Finally
                IsBusy = False
            End Try
            CheckAction.Invoke()
        End Sub
        ''' <summary>
        ''' Moving to a different row closes an open details panel. RefreshAction runs on every row
        ''' change.
        ''' </summary>
        Friend Sub HandleRowChanged(sender As Object, e As EventArgs)
            If Not Grid.CurrentRow Is Nothing AndAlso DetailsPanel.Visible AndAlso
            Grid.CurrentRow.Index <> DetailsRow Then
                DetailsRow = -1
                ApplyAction.Invoke()
            End If
            RefreshAction.Invoke()
        End Sub
        Friend Sub ToggleDetailRow(index As Integer)
            ' Toggling the row that is already open closes details (-1). Any other index opens
            ' that row instead.
            DetailsRow = If(DetailsRow = index, -1, index)
            ApplyAction.Invoke()
            RefreshAction.Invoke()
        End Sub
        Friend Sub CycleConflicts(sender As Object, e As EventArgs)
            ' With no conflicts, the button opens the details dialog with the current report
            ' instead of navigating.
            If ConflictRows.Count = 0 Then
                ResultDialog("Check details", "", ReportTextBox.Text, DialogHandlers.RunState.ReportBuilder, DialogHandlers.Owner, "", "", 0)
                Exit Sub
            End If

            ' The index steps forward and wraps. For example, with 3 conflicts, index 2 moves to
            ' 0. The Mod also pulls a stale index back into range after ConflictRows shrinks.
            ConflictIndex = (ConflictIndex + 1) Mod ConflictRows.Count
            Dim row As Integer = ConflictRows(ConflictIndex)

            ' Setting the current cell on a named column moves the selection to the row, and the
            ' row is then scrolled to the top and its details opened.
            Grid.CurrentCell = Grid.Rows(row).Cells("c2")
            Grid.FirstDisplayedScrollingRowIndex = row
            DetailsRow = row
            ApplyAction.Invoke()
            RefreshAction.Invoke()
            ScrollPanel.ScrollControlIntoView(EmptyStatePanel)
        End Sub
        Friend Sub HandleCellClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.RowIndex >= DialogHandlers.RunState.Threads.Count Then Exit Sub
            ' A click in column 0 only flips the grid cell. Column "DetailAktion" toggles the
            ' row's details panel.
            If e.ColumnIndex = 0 Then
                Grid.Rows(e.RowIndex).Cells(0).Value =
                Not CBool(Grid.Rows(e.RowIndex).Cells(0).Value)
            ElseIf Grid.Columns(e.ColumnIndex).Name = "DetailAktion" Then
                ToggleDetailsAction.Invoke(e.RowIndex)
            End If
        End Sub
        Friend Sub HandleKeyDown(sender As Object, e As KeyEventArgs)
            If Grid.CurrentCell Is Nothing Then Exit Sub
            Dim index As Integer = Grid.CurrentCell.RowIndex
            If index < 0 OrElse index >= DialogHandlers.RunState.Threads.Count Then Exit Sub
            ' Space on the checkbox column flips the value itself. SuppressKeyPress stops the grid
            ' from handling the same key press again.
            If e.KeyCode = Keys.Space AndAlso Grid.CurrentCell.ColumnIndex = 0 Then
                e.Handled = True
                e.SuppressKeyPress = True
                Grid.Rows(index).Cells(0).Value =
                Not CBool(Grid.Rows(index).Cells(0).Value)
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Space Then
                If Grid.CurrentCell.OwningColumn.Name = "DetailAktion" Then
                    e.Handled = True
                    e.SuppressKeyPress = True
                    ToggleDetailsAction.Invoke(index)
                End If
            End If
        End Sub
        Friend Sub ClearCurrentRowCheck(sender As Object, e As EventArgs)
            If Not Grid.CurrentRow Is Nothing Then Grid.CurrentRow.Cells(0).Value = False
        End Sub
        Friend Sub AcceptCurrentThread(sender As Object, e As EventArgs)
            If Not Grid.CurrentRow Is Nothing Then
                ' ChosenRow is stored before the check, so it is updated even when the dialog
                ' stays open.
                DialogHandlers.RunState.ChosenRow = Grid.CurrentRow.Index
                ' This uses the same condition as MapButton.Enabled: the row must be selected and
                ' supported.
                If DialogHandlers.RunState.Threads(DialogHandlers.RunState.ChosenRow).SelectedForConversion AndAlso
                DialogHandlers.RunState.Threads(DialogHandlers.RunState.ChosenRow).Supported Then
                    ' ResultCode 2 with Retry sets this exit apart from ConfirmClicked (4) and
                    ' ContinueClicked (1), which both close with OK.
                    DialogHandlers.RunState.ResultCode = 2
                    DialogHandlers.Owner.DialogResult = DialogResult.Retry
                    DialogHandlers.Owner.Close()
                End If
            End If
        End Sub
        ''' <summary>
        ''' The dialog closes only when the fresh re-check leaves CreateButton enabled. Otherwise it
        ''' stays open with the updated report.
        ''' </summary>
        Friend Sub ConfirmClicked(sender As Object, e As EventArgs)
            ' Commit the last edit and re-evaluate before reading CreateButton.Enabled, so the
            ' decision reflects what is on screen.
            Grid.EndEdit()
            CheckAction.Invoke()
            If CreateButton.Enabled Then
                DialogHandlers.RunState.ResultCode = 4
                DialogHandlers.Owner.DialogResult = DialogResult.OK
                DialogHandlers.Owner.Close()
            End If
        End Sub
        ''' <summary>
        ''' This works like ConfirmClicked and differs only in ResultCode 1.
        ''' </summary>
        Friend Sub ContinueClicked(sender As Object, e As EventArgs)
            Grid.EndEdit()
            CheckAction.Invoke()
            If CreateButton.Enabled Then
                DialogHandlers.RunState.ResultCode = 1
                DialogHandlers.Owner.DialogResult = DialogResult.OK
                DialogHandlers.Owner.Close()
            End If
        End Sub
        Friend Sub ChooseOutputFolder(sender As Object, e As EventArgs)
            Using dialog As New FolderBrowserDialog
                dialog.Description = "Choose output folder"
                dialog.SelectedPath = DialogHandlers.RunState.OutputPath

                If dialog.ShowDialog(DialogHandlers.Owner) = DialogResult.OK Then
                    Try
                        ' EnsureOutputRoot runs before the path is assigned. If it throws,
                        ' OutputPath and the saved root keep their old values.
                        EnsureOutputRoot(dialog.SelectedPath)
                        DialogHandlers.RunState.OutputPath = dialog.SelectedPath
                        SaveOutputRoot(DialogHandlers.RunState.OutputPath)
                        OutputFolderBox.Text = LaTheme.FolderLabel(DialogHandlers.RunState.OutputPath)
                        OutputFolderBox.AccessibleDescription = DialogHandlers.RunState.OutputPath
                        ' The new path is re-checked against the 110-character limit in
                        ' RefreshDialogState's validation.
                        CheckAction.Invoke()
                    Catch ex2 As Exception
                        LaMessageBox.Show(DialogHandlers.Owner, ex2.Message, "Output folder", MessageBoxButtons.OK,
                                     MessageBoxIcon.Warning)
                    End Try
                End If
            End Using
        End Sub
        Friend Sub CopyDiagnosticClicked(sender As Object, e As EventArgs)
            ' The copied text is the full log followed by the current report and the option
            ' values, so it reflects the dialog even when nothing was logged since the last
            ' change.
            CopyDiagnostic(
            DialogHandlers.RunState.ReportBuilder.ToString() & vbCrLf & "DIALOGSTATUS v0.20" & vbCrLf & ReportText &
            vbCrLf & "Vollprofil=" & FullProfileSwitch.Checked.ToString() &
            "; Flaches Druckprofil zugelassen=" & ShallowSwitch.Checked.ToString() &
            "; Durchgehend=" & ExtendFullSwitch.Checked.ToString() & "; Spiel=" & Fmt(ClearanceInput.Value) & " mm", DialogHandlers.Owner)
        End Sub
        Friend Sub CreateSupportDraft(sender As Object, e As EventArgs)
            Try
                ' If building or opening the draft throws, a warning shows the exception message
                ' and no success message is shown.
                OpenDiagnosticDraft(BuildSafeDiagnostic(DialogHandlers.RunState.InventorApp, DialogHandlers.RunState.Threads, CreateButton.Enabled, ExtendFullSwitch.Checked, FullProfileSwitch.Checked, ShallowSwitch.Checked, ClearanceInput.Value))
                LaMessageBox.Show(DialogHandlers.Owner, "A support draft was opened." & vbCrLf &
                              "The redacted diagnosis is attached." & vbCrLf & vbCrLf &
                              "Nothing has been sent yet.", "Diagnosis ready", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex2 As Exception
                LaMessageBox.Show(DialogHandlers.Owner, ex2.Message, "Diagnosis saved", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub
    End Class


    Partial Friend NotInheritable Class BoreFitFilter
        Public Spec As ThreadSpec

        ''' <summary>
        ''' This tests the run's radius against Spec, passing False to DiameterFits.
        ''' </summary>
        Private Function FitsBore(run As CylinderRun) As Boolean
            Return DiameterFits(Spec, run.Radius, False)
        End Function
    End Class

    Friend NotInheritable Class DiagnosticText
        Public Log As StringBuilder
        Public Summary As String
        Public Detail As String

        ''' <summary>
        ''' This is a copy constructor. A Nothing argument leaves all three fields Nothing. Log is a
        ''' reference assignment, so both instances append to the same StringBuilder.
        ''' </summary>
        Public Sub New(other As DiagnosticText)
            If other IsNot Nothing Then
                Log = other.Log
                Summary = other.Summary
                Detail = other.Detail
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class DialogClosure
        Public Owner As Form
        Public Report As DiagnosticText

        ''' <summary>
        ''' Only Owner is copied. Report stays Nothing even when the source has one.
        ''' </summary>
        Public Sub New(other As DialogClosure)
            If other IsNot Nothing Then
                Owner = other.Owner
            End If
        End Sub
    End Class

End Module
