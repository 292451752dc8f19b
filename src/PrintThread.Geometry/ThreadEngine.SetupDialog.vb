' Builds and runs the modal dialog where the user picks which detected threads of a part get
' converted for a print copy, sets the diameter clearance and profile options, chooses the output
' folder, and returns which action to take next. Every control is created locally and wired
' through lambdas that share a few locals: ChosenRow, ResultCode, IsBusy and DetailsRow. Checkbox
' edits flow from the grid into specs through CellValueChanged and then into CheckAction.
' CheckAction runs the validation held by a DialogControls object, which receives almost every
' control plus a ConversionView carrying the Inventor objects, specs and output path. After
' ShowDialog returns, the options, folder and chosen row are copied into the ByRef parameters
' before the Using blocks dispose the form.
Option Strict On

Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms

Partial Public Module ThreadEngine
  ''' <summary>
  ''' Returns 0 on cancel or close, otherwise an action code, and reports the affected row through
  ''' selected as an index into specs. The ByRef options and outputRoot are overwritten on every
  ''' exit, cancel included. Because ThreadSpec items are edited in place through
  ''' SelectedForConversion, the ticks the user sets stay in the caller's specs list whatever the
  ''' result.
  ''' </summary>
  Private Function SetupDialog(ByVal app As Inventor.Application, ByVal doc As Inventor.PartDocument, ByVal specs As List(Of ThreadSpec), ByVal warnings As List(Of String), ByVal folder As String, ByRef outputRoot As String, ByRef clearance As Double, ByRef continueFull As Boolean, ByRef allowShallow As Boolean, ByRef completeProfile As Boolean, ByRef selected As Integer, ByVal log As StringBuilder, ByVal owner As IWin32Window) As Integer
    ' The folder shown at first. Choose folder changes the check's copy (RunState.OutputPath),
    ' which is written back to outputRoot on close.
    Dim OutputPath As String = outputRoot
    ' SurfaceBodies is a one-based Inventor collection, so index 1 is the part's first body, and
    ' the part must hold at least one body. The result is not used by the dialog itself; it is
    ' handed to the check's RunState as BodyRuns.
    Dim bodyRuns = CylinderRuns(doc.ComponentDefinition.SurfaceBodies(1).Faces, Nothing, "Preview")
    ' Shared by the button handlers, CellValueChanged, deselect and RefreshAction, and copied to
    ' the selected parameter once the dialog closes.
    Dim ChosenRow As Integer = -1
    ' Set to a value from 1 to 4 by an action button just before it closes the form, and only
    ' returned when the dialog result is not Cancel.
    Dim ResultCode As Integer = 0
    Dim form As New Form
    ' Disposing the form also disposes every control added to its tree, which is why all results
    ' are read further down, inside this block, while the controls still exist.
    Using form
      ' The ToolTip and both context menus are components rather than children of the form, so
      ' each needs its own Using to be disposed.
      Using Tips As New ToolTip()
        Using PrimaryMenu As New ContextMenuStrip()
          Using SecondaryMenu As New ContextMenuStrip()
            form.Text = "3D Print Thread – Print copy"
            ' Sizes are in pixels. AutoScaleMode.None below keeps them unscaled, and the Shown
            ' handler fits the window to the screen afterwards.
            form.ClientSize = New Size(1280, 910)
            form.MinimumSize = New Size(1060, 720)
            form.StartPosition = FormStartPosition.CenterParent
            form.Font = LaTheme.Typeface(12.0F)
            form.ForeColor = LaTheme.Ink
            form.BackColor = LaTheme.Paper
            form.AutoScaleMode = AutoScaleMode.None
            form.MinimizeBox = False
            ' Shown fires after the first display, once the window handle and the initial layout
            ' exist.
            AddHandler form.Shown, Sub(s, ev)
                                     LaTheme.FitToScreen(form)
                                   End Sub

            ' ScrollPanel fills the space above the bottom bar. It scrolls the stacked sections
            ' when they grow taller than the window, for example when More settings or the details
            ' panel opens.
            Dim ScrollPanel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
            ' main docks to the top and autosizes instead of filling. Its height is therefore the
            ' sum of its rows, which is what gives ScrollPanel's AutoScroll a range to scroll.
            Dim main As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(28, 14, 28, 10), .ColumnCount = 1}
            main.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            main.RowCount = 11
            ' One AutoSize style per row lets each stacked section take exactly its own height;
            ' rows 0 to 9 receive the sections at the end of the method.
            For rowIndex As Integer = 0 To 10
              main.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Next rowIndex
            ScrollPanel.Controls.Add(main)

            Dim header As New LaHeader With {.Margin = New Padding(0, 0, 0, 10)}
            ' Strips the "Print copy – " prefix from the shown name, so a document named "Print
            ' copy – Bracket" appears as "Part: Bracket".
            header.Subtitle = "Part: " & doc.DisplayName.Replace("Print copy – ", "") & " · Original remains unchanged"
            Dim notice As New LaNotice(True)
            ' The count is shown only when every warning mentions "Reference missing": three such
            ' warnings give "3 references missing · …", and a single other warning switches to the
            ' generic text. TrueForAll returns True on an empty list, but the notice is hidden in
            ' that case.
            notice.Message = If(warnings.TrueForAll(Function(w) w.Contains("Reference missing")), warnings.Count.ToString & " references missing · Check print-copy dimensions", "Notes in the original · Check print-copy dimensions")
            notice.ActionButton.Text = "Details"
            notice.Visible = warnings.Count > 0
            ' The summary line only shows a count or generic text; the tooltip and the Details box
            ' both show every warning, one per line.
            Tips.SetToolTip(notice.MessageLabel, String.Join(vbCrLf, warnings.ToArray))
            AddHandler notice.ActionButton.Click, Sub(sender, evt)
                                                    MessageBox.Show(form, String.Join(vbCrLf, warnings.ToArray), "Details", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                  End Sub

            ' The title column takes all the remaining width at 100 percent, and the buttons
            ' column autosizes at the right edge.
            Dim selectionBar As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimumSize = New Size(0, 52), .Margin = New Padding(0, 0, 0, 8), .RowCount = 1, .ColumnCount = 2}
            selectionBar.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            selectionBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            selectionBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            Dim selectionTitle As Label = LaTheme.Label("Select threads", True)
            selectionTitle.Dock = DockStyle.Fill
            selectionTitle.TextAlign = ContentAlignment.MiddleLeft
            selectionBar.Controls.Add(selectionTitle, 0, 0)
            ' In a right-to-left flow the first control added sits at the right edge, so addThread
            ' ends up rightmost and printButton leftmost of the three.
            Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(0), .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            Dim addThread As LaButton = LaTheme.Button("Add thread", False, "plus")
            addThread.Width = 244
            Dim selectThread As LaButton = LaTheme.Button("Selection", False, "selection")
            selectThread.Width = 150
            Dim printButton As LaButton = LaTheme.Button("3D print", False, "printer")
            printButton.Width = 150
            actions.Controls.AddRange(New Control() {addThread, selectThread, printButton})
            selectionBar.Controls.Add(actions, 1, 0)
            Dim menuSelectAll As New ToolStripMenuItem("Select all")
            Dim menuClear As New ToolStripMenuItem("Clear selection")
            Dim SelectMappedMenuItem As New ToolStripMenuItem("Select fully mapped threads")
            PrimaryMenu.Items.AddRange(New ToolStripItem() {menuSelectAll, menuClear, SelectMappedMenuItem})
            PrimaryMenu.Font = form.Font
            ' Drops the menu 4 pixels below the button's bottom edge, aligned with its left side.
            AddHandler selectThread.Click, Sub()
                                             PrimaryMenu.Show(selectThread, New Point(0, selectThread.Height + 4))
                                           End Sub
            Tips.SetToolTip(selectThread, "Select all, none or fully mapped threads. Generation is checked afterwards.")
            Dim grid As New LaThreadGrid
            grid.Dock = DockStyle.Top
            ' The grid grows 80 pixels per spec plus 42 for the header, clamped between 122 and
            ' 202. No spec or one spec gives 122 and two give 202; from three specs on the height
            ' stays at 202 and the grid scrolls internally.
            grid.Height = Math.Max(122, Math.Min(202, specs.Count * 80 + 42))
            grid.Margin = New Padding(0)
            grid.BackgroundColor = LaTheme.Paper
            grid.BorderStyle = BorderStyle.None
            grid.CellBorderStyle = DataGridViewCellBorderStyle.Single
            grid.GridColor = LaTheme.Line
            ' Header visual styles must be off for the header colours and font set below to take
            ' effect.
            grid.EnableHeadersVisualStyles = False
            grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            grid.ColumnHeadersDefaultCellStyle.BackColor = LaTheme.Soft
            grid.ColumnHeadersDefaultCellStyle.ForeColor = LaTheme.Muted
            grid.ColumnHeadersDefaultCellStyle.Font = form.Font
            grid.ColumnHeadersDefaultCellStyle.Padding = New Padding(12, 0, 4, 0)
            grid.ColumnHeadersHeight = 42
            grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            grid.DefaultCellStyle.SelectionBackColor = LaTheme.Soft
            grid.DefaultCellStyle.SelectionForeColor = LaTheme.Ink
            grid.DefaultCellStyle.Font = form.Font
            ' At least 80 pixels, or three text lines plus 18 when the font is taller. This
            ' matches the 80 pixels per row assumed in the grid height.
            grid.RowTemplate.Height = Math.Max(80, form.Font.Height * 3 + 18)
            grid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            grid.DefaultCellStyle.Padding = New Padding(12, 0, 4, 0)
            ' The grid as a whole is editable so the Generate checkbox can be toggled. Every other
            ' column is marked read-only, so column 0 is the only cell that accepts edits.
            grid.ReadOnly = False
            grid.AllowUserToAddRows = False
            grid.AllowUserToDeleteRows = False
            grid.AllowUserToResizeRows = False
            grid.RowHeadersVisible = False
            ' No error glyphs are drawn in cells; each spec's ErrorText is still stored on its row
            ' below and shown in the details panel.
            grid.ShowCellErrors = False
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            grid.MultiSelect = False
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            ' Editing starts only on a keystroke or F2; F1 is handled separately in KeyDown to
            ' toggle the details.
            grid.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            ' Column 0 mirrors each spec's SelectedForConversion; the handlers below test
            ' ColumnIndex = 0 and address the column by the name "Generate".
            Dim selectionColumn As New DataGridViewCheckBoxColumn
            selectionColumn.Name = "Generate"
            selectionColumn.HeaderText = ""
            selectionColumn.ThreeState = False
            selectionColumn.Width = 52
            selectionColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            selectionColumn.SortMode = DataGridViewColumnSortMode.NotSortable
            grid.Columns.Add(selectionColumn)
            ' Each column is named "c" plus the column count at the moment it is added. With
            ' Generate already at index 0, the names run c1 Feature, c2 Thread, c3 Type, c4
            ' Locations, c5 Length (mm) and c6 Status, and later code uses these names.
            For Each colTitle As String In New String() {"Feature", "Thread", "Type", "Locations", "Length (mm)", "Status"}
              Dim ix As Integer = grid.Columns.Add("c" & grid.Columns.Count.ToString, colTitle)
              grid.Columns(ix).ReadOnly = True
              grid.Columns(ix).SortMode = DataGridViewColumnSortMode.NotSortable
            Next colTitle
            ' Feature and Locations stay filled on every row but are hidden. A hidden cell cannot
            ' become the current cell, so the handlers below move focus to c2 instead.
            grid.Columns("c1").Visible = False
            grid.Columns("c4").Visible = False
            grid.Columns("c2").FillWeight = 38
            grid.Columns("c2").MinimumWidth = 270
            grid.Columns("c3").FillWeight = 26
            ' If "External thread" measures 150 pixels the minimum width is 210; any text up to
            ' 130 pixels keeps the 190-pixel floor.
            grid.Columns("c3").MinimumWidth = Math.Max(190, TextRenderer.MeasureText("External thread", form.Font).Width + 60)
            grid.Columns("c5").FillWeight = 12
            grid.Columns("c5").MinimumWidth = 96
            grid.Columns("c6").FillWeight = 24
            grid.Columns("c6").MinimumWidth = 174
            ' Only the header text is shortened. The column is still named c5, and its cells and
            ' tooltip keep the millimetre values.
            grid.Columns("c5").HeaderText = "Length"
            ' This extra column is hidden and read-only, and no row value is written into it in
            ' this method.
            Dim radialDepthColumn As New DataGridViewTextBoxColumn
            radialDepthColumn.Name = "RadialeTiefe"
            radialDepthColumn.HeaderText = "Radial depth (mm)"
            radialDepthColumn.ReadOnly = True
            radialDepthColumn.Visible = False
            radialDepthColumn.SortMode = DataGridViewColumnSortMode.NotSortable
            grid.Columns.Add(radialDepthColumn)
            ' With UseColumnTextForButtonValue off, each button shows its own cell Value, which is
            ' set to "Details" per row below, rather than the column's Text.
            Dim detailColumn As New DataGridViewButtonColumn
            detailColumn.Name = "DetailAktion"
            detailColumn.HeaderText = ""
            detailColumn.Text = "Details"
            detailColumn.UseColumnTextForButtonValue = False
            detailColumn.Width = 124
            detailColumn.MinimumWidth = 124
            detailColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            detailColumn.ReadOnly = True
            detailColumn.SortMode = DataGridViewColumnSortMode.NotSortable
            grid.Columns.Add(detailColumn)
            For Each rowSpec As ThreadSpec In specs
              Dim values As New List(Of String)
              For Each job As ThreadJob In rowSpec.Jobs
                ' Inventor's API reports lengths in centimetres, so each job length is multiplied
                ' by 10 to get millimetres. Jobs of 1.2 and 0.8 produce the values for 12 and 8
                ' mm.
                values.Add(Fmt(job.Length * 10.0))
              Next job
              ' MappingComplete is tested first, so a fully mapped spec reads Ready. Of the rest,
              ' supported specs still need a face mapping and all others are marked Unsupported.
              Dim statusText As String = If(MappingComplete(rowSpec), "Ready", If(rowSpec.Supported, "Map face", "Unsupported"))
              ' The values follow the column order Generate, c1 to c6; the hidden depth cell and
              ' the Details cell are set separately. Locations compares found jobs with expected
              ' ones: 2 jobs with ExpectedCount 4 give "2/4", and ExpectedCount 0 gives "2/?".
              Dim ix As Integer = grid.Rows.Add(rowSpec.SelectedForConversion,
                                                rowSpec.Name,
                                                rowSpec.Designation,
                                                If(rowSpec.Supported, If(rowSpec.Internal, "Internal thread", "External thread"), "Unknown"),
                                                rowSpec.Jobs.Count.ToString & "/" & If(rowSpec.ExpectedCount > 0, rowSpec.ExpectedCount.ToString, "?"),
                                                String.Join("; ", values.ToArray),
                                                statusText)
              grid.Rows(ix).ErrorText = rowSpec.ErrorText
              grid.Rows(ix).Cells("DetailAktion").Value = "Details"
              ' These tooltips hold the full texts for cells too narrow to show them, and the
              ' Length tooltip appends the unit.
              grid.Rows(ix).Cells("c2").ToolTipText = rowSpec.Name & vbCrLf & rowSpec.Designation
              grid.Rows(ix).Cells("c3").ToolTipText = If(rowSpec.Supported, If(rowSpec.Internal, "Internal thread", "External thread"), "This thread type is unsupported.")
              grid.Rows(ix).Cells("c5").ToolTipText = String.Join("; ", values.ToArray) & " mm"
            Next rowSpec
            ' All cell drawing goes through PaintThreadCell, which is given the grid and specs so
            ' it can draw each row from its spec.
            AddHandler grid.CellPainting, Sub(sender, e)
                                            PaintThreadCell(grid, specs, e)
                                          End Sub
            ' Repaints the whole grid after a column resize so the custom-painted cells redraw at
            ' their new widths.
            AddHandler grid.ColumnWidthChanged, Sub()
                                                  grid.Invalidate()
                                                End Sub
            Dim EmptyStateLabel As Label = LaTheme.Label("No threads detected. Use 'Add thread' to select a cylindrical face and its start edge.", False)
            EmptyStateLabel.Padding = New Padding(12)
            EmptyStateLabel.Dock = DockStyle.Top
            EmptyStateLabel.Visible = specs.Count = 0
            ' The panel holds either the grid or, when there are no specs, the empty-state label.
            ' 78 pixels fits the label; otherwise the panel starts at the grid's height.
            Dim EmptyStatePanel As New Panel With {.Dock = DockStyle.Top, .Height = If(specs.Count = 0, 78, grid.Height), .Margin = New Padding(0, 0, 0, 10)}
            EmptyStatePanel.Controls.Add(grid)
            EmptyStatePanel.Controls.Add(EmptyStateLabel)
            ' Keeps the panel tracking later changes to the grid's height, never going below the
            ' 78 pixels the label needs.
            AddHandler grid.SizeChanged, Sub()
                                           EmptyStatePanel.Height = Math.Max(78, grid.Height)
                                         End Sub
            ' The grid and EmptyStateLabel are shown and hidden by the same test on specs.Count,
            ' so exactly one of them is visible.
            grid.Visible = specs.Count > 0
            ' The details panel is opened by a row's Details button, by F1, or by the
            ' important-notices button. DetailsRow records the row it currently shows and is -1
            ' while the panel is closed.
            Dim DetailsPanel As New Panel With {.Dock = DockStyle.Top, .Height = 152, .Visible = False}
            Dim DetailsText As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = LaTheme.Soft, .BorderStyle = BorderStyle.FixedSingle, .TabStop = True, .AccessibleName = "Thread details"}
            DetailsPanel.Controls.Add(DetailsText)
            Dim DetailsRow As Integer = -1
            Dim ConvertPanel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = False}
            ' RefreshAction resets this caption, glyph and Dark flag on every refresh.
            Dim mapButton As LaButton = LaTheme.Button("Map face …", False, "arrow")
            mapButton.Dark = True
            mapButton.Width = 250
            Dim deselectThreadButton As LaButton = LaTheme.Button("Deselect this thread", False, "")
            deselectThreadButton.Width = 224
            ConvertPanel.Controls.AddRange(New Control() {mapButton, deselectThreadButton})
            Tips.SetToolTip(mapButton, "Selected row: pick the cylindrical face first, then the start edge in Inventor.")
            ' Row 0 holds the caption and the help button, spanning both columns. Row 1 holds the
            ' stepper in column 0 and the More settings button in column 1.
            Dim clearanceTable As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(0, 6, 0, 10), .ColumnCount = 2}
            clearanceTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            clearanceTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            clearanceTable.RowCount = 2
            clearanceTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            clearanceTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Dim clearanceCaption As Label = LaTheme.Label("Diameter clearance", True)
            clearanceCaption.Margin = New Padding(0, 0, 10, 4)
            Dim clearanceHelp As LaButton = LaTheme.Button("?", False, "")
            clearanceHelp.MinimumSize = New Size(32, 32)
            clearanceHelp.Size = New Size(32, 32)
            clearanceHelp.Margin = New Padding(0)
            clearanceHelp.FlatText = True
            clearanceHelp.AccessibleName = "Explain diameter clearance"
            Dim clearanceCaptionBar As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Top, .WrapContents = False, .Margin = New Padding(0)}
            clearanceCaption.Anchor = AnchorStyles.Left
            clearanceCaptionBar.Controls.AddRange(New Control() {clearanceCaption, clearanceHelp})
            clearanceTable.Controls.Add(clearanceCaptionBar, 0, 0)
            clearanceTable.SetColumnSpan(clearanceCaptionBar, 2)
            Dim stepperHost As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = True, .Dock = DockStyle.Top, .Margin = New Padding(0)}
            ' The four fixed widths are for the minus button, the input, the unit label and the
            ' plus button, in that order.
            Dim stepperGrid As New TableLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ColumnCount = 4, .RowCount = 1}
            For Each columnWidth As Integer In New Integer() {48, 90, 44, 48}
              stepperGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, columnWidth))
            Next columnWidth
            stepperGrid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            stepperGrid.Margin = New Padding(0, 0, 16, 0)
            Dim clearanceDown As LaButton = LaTheme.Button("−", False, "")
            clearanceDown.Width = 48
            clearanceDown.Margin = New Padding(0)
            clearanceDown.AccessibleName = "Decrease clearance by 0.01 mm"
            ' The 0 to 0.5 range with two decimals matches the clamps in the plus and minus
            ' handlers; the caller's clearance is the starting value.
            Dim clearanceInput As New LaDecimalInput With {.DecimalPlaces = 2, .Minimum = 0D, .Maximum = 0.5D, .Increment = 0.01D, .Value = CDec(clearance), .Width = 90, .Dock = DockStyle.Fill, .Margin = New Padding(0)}
            clearanceInput.AccessibleName = "Diameter clearance per thread in millimetres"
            Tips.SetToolTip(clearanceInput, "Type a value; plus/minus adjusts it by 0.01 mm. Range: 0 to 0.50 mm.")
            Dim clearanceUnit As Label = LaTheme.Label("mm", False)
            clearanceUnit.Dock = DockStyle.Fill
            clearanceUnit.TextAlign = ContentAlignment.MiddleCenter
            clearanceUnit.BackColor = LaTheme.Soft
            clearanceUnit.Margin = New Padding(0)
            Dim clearanceUp As LaButton = LaTheme.Button("+", False, "")
            clearanceUp.Width = 48
            clearanceUp.Margin = New Padding(0)
            clearanceUp.AccessibleName = "Increase clearance by 0.01 mm"
            stepperGrid.Controls.Add(clearanceDown, 0, 0)
            stepperGrid.Controls.Add(clearanceInput, 1, 0)
            stepperGrid.Controls.Add(clearanceUnit, 2, 0)
            stepperGrid.Controls.Add(clearanceUp, 3, 0)
            ' Starts empty; it is passed to DialogControls, where the check writes its text.
            Dim HintLabel As Label = LaTheme.Label("", False)
            HintLabel.ForeColor = LaTheme.Muted
            HintLabel.Margin = New Padding(0, 14, 0, 8)
            stepperHost.Controls.AddRange(New Control() {stepperGrid, HintLabel})
            clearanceTable.Controls.Add(stepperHost, 0, 1)
            ' Decimal arithmetic keeps steps exact, so 0.10 minus 0.01 gives 0.09. Max stops a
            ' click at 0 from going negative.
            AddHandler clearanceDown.Click, Sub()
                                              clearanceInput.Value = Math.Max(0D, clearanceInput.Value - 0.01D)
                                            End Sub
            AddHandler clearanceUp.Click, Sub()
                                            ' Min caps the value, so clicking plus at 0.50 leaves
                                            ' it at 0.50.
                                            clearanceInput.Value = Math.Min(0.5D, clearanceInput.Value + 0.01D)
                                          End Sub
            AddHandler clearanceHelp.Click, Sub()
                                              MessageBox.Show(form, "Diameter clearance is a global, symmetric allowance for screw-type threads on both diameters. The same value is applied consistently to internal and external threads." & vbCrLf & vbCrLf & "Values below 0.10 mm – printer-dependent2; 0.10 mm – suitable for FDM; 0.15–0.20 mm – more robust; above 0.20 mm – functionality and general dimensional accuracy are more important.",
                                                              "Diameter clearance", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            End Sub
            ' This table holds only the collapsible settings panel and sits in main row 8.
            Dim conversionOptions As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1}
            Dim showOptions As LaButton = LaTheme.Button("More settings", False, "sliders")
            showOptions.Width = 248
            showOptions.Margin = New Padding(0)
            showOptions.Anchor = AnchorStyles.Right
            ' The panel starts collapsed; the showOptions button shows and hides it.
            Dim MoreSettingsPanel As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .Visible = False}
            ' All three switches start from the caller's ByRef values and are read back into them
            ' after the dialog closes.
            Dim fullProfileSwitch As LaSwitch = New LaSwitch With {.Text = "Generate full profile"}
            fullProfileSwitch.AccessibleName = fullProfileSwitch.Text
            fullProfileSwitch.Checked = completeProfile
            fullProfileSwitch.Dock = DockStyle.Top
            Dim fullProfileNote As Label = LaTheme.Label("Adjust the bore in the print copy only, if required.", False)
            fullProfileNote.ForeColor = LaTheme.Muted
            Dim extendFullSwitch As LaSwitch = New LaSwitch With {.Text = "Extend full threads"}
            extendFullSwitch.AccessibleName = extendFullSwitch.Text
            extendFullSwitch.Checked = continueFull
            extendFullSwitch.Dock = DockStyle.Top
            Dim extendFullNote As Label = LaTheme.Label("Extend only automatic full threads across matching contiguous sections.", False)
            extendFullNote.ForeColor = LaTheme.Muted
            Dim shallowSwitch As LaSwitch = New LaSwitch With {.Text = "Allow shallow print profile"}
            shallowSwitch.AccessibleName = shallowSwitch.Text
            shallowSwitch.Checked = allowShallow
            shallowSwitch.Dock = DockStyle.Top
            ' The amber status line sits at the end of the extra settings and starts empty; the
            ' check fills it through DialogControls.
            Dim StatusLabel As Label = LaTheme.Label("", False)
            StatusLabel.ForeColor = LaTheme.Amber
            MoreSettingsPanel.Controls.Add(fullProfileSwitch, 0, 0)
            MoreSettingsPanel.Controls.Add(fullProfileNote, 0, 1)
            MoreSettingsPanel.Controls.Add(extendFullSwitch, 0, 2)
            MoreSettingsPanel.Controls.Add(extendFullNote, 0, 3)
            MoreSettingsPanel.Controls.Add(shallowSwitch, 0, 4)
            MoreSettingsPanel.Controls.Add(StatusLabel, 0, 5)
            clearanceTable.Controls.Add(showOptions, 1, 1)
            conversionOptions.Controls.Add(MoreSettingsPanel, 0, 0)
            conversionOptions.Margin = New Padding(0)
            ' Flips the panel's visibility, then sets the caption and glyph to match the new
            ' state. PerformLayout makes the autosizing tables recompute at once, so the scroll
            ' range follows the new height.
            AddHandler showOptions.Click, Sub()
                                            MoreSettingsPanel.Visible = Not MoreSettingsPanel.Visible
                                            showOptions.Text = If(MoreSettingsPanel.Visible, "Fewer settings", "More settings")
                                            showOptions.Glyph = If(MoreSettingsPanel.Visible, "chevron-up", "sliders")
                                            form.PerformLayout()
                                          End Sub

            Dim outputFolderTable As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 2, .Margin = New Padding(0, 0, 0, 6)}
            outputFolderTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            outputFolderTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            outputFolderTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            outputFolderTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            outputFolderTable.Margin = New Padding(0, 0, 0, 6)
            Dim outputFolderCaption As Label = LaTheme.Label("Output folder", True)
            outputFolderTable.Controls.Add(outputFolderCaption, 0, 0)
            outputFolderTable.SetColumnSpan(outputFolderCaption, 2)
            ' The text comes from LaTheme.FolderLabel, while the tooltip and accessible
            ' description hold the full path. The box is borderless because CardPanel draws its
            ' frame.
            Dim OutputFolderBox As New TextBox With {.ReadOnly = True, .Text = LaTheme.FolderLabel(OutputPath), .Font = form.Font, .BorderStyle = BorderStyle.None, .BackColor = LaTheme.Paper, .ForeColor = LaTheme.Ink, .Dock = DockStyle.Fill, .Margin = New Padding(38, 14, 8, 10), .AccessibleName = "Output folder for IPT and STL", .AccessibleDescription = OutputPath}
            Tips.SetToolTip(OutputFolderBox, OutputPath)
            Dim CardPanel As New TableLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 1, .Margin = New Padding(0, 4, 10, 4), .MinimumSize = New Size(0, 48)}
            CardPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            CardPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            CardPanel.Controls.Add(OutputFolderBox, 0, 0)
            ' Draws the frame in Ink while the folder box has focus and in Line otherwise.
            AddHandler CardPanel.Paint, Sub(sender, e)
                                          Dim colors As Color = If(OutputFolderBox.Focused, LaTheme.Ink, LaTheme.Line)
                                          ControlPaint.DrawBorder(e.Graphics, CardPanel.ClientRectangle, colors, ButtonBorderStyle.Solid)
                                        End Sub
            Dim selectFolder As LaButton = LaTheme.Button("Choose folder", False, "folder")
            selectFolder.Width = 188
            selectFolder.Dock = DockStyle.Fill
            outputFolderTable.Controls.Add(CardPanel, 0, 1)
            outputFolderTable.Controls.Add(selectFolder, 1, 1)

            ' This hidden box stores the check's report. Copy details and Show check details both
            ' read its Text, and it is added to the form so it is disposed with the rest.
            Dim ReportTextBox As New TextBox With {.Multiline = True, .ReadOnly = True, .Visible = False}
            Dim importantNotices As New LaNotice(False)
            importantNotices.Visible = False
            importantNotices.AccessibleName = "Important notes about the selected threads"

            ' The bottom bar is at least 104 pixels high. Its Paint handler draws a one-pixel line
            ' across the top edge to separate it from the scrolling content.
            Dim SeparatorPanel As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(28, 14, 28, 12), .MinimumSize = New Size(0, 104), .ColumnCount = 2, .RowCount = 1}
            SeparatorPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            SeparatorPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            SeparatorPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            AddHandler SeparatorPanel.Paint, Sub(sender, e)
                                               Using pen As New Pen(LaTheme.Line) : e.Graphics.DrawLine(pen, 0, 0, SeparatorPanel.Width, 0) : End Using
                                             End Sub
            Dim DescriptionLabel As Label = LaTheme.Label("", False)
            DescriptionLabel.Margin = New Padding(0, 4, 12, 4)
            DescriptionLabel.AccessibleName = "Auswahlstatus und Sperrgrund"
            Dim statusFrame As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .ColumnCount = 1, .RowCount = 2, .Margin = New Padding(0)}
            statusFrame.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            statusFrame.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            statusFrame.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Dim legend As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Top, .WrapContents = True, .Margin = New Padding(0)}
            Dim OutputFormatLabel As Label = LaTheme.Label("IPT + STL", False)
            OutputFormatLabel.Font = LaTheme.Typeface(10.5F)
            OutputFormatLabel.BackColor = LaTheme.Soft
            OutputFormatLabel.ForeColor = LaTheme.Muted
            OutputFormatLabel.Padding = New Padding(8, 3, 8, 3)
            OutputFormatLabel.Margin = New Padding(0, 0, 0, 4)
            legend.Controls.AddRange(New Control() {DescriptionLabel, OutputFormatLabel})
            statusFrame.Controls.Add(legend, 0, 0)
            Dim helpButton As LaButton = LaTheme.Button("Help", False, "help")
            helpButton.Width = 104
            helpButton.Margin = New Padding(0)
            statusFrame.Controls.Add(helpButton, 0, 1)
            SeparatorPanel.Controls.Add(statusFrame, 0, 0)
            ' In the right-to-left flow, createButton sits at the right edge and cancelButton to
            ' its left.
            Dim ActionsPanel As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Anchor = AnchorStyles.Right, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Margin = New Padding(12, 0, 0, 0)}
            Dim cancelButton As LaButton = LaTheme.Button("Cancel", False, "")
            cancelButton.Width = 152
            ' A button with DialogResult.Cancel closes the modal form without a Click handler.
            ' Because it is also form.CancelButton, Escape does the same.
            cancelButton.DialogResult = DialogResult.Cancel
            Dim createButton As LaButton = LaTheme.Button("Create print copy", True, "arrow")
            createButton.Width = 300
            createButton.Height = 56
            ActionsPanel.Controls.AddRange(New Control() {createButton, cancelButton})
            SeparatorPanel.Controls.Add(ActionsPanel, 1, 0)
            ' Limits the description width so the label wraps instead of pushing the action
            ' buttons. A 1224-pixel bar with a 470-pixel actions panel gives 714; narrow windows
            ' still keep 260. A height of 0 leaves the label's height unbounded.
            AddHandler SeparatorPanel.Resize, Sub()
                                                DescriptionLabel.MaximumSize = New Size(Math.Max(260, SeparatorPanel.ClientSize.Width - ActionsPanel.Width - 40), 0)
                                              End Sub
            Dim menuCopy As New ToolStripMenuItem("Copy details")
            Dim menuDetails As New ToolStripMenuItem("Show check details")
            Dim menuReport As New ToolStripMenuItem("Send diagnosis")
            Dim menuLicense As New ToolStripMenuItem("License settings")
            LaTheme.ApplyMenu(PrimaryMenu)
            LaTheme.ApplyMenu(SecondaryMenu)
            SecondaryMenu.Font = form.Font
            ' The separator divides the two report items from license settings and diagnosis.
            SecondaryMenu.Items.AddRange(New ToolStripItem() {menuDetails, menuCopy, New ToolStripSeparator, menuLicense, menuReport})
            AddHandler helpButton.Click, Sub()
                                           SecondaryMenu.Show(helpButton, New Point(0, helpButton.Height + 4))
                                         End Sub
            AddHandler menuDetails.Click, Sub()
                                            ' Opens the result dialog with whatever report the
                                            ' last check wrote into ReportTextBox, together with
                                            ' the shared log.
                                            ResultDialog("Check details", "", ReportTextBox.Text, log, owner)
                                          End Sub

            AddHandler menuLicense.Click, Sub() OpenLicenseSettings(app.MainFrameHWND)

            ' ConflictRows is a list, so DialogControls and this method share the same object.
            ' ConflictIndex is an Integer, so its current value is copied into DialogControls when
            ' it is constructed.
            Dim ConflictRows As New List(Of Integer)
            Dim ConflictIndex As Integer = -1
            Dim ReportText As String = ""
            Dim LoggedReportText As String = ""
            ' Runs on every selection change. It closes the details panel unless no cell is
            ' selected or the selection lies outside specs.
            Dim ApplyAction As Action = Sub()
                                          If grid.SelectedCells.Count = 0 OrElse grid.SelectedCells(0).RowIndex >= specs.Count Then Return
                                          DetailsPanel.Visible = False
                                          DetailsRow = -1
                                        End Sub
            ' Invalidates each spec row and then the whole grid, with the layout suspended while
            ' the rows are invalidated. It then resets the map and create buttons to their default
            ' captions and enables Map face only when specs exist.
            Dim RefreshAction As Action = Sub()
                                            grid.SuspendLayout()
                                            For ix As Integer = 0 To specs.Count - 1
                                              grid.InvalidateRow(ix)
                                            Next ix
                                            grid.ResumeLayout()
                                            grid.Invalidate()
                                            ' Keeps ChosenRow a valid row whenever rows exist. A
                                            ' value of -1, or one left past the end, falls back
                                            ' to row 0.
                                            If specs.Count > 0 AndAlso (ChosenRow < 0 OrElse ChosenRow >= specs.Count) Then ChosenRow = 0
                                            mapButton.Text = "Map face …"
                                            mapButton.Glyph = "arrow"
                                            mapButton.Dark = True
                                            mapButton.Enabled = specs.Count > 0
                                            createButton.Text = "Create print copy"
                                          End Sub
            ' The dialog's check (DialogControls.RefreshDialogState) fills the report, the labels and
            ' the notices and enables the confirm button; Send diagnosis reports from it too.
            Dim dialogState As New DialogControls(Nothing) With {.DialogHandlers = New SetupDialogContext With {.Owner = form, .Tips = Tips, .RunState = New ConversionView(Nothing) With {.InventorApp = app, .Threads = specs, .BodyRuns = bodyRuns, .PartDoc = doc, .OutputPath = OutputPath, .ReportBuilder = log, .SourcePath = folder}},
                                                          .Grid = grid, .CreateButton = createButton, .ExtendFullSwitch = extendFullSwitch, .FullProfileSwitch = fullProfileSwitch, .ShallowSwitch = shallowSwitch, .ClearanceInput = clearanceInput, .ClearanceUp = clearanceUp, .ClearanceDown = clearanceDown, .MapButton = mapButton, .PrintButton = printButton, .ImportantNotices = importantNotices, .ConversionOptions = conversionOptions,
                                                          .HintLabel = HintLabel, .StatusLabel = StatusLabel, .DescriptionLabel = DescriptionLabel, .ReportTextBox = ReportTextBox, .OutputFormatLabel = OutputFormatLabel, .OutputFolderBox = OutputFolderBox, .SelectMappedMenuItem = SelectMappedMenuItem,
                                                          .EmptyStatePanel = EmptyStatePanel, .EmptyStateLabel = EmptyStateLabel, .ConflictRows = ConflictRows, .RefreshAction = RefreshAction, .ApplyAction = ApplyAction,
                                                          .ConflictIndex = ConflictIndex, .ScrollPanel = ScrollPanel}
            ' Used by most option changes. The check repaints the rows, then hides the details
            ' panel, because the shown details may no longer match the new settings.
            Dim CheckAction As Action = AddressOf dialogState.RefreshDialogState
            dialogState.CheckAction = CheckAction
            AddHandler clearanceInput.ValueChanged, Sub()
                                                      CheckAction()
                                                    End Sub
            ' This switch calls RefreshAction directly: the rows are repainted and the buttons
            ' reset, without going through CheckAction.
            AddHandler extendFullSwitch.CheckedChanged, Sub()
                                                          RefreshAction()
                                                        End Sub
            AddHandler shallowSwitch.CheckedChanged, Sub()
                                                         CheckAction()
                                                       End Sub
            AddHandler fullProfileSwitch.CheckedChanged, Sub()
                                                       CheckAction()
                                                     End Sub
            ' While IsBusy is set, CellValueChanged ignores writes to the Generate cells. Bulk
            ' updates then run CheckAction once instead of once per row.
            Dim IsBusy As Boolean = False
            ' A checkbox cell stays dirty until focus leaves it. Committing on the dirty-state
            ' change raises CellValueChanged at the click itself, so specs and the check update
            ' immediately.
            AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                            If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End Sub
            AddHandler grid.CellContentClick, Sub(sender, e)
                                                ' Mono raises no dirty state for a checkbox click, so
                                                ' the click's edit is ended here to commit it at once.
                                                If e.ColumnIndex = 0 Then grid.EndEdit()
                                              End Sub
            AddHandler grid.CellValueChanged, Sub(sender, e)
                                                ' Skips bulk writes, the header row at index -1,
                                                ' rows beyond specs, and every column except
                                                ' Generate.
                                                If IsBusy OrElse e.RowIndex < 0 OrElse e.RowIndex >= specs.Count OrElse e.ColumnIndex <> 0 Then Return
                                                ' Column 0 is two-state, so the committed value
                                                ' converts to True or False.
                                                Dim newSelected As Boolean = CBool(grid.Rows(e.RowIndex).Cells("Generate").Value)
                                                specs(e.RowIndex).SelectedForConversion = newSelected
                                                ' Checking a row makes it the row reported back
                                                ' through selected. Unchecking leaves ChosenRow
                                                ' where it was.
                                                If newSelected Then ChosenRow = e.RowIndex
                                                CheckAction()
                                              End Sub
            ' Select all ticks only supported rows. With three specs of which one is unsupported,
            ' two are ticked and the third is forced off. Clear passes False, which unticks every
            ' row.
            Dim ToggleAction As Action(Of Boolean) = Sub(flag As Boolean)
                                                       IsBusy = True
                                                       For rowIndex As Integer = 0 To specs.Count - 1
                                                         specs(rowIndex).SelectedForConversion = flag AndAlso specs(rowIndex).Supported
                                                         grid.Rows(rowIndex).Cells("Generate").Value = specs(rowIndex).SelectedForConversion
                                                       Next rowIndex
                                                       IsBusy = False
                                                       CheckAction()
                                                     End Sub
            AddHandler menuSelectAll.Click, Sub() ToggleAction(True)
            AddHandler menuClear.Click, Sub() ToggleAction(False)
            ' After this loop, exactly the rows that are supported and fully mapped are ticked,
            ' and every other row is unticked.
            AddHandler SelectMappedMenuItem.Click, Sub()
                                                 For rowIndex As Integer = 0 To specs.Count - 1
                                                   ' This writes only the grid cells, without IsBusy.
                                                   ' Any change therefore reaches specs through the
                                                   ' CellValueChanged handler, which can also move
                                                   ' ChosenRow.
                                                   grid.Rows(rowIndex).Cells("Generate").Value = specs(rowIndex).Supported AndAlso MappingComplete(specs(rowIndex))
                                                 Next rowIndex
                                                 CheckAction()
                                               End Sub
            ' An empty selection, for example right after ClearSelection, does not close the
            ' details.
            AddHandler grid.SelectionChanged, Sub()
                                                If grid.SelectedCells.Count = 0 Then Return
                                                ApplyAction()
                                              End Sub
            ' If the panel is already open on this row, it closes. For any other row, the text is
            ' replaced with the spec's name, designation and error text, one per line, and that
            ' row is recorded.
            Dim ToggleDetailsAction As Action(Of Integer) = Sub(row As Integer)
                                                       If row < 0 OrElse row >= specs.Count Then Return
                                                       If DetailsPanel.Visible AndAlso DetailsRow = row Then
                                                         DetailsPanel.Visible = False
                                                         DetailsRow = -1
                                                       Else
                                                         DetailsText.Text = String.Join(vbCrLf, New String() {specs(row).Name, specs(row).Designation, specs(row).ErrorText})
                                                         DetailsPanel.Visible = True
                                                         DetailsRow = row
                                                       End If
                                                     End Sub
            ' Finds the first row that is ticked but not fully mapped, makes it the current and
            ' selected row, focuses the grid and toggles its details. The Return stops after that
            ' first row.
            AddHandler importantNotices.ActionButton.Click, Sub()
                                                              For blockedRow As Integer = 0 To specs.Count - 1
                                                                If specs(blockedRow).SelectedForConversion AndAlso Not MappingComplete(specs(blockedRow)) Then
                                                                  grid.ClearSelection()
                                                                  grid.CurrentCell = grid.Rows(blockedRow).Cells("c2")
                                                                  grid.Rows(blockedRow).Selected = True
                                                                  grid.Focus()
                                                                  ToggleDetailsAction(blockedRow)
                                                                  Return
                                                                End If
                                                              Next blockedRow
                                                              ' Otherwise the button steps through the conflicts, or
                                                              ' opens the check details when there are none.
                                                              dialogState.CycleConflicts(Nothing, EventArgs.Empty)
                                                            End Sub
            AddHandler grid.CellClick, Sub(sender, e)
                                         ' Only clicks on the Details button column of a spec row
                                         ' are handled; header clicks arrive with RowIndex -1.
                                         If e.RowIndex < 0 OrElse e.RowIndex >= specs.Count OrElse e.ColumnIndex <> grid.Columns("DetailAktion").Index Then Return
                                         ' The open row closes before the selection below can
                                         ' hide its panel, which ToggleDetailsAction would then
                                         ' reopen.
                                         If DetailsPanel.Visible AndAlso DetailsRow = e.RowIndex Then ToggleDetailsAction(e.RowIndex) : Return
                                         grid.ClearSelection()
                                         ' c2 is the first visible text column, since c1 is hidden
                                         ' and cannot be made current.
                                         grid.CurrentCell = grid.Rows(e.RowIndex).Cells("c2")
                                         grid.Rows(e.RowIndex).Selected = True
                                         grid.Focus()
                                         ToggleDetailsAction(e.RowIndex)
                                       End Sub
            AddHandler grid.KeyDown, Sub(sender, e)
                                       ' F1 toggles the details for the current row. Handled stops
                                       ' the grid from processing the key any further.
                                       If e.KeyCode <> Keys.F1 OrElse grid.CurrentRow Is Nothing Then Return
                                       ToggleDetailsAction(grid.CurrentRow.Index)
                                       e.Handled = True
                                     End Sub
            ' Unticks the current row in both specs and the grid. If the cell changes,
            ' CellValueChanged runs the check but leaves ChosenRow unchanged on an untick, so
            ' ChosenRow is set here and the deselected row becomes the reported one.
            AddHandler deselectThreadButton.Click, Sub()
                                                     If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 OrElse grid.CurrentRow.Index >= specs.Count Then Return
                                                     specs(grid.CurrentRow.Index).SelectedForConversion = False
                                                     grid.CurrentRow.Cells("Generate").Value = False
                                                     ChosenRow = grid.CurrentRow.Index
                                                     RefreshAction()
                                                   End Sub
            AddHandler mapButton.Click, Sub()
                                          ' Nothing happens unless the current row is a spec row.
                                          ' Otherwise the dialog closes with code 2, and that row
                                          ' is reported through selected.
                                          If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 OrElse grid.CurrentRow.Index >= specs.Count Then Return
                                          ChosenRow = grid.CurrentRow.Index
                                          ResultCode = 2
                                          ' Setting DialogResult on a modal form already ends
                                          ' ShowDialog; Close is called as well.
                                          form.DialogResult = DialogResult.OK
                                          form.Close()
                                        End Sub
            ' Add thread does not depend on a row, so selected reports whatever ChosenRow held at
            ' that moment.
            AddHandler addThread.Click, Sub()
                                          ResultCode = 3
                                          form.DialogResult = DialogResult.OK
                                          form.Close()
                                        End Sub
            AddHandler printButton.Click, Sub()
                                            ' Same guard and flow as Map face, but it returns code
                                            ' 4.
                                            If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 OrElse grid.CurrentRow.Index >= specs.Count Then Return
                                            ChosenRow = grid.CurrentRow.Index
                                            ResultCode = 4
                                            form.DialogResult = DialogResult.OK
                                            form.Close()
                                          End Sub
            ' Because createButton is form.AcceptButton, Enter triggers this handler too, unless
            ' the focused control consumes the key. Code 1 reports ChosenRow as it stands.
            AddHandler createButton.Click, Sub()
                                        ResultCode = 1
                                        form.DialogResult = DialogResult.OK
                                        form.Close()
                                      End Sub
            ' The folder dialog is handled in dialogState, which updates RunState.OutputPath; that
            ' value is read back into outputRoot at the end.
            AddHandler selectFolder.Click, AddressOf dialogState.ChooseOutputFolder
            AddHandler menuCopy.Click, Sub()
                                         ' Clipboard.SetText throws on a null or empty string, so
                                         ' nothing is copied before the first report exists.
                                         If Not String.IsNullOrEmpty(ReportTextBox.Text) Then Clipboard.SetText(ReportTextBox.Text)
                                       End Sub
            ' Send diagnosis hands the dialog's options to the support draft (DiagnosticMailService).
            AddHandler menuReport.Click, AddressOf dialogState.CreateSupportDraft
            ' The sections fill main's rows from top to bottom, in the order they appear on
            ' screen.
            main.Controls.Add(header, 0, 0)
            main.Controls.Add(notice, 0, 1)
            main.Controls.Add(selectionBar, 0, 2)
            main.Controls.Add(EmptyStatePanel, 0, 3)
            main.Controls.Add(DetailsPanel, 0, 4)
            main.Controls.Add(ConvertPanel, 0, 5)
            main.Controls.Add(importantNotices, 0, 6)
            main.Controls.Add(clearanceTable, 0, 7)
            main.Controls.Add(conversionOptions, 0, 8)
            main.Controls.Add(outputFolderTable, 0, 9)
            ' Docking handles the controls added last first. SeparatorPanel therefore takes the
            ' bottom edge, and ScrollPanel, added first, fills the remaining space.
            form.Controls.Add(ScrollPanel)
            form.Controls.Add(SeparatorPanel)
            form.Controls.Add(ReportTextBox)
            ' Enter maps to Create print copy and Escape to Cancel.
            form.AcceptButton = createButton
            form.CancelButton = cancelButton
            ' Makes the first ticked but unmapped spec the current row, so Map face and 3D print
            ' act on it without a click. If there is no such spec, the grid keeps its default
            ' current cell.
            Dim firstMissing As Integer = specs.FindIndex(Function(s) s.SelectedForConversion AndAlso Not MappingComplete(s))
            If firstMissing >= 0 Then grid.CurrentCell = grid.Rows(firstMissing).Cells("c2")
            ' Runs once before showing, so ChosenRow and the button states are valid from the
            ' first frame.
            CheckAction()
            Dim result As DialogResult = form.ShowDialog(owner)
            ' These writes run on cancel too, so the caller always receives the last values shown.
            ' The decimal input is converted back to Double.
            clearance = CDbl(clearanceInput.Value)
            continueFull = extendFullSwitch.Checked
            allowShallow = shallowSwitch.Checked
            completeProfile = fullProfileSwitch.Checked
            ' outputRoot comes from the check's RunState copy, not from the local OutputPath,
            ' which this method never changes.
            outputRoot = dialogState.DialogHandlers.RunState.OutputPath
            ' selected can be -1 when specs is empty, because RefreshAction only repairs ChosenRow
            ' when rows exist.
            selected = ChosenRow
            ' Cancel, Escape and the close box all give DialogResult.Cancel and return 0,
            ' whatever ResultCode was set. Otherwise the code is 1 create print copy, 2 map
            ' face, 3 add thread or 4 3D print.
            If result = DialogResult.Cancel Then Return 0
            Return ResultCode
          End Using
        End Using
      End Using
    End Using
  End Function
End Module
