' Holds the shared state of the thread conversion dialog and the event handlers wired to its
' controls. ConversionView carries the run data: the Inventor application and part, the paths, the
' ThreadSpec list, the report text and a result code. SetupDialogContext ties that run state to
' the owning form, its two context menus and a tooltip. DialogControls holds the form's controls
' and reaches both the run state and the menus through DialogHandlers, so that field must be set
' before any of its handlers fire. Handlers read RunState.Threads by index, which assumes grid row
' i shows thread i.
Imports System.Drawing.Drawing2D

Partial Public Module ThreadEngine
    Partial Friend NotInheritable Class ConversionView
        ''' <summary>
        ''' Joined with CRLF into one text block by SetupDialogContext.ShowReport.
        ''' </summary>
        Public ReportLines As List(Of String)
        Public ReportBuilder As System.Text.StringBuilder
        Public InventorApp As Inventor.Application
        Public OutputPath As String
        Public PartDoc As Inventor.PartDocument
        Public SourcePath As String
        Public ChosenRow As Integer
        ''' <summary>
        ''' CloseWithResult sets this to 3 together with DialogResult.Retry.
        ''' </summary>
        Public ResultCode As Integer
        Public Threads As List(Of ThreadSpec)
        Public Flag As Boolean
        Public BodyRuns As List(Of CylinderRun)

        ''' <summary>
        ''' Copies references, so the new instance shares the same lists, StringBuilder and Inventor
        ''' objects with the source. A Nothing source leaves every field at its default (Nothing, 0
        ''' or False).
        ''' </summary>
        Public Sub New(other As ConversionView)
            If other IsNot Nothing Then
                ReportLines = other.ReportLines
                ReportBuilder = other.ReportBuilder
                Threads = other.Threads
                InventorApp = other.InventorApp
                Flag = other.Flag
                OutputPath = other.OutputPath
                PartDoc = other.PartDoc
                SourcePath = other.SourcePath
                ChosenRow = other.ChosenRow
                ResultCode = other.ResultCode
            End If
        End Sub

        Friend Sub OpenLicense(sender As Object, e As EventArgs)
            ' InventorApp must already be set, because its main frame window handle is read
            ' without a check.
            OpenLicenseSettings(InventorApp.MainFrameHWND)
        End Sub
    End Class

    Partial Friend NotInheritable Class SetupDialogContext
        Public Owner As Form
        Public RunState As ConversionView
        Public PrimaryMenu As ContextMenuStrip
        Public SecondaryMenu As ContextMenuStrip
        Public Tips As ToolTip

        Friend Sub ShowReport(sender As Object, e As EventArgs)
            ' RunState and its ReportLines must be set. The lines are joined with CRLF, and the
            ' shared ReportBuilder is passed along with them.
            ResultDialog("Check details", "", String.Join(vbCrLf, RunState.ReportLines.ToArray), RunState.ReportBuilder, Owner, "", "", 0)
        End Sub

        Friend Sub CloseWithResult(sender As Object, e As EventArgs)
            ' The code is stored before closing, so anything reading RunState after the dialog
            ' returns sees 3 alongside Retry. Setting DialogResult on a modal form already ends
            ' ShowDialog, and Close follows it.
            RunState.ResultCode = 3
            Owner.DialogResult = System.Windows.Forms.DialogResult.Retry
            Owner.Close()
        End Sub
    End Class

    Partial Friend NotInheritable Class DialogControls
        Public EmptyStatePanel As Panel
        Public EmptyStateLabel As Label
        Public MoreSettingsPanel As TableLayoutPanel
        Public CardPanel As TableLayoutPanel
        Public SeparatorPanel As TableLayoutPanel
        Public DescriptionLabel As Label
        Public ActionsPanel As FlowLayoutPanel
        Public ReportTextBox As TextBox
        ''' <summary>
        ''' Index of the thread whose details panel is open. RefreshDetails hides the panel for -1
        ''' or for any index past the thread list.
        ''' </summary>
        Public DetailsRow As Integer
        Public DetailsPanel As Panel
        Public DetailsText As TextBox
        Public ConvertPanel As FlowLayoutPanel
        Public HintLabel As Label
        Public SelectMappedMenuItem As ToolStripMenuItem
        Public StatusLabel As Label
        Public ConflictRows As List(Of Integer)
        Public RefreshAction As System.Action
        Public ApplyAction As System.Action
        Public OutputFolderBox As TextBox
        Public OutputFormatLabel As Label
        Public ReportText As String
        Public LoggedReportText As String
        Public CheckAction As System.Action
        Public IsBusy As Boolean
        Public ToggleAction As System.Action(Of Boolean)
        Public ConflictIndex As Integer
        Public ScrollPanel As Panel
        Public ToggleDetailsAction As System.Action(Of Integer)
        Public DialogHandlers As SetupDialogContext
        Public MenuButton As Button
        Public Grid As DataGridView
        Public ClearanceInput As NumericUpDown
        Private MoreSettingsButton As LaButton
        Public SettingsButton As Button
        Public SelectFaceButton As Button
        Public MappingButton As Button
        Public ExtraButton1, ExtraButton2, ExtraButton3, ExtraButton4 As Button
        Public ExtraButton5, ExtraButton6, ExtraButton7, ExtraButton8 As Button
        Public ConversionOptions As Control
        Public MapButton, ClearanceUp, ClearanceDown, PrintButton, CreateButton As Button
        Public ShallowSwitch, FullProfileSwitch, ExtendFullSwitch As CheckBox
        Friend ImportantNotices As LaNotice

        Public Sub New(other As DialogControls)
            If other IsNot Nothing Then
                MenuButton = other.MenuButton
                Grid = other.Grid
                EmptyStatePanel = other.EmptyStatePanel
                EmptyStateLabel = other.EmptyStateLabel
                ClearanceInput = other.ClearanceInput
                MoreSettingsPanel = other.MoreSettingsPanel
                MoreSettingsButton = other.MoreSettingsButton
                CardPanel = other.CardPanel
                SeparatorPanel = other.SeparatorPanel
                DescriptionLabel = other.DescriptionLabel
                ActionsPanel = other.ActionsPanel
                SettingsButton = other.SettingsButton
                ReportTextBox = other.ReportTextBox
                DetailsRow = other.DetailsRow
                DetailsPanel = other.DetailsPanel
                DetailsText = other.DetailsText
                SelectFaceButton = other.SelectFaceButton
                MappingButton = other.MappingButton
                ConvertPanel = other.ConvertPanel
                ExtraButton1 = other.ExtraButton1
                ExtraButton2 = other.ExtraButton2
                HintLabel = other.HintLabel
                ExtraButton3 = other.ExtraButton3
                ExtraButton4 = other.ExtraButton4
                ExtraButton5 = other.ExtraButton5
                SelectMappedMenuItem = other.SelectMappedMenuItem
                StatusLabel = other.StatusLabel
                ConflictRows = other.ConflictRows
                ExtraButton6 = other.ExtraButton6
                ExtraButton7 = other.ExtraButton7
                RefreshAction = other.RefreshAction
                ApplyAction = other.ApplyAction
                OutputFolderBox = other.OutputFolderBox
                ExtraButton8 = other.ExtraButton8
                OutputFormatLabel = other.OutputFormatLabel
                ReportText = other.ReportText
                LoggedReportText = other.LoggedReportText
                CheckAction = other.CheckAction
                IsBusy = other.IsBusy
                ToggleAction = other.ToggleAction
                ConflictIndex = other.ConflictIndex
                ScrollPanel = other.ScrollPanel
                ToggleDetailsAction = other.ToggleDetailsAction
            End If
        End Sub

        Friend Sub ShowDropDownMenu(sender As Object, e As EventArgs)
            ' The menu opens directly below the button, since the offset is (0, button height) in
            ' the button's own coordinates.
            DialogHandlers.PrimaryMenu.Show(MenuButton, New Point(0, MenuButton.Height))
        End Sub

        Friend Sub PaintGridCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
            PaintThreadCell(Grid, DialogHandlers.RunState.Threads, e)
        End Sub

        Friend Sub ResizeThreadRows(sender As Object, e As DataGridViewColumnEventArgs)
            LaTheme.SizeThreadRows(Grid, DialogHandlers.RunState.Threads)
        End Sub

        Friend Sub UpdateEmptyHeight(sender As Object, e As EventArgs)
            ' With no threads the panel shrinks to the label's preferred height plus 24 pixels, so
            ' a 40 pixel label gives 64. Otherwise it matches the grid height.
            EmptyStatePanel.Height = If(DialogHandlers.RunState.Threads.Count = 0, EmptyStateLabel.PreferredHeight + 24, Grid.Height)
        End Sub

        Friend Sub DecrementValue(sender As Object, e As EventArgs)
            ' Validating first commits any text typed into ClearanceInput to Value, so the step
            ' starts from the typed number.
            DialogHandlers.Owner.ValidateChildren()
            ' Clamped at Minimum. For example, Value 0.05, Increment 0.1 and Minimum 0 give 0
            ' instead of -0.05.
            ClearanceInput.Value = Math.Max(ClearanceInput.Minimum, ClearanceInput.Value - ClearanceInput.Increment)
        End Sub

        Friend Sub IncrementValue(sender As Object, e As EventArgs)
            DialogHandlers.Owner.ValidateChildren()
            ' Clamped because assigning a value above Maximum to NumericUpDown.Value throws
            ' ArgumentOutOfRangeException.
            ClearanceInput.Value = Math.Min(ClearanceInput.Maximum, ClearanceInput.Value + ClearanceInput.Increment)
        End Sub

        Friend Sub ShowClearanceInfo(sender As Object, e As EventArgs)
            ' The value is read once, and the message derives two figures from it: half for the
            ' radial clearance and double for two mating parts. For example, 0.15 shows 0.075
            ' radial and 0.30 combined.
            Dim clearance As Decimal = ClearanceInput.Value
            LaMessageBox.Show(DialogHandlers.Owner,
                "Clearance changes the diameter of each thread." & vbCrLf &
                "Internal: +" & clearance.ToString("0.00") & " mm; external: −" & clearance.ToString("0.00") & " mm." & vbCrLf &
                "Radial clearance per thread: " & (clearance / 2D).ToString("0.000") & " mm." & vbCrLf &
                "If both mating parts are adjusted: " & (clearance * 2D).ToString("0.00") & " mm additional diameter clearance." & vbCrLf &
                "The existing default is 0.15 mm; the printed fit must be checked on the part.",
                "Diameter clearance", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Friend Sub ToggleMoreSettings(sender As Object, e As EventArgs)
            ' The button's Dark state mirrors the panel's visibility. The text is the same in both
            ' states, and Invalidate forces a repaint so the new state shows.
            MoreSettingsPanel.Visible = Not MoreSettingsPanel.Visible
            MoreSettingsButton.Dark = MoreSettingsPanel.Visible
            MoreSettingsButton.Text = "More settings"
            MoreSettingsButton.Invalidate()
        End Sub

        Friend Sub PaintCard(sender As Object, e As PaintEventArgs)
            ' The rectangle is one pixel smaller than the panel, so the right and bottom edges of
            ' the rounded outline (radius 9) fall inside the client area. Using disposes the path
            ' and the pen.
            Using path = LaTheme.RoundPath(New RectangleF(0, 0, CardPanel.Width - 1, CardPanel.Height - 1), 9), pen As New Pen(LaTheme.Line)
                e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                e.Graphics.DrawPath(pen, path)
            End Using
            ' Draws a 20x20 folder symbol 12 pixels from the left and centred vertically, so a 60
            ' pixel card puts it at y 20.
            LaTheme.Symbol(e.Graphics, New RectangleF(12, (CardPanel.Height - 20) / 2, 20, 20), "folder", LaTheme.Ink)
        End Sub

        Friend Sub PaintSeparator(sender As Object, e As PaintEventArgs)
            Using pen As New Pen(LaTheme.Line)
                ' One horizontal line along the top pixel row, inset 14 pixels on each side.
                e.Graphics.DrawLine(pen, 14, 0, SeparatorPanel.Width - 14, 0)
            End Using
        End Sub

        Friend Sub UpdateDescriptionWidth(sender As Object, e As EventArgs)
            ' Label width is the separator width minus the actions' preferred width minus 72, but
            ' never below 220; for example 600 - 200 - 72 = 328. A height of 0 leaves the height
            ' unlimited, so the text wraps downward.
            DescriptionLabel.MaximumSize = New Size(Math.Max(220, SeparatorPanel.Width - ActionsPanel.PreferredSize.Width - 72), 0)
        End Sub

        Friend Sub ShowSettingsMenu(sender As Object, e As EventArgs)
            DialogHandlers.SecondaryMenu.Show(SettingsButton, New Point(0, SettingsButton.Height))
        End Sub

        Friend Sub ShowDetailsReport(sender As Object, e As EventArgs)
            ' Unlike SetupDialogContext.ShowReport, this shows the current ReportTextBox text
            ' rather than the joined ReportLines.
            ResultDialog("Check details", "", ReportTextBox.Text, DialogHandlers.RunState.ReportBuilder, DialogHandlers.Owner, "", "", 0)
        End Sub

        Friend Sub RefreshDetails()
            ' Every thread is expected to have a grid row at the same index. Only the row at
            ' DetailsRow shows "Close"; all others show "Details".
            For rowIndex = 0 To DialogHandlers.RunState.Threads.Count - 1
                ' The column is looked up by its name, DetailAktion.
                Grid.Rows(rowIndex).Cells("DetailAktion").Value = If(rowIndex = DetailsRow, "Close", "Details")
            Next
            ' A DetailsRow of -1 or past the thread list hides the panel, and DetailsText then
            ' keeps its old text.
            DetailsPanel.Visible = DetailsRow >= 0 AndAlso DetailsRow < DialogHandlers.RunState.Threads.Count
            If DetailsPanel.Visible Then
                ' The text combines fields of the ThreadSpec with cell values of the matching grid
                ' row.
                Dim spec = DialogHandlers.RunState.Threads(DetailsRow)
                Dim row = Grid.Rows(DetailsRow)
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine(spec.Name & " | " & spec.Designation)
                sb.AppendLine(If(spec.Internal, "Internal thread", "External thread") & " | " & If(spec.RightHand, "Right-hand thread", "Left-hand thread"))
                ' The c4, c5 and c6 cells must hold values, since ToString is called on them
                ' directly.
                sb.AppendLine("Locations: " & row.Cells("c4").Value.ToString & "; Länge (mm): " & row.Cells("c5").Value.ToString)
                sb.AppendLine("Profile / mapping: " & row.Cells("c6").Value.ToString)
                ' Convert.ToString turns an empty RadialeTiefe cell into an empty string instead
                ' of failing.
                sb.AppendLine("Radial profile depth (mm): " & Convert.ToString(row.Cells("RadialeTiefe").Value))
                sb.AppendLine("Pitch: " & Fmt(spec.PitchMM) & " mm")
                sb.AppendLine(row.Cells("c6").ToolTipText)
                If row.ErrorText <> "" Then sb.AppendLine(row.ErrorText)
                ' One line per job, giving its name and assignment.
                For Each job In spec.Jobs
                    sb.AppendLine(job.Name & ": " & job.Assignment)
                Next
                DetailsText.Text = sb.ToString
            End If
        End Sub

        Friend Sub UpdateButtonStates()
            Dim spec As ThreadSpec = Nothing
            ' spec stays Nothing when there is no current row or when the current row's index is
            ' past the thread list. Every check below then disables or hides the buttons.
            If Grid.CurrentRow IsNot Nothing AndAlso Grid.CurrentRow.Index < DialogHandlers.RunState.Threads.Count Then spec = DialogHandlers.RunState.Threads(Grid.CurrentRow.Index)
            SelectFaceButton.Enabled = spec IsNot Nothing AndAlso spec.SelectedForConversion AndAlso spec.Supported
            MappingButton.Enabled = spec IsNot Nothing AndAlso spec.SelectedForConversion
            ' Shown for a selected thread when its mapping is incomplete, when its details are
            ' open, or when its row has an error. CurrentRow is safe here because a non-null spec
            ' implies it exists, and AndAlso short-circuits.
            ConvertPanel.Visible = spec IsNot Nothing AndAlso spec.SelectedForConversion AndAlso (Not MappingComplete(spec) OrElse DetailsRow = Grid.CurrentRow.Index OrElse Grid.CurrentRow.ErrorText <> "")
            ' Visibility depends only on Supported, while Enabled also needs
            ' SelectedForConversion. A supported thread that isn't selected therefore shows a
            ' disabled button.
            SelectFaceButton.Visible = spec IsNot Nothing AndAlso spec.Supported
            ' With no spec the tooltip keeps whatever text it had before.
            If spec IsNot Nothing Then DialogHandlers.Tips.SetToolTip(SelectFaceButton, spec.Name & ": select a cylindrical face and start edge in Inventor.")
        End Sub
    End Class

End Module
