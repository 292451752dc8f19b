' Custom-paints six named columns of a thread grid from a list of ThreadSpec objects, and holds
' the data classes, a window-handle wrapper, a progress dialog and theme helpers that this
' painting and the dialogs use. PaintThreadCell matches a grid row to the spec at the same index
' and reads extra text from that row's cell values and tags. It draws with LaTheme colours, fonts,
' rounded paths and symbols, then marks the cell handled. WorkProgress is advanced with StepTo,
' which resizes the dialog and pumps messages so that its Cancel click can run during a long step.
' CancelRequested is only set here, and stopping is left to whoever reads it.
Partial Public Module ThreadEngine

    ''' <summary>
    ''' Paints the whole cell for the six listed columns and then sets Handled, so the grid skips
    ''' its default drawing for them. Every other cell returns early and is painted normally. The
    ''' graphics state is saved first and restored in Finally, so the clip and smoothing changes
    ''' cannot leak into the next cell, even if drawing throws.
    ''' </summary>
    Private Sub PaintThreadCell(table As DataGridView, specs As List(Of ThreadSpec), e As DataGridViewCellPaintingEventArgs)
        ' Header cells arrive with index -1, and rows past the end of specs have no spec. Row
        ' index and spec index must stay aligned for the right spec to be drawn.
        If e.RowIndex < 0 OrElse e.RowIndex >= specs.Count OrElse e.ColumnIndex < 0 Then Return
        Dim columnName = table.Columns(e.ColumnIndex).Name
        If columnName <> "Generate" AndAlso columnName <> "c2" AndAlso columnName <> "c3" AndAlso columnName <> "c5" AndAlso columnName <> "c6" AndAlso columnName <> "DetailAktion" Then Return
        Dim spec = specs(e.RowIndex)
        Dim row = table.Rows(e.RowIndex)
        Dim graphics = e.Graphics
        Dim previous = graphics.Save()
        Try
            graphics.SetClip(e.CellBounds)
            graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The True argument lets a selected row keep its selection background under the custom
            ' drawing.
            e.PaintBackground(e.ClipBounds, True)
            Dim bounds = e.CellBounds
            ' Specs that are not selected for conversion are drawn in the muted colour throughout
            ' the row's custom cells.
            Dim dark = If(spec.SelectedForConversion, LaTheme.Ink, LaTheme.Muted)
            Dim textFlags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding

            If columnName = "Generate" Then
                ' Centres a 28-pixel box in the cell. For example, a 60×50 cell gives an offset of
                ' 16 across and 11 down.
                Dim target As New RectangleF(bounds.X + (bounds.Width - 28) / 2.0F, bounds.Y + (bounds.Height - 28) / 2.0F, 28.0F, 28.0F)
                Using path = LaTheme.RoundPath(target, 5.0F), marker As New SolidBrush(If(spec.SelectedForConversion, LaTheme.Yellow, LaTheme.Paper)), outline As New Pen(LaTheme.Muted)
                    graphics.FillPath(marker, path)
                    ' A selected box is filled yellow with no outline. An unselected box is
                    ' paper-coloured and needs the outline to be visible.
                    If Not spec.SelectedForConversion Then graphics.DrawPath(outline, path)
                End Using
                If spec.SelectedForConversion Then
                    Using check As New Pen(LaTheme.Ink, 2.3F)
                        check.StartCap = Drawing2D.LineCap.Round
                        check.EndCap = Drawing2D.LineCap.Round
                        graphics.DrawLines(check, {New PointF(target.X + 6.0F, target.Y + 14.0F), New PointF(target.X + 12.0F, target.Y + 20.0F), New PointF(target.X + 22.0F, target.Y + 8.0F)})
                    End Using
                End If
                ' Each column branch jumps to Painted, so the focus rectangle, border and Handled
                ' flag are applied once for whichever branch ran.
                GoTo Painted
            End If

            If columnName = "c2" Then
                ' Convert.ToString turns a missing tag into "", which means no note. Without a
                ' note, the text block starts 15 pixels down instead of 7 to sit closer to the
                ' middle.
                Dim note = Convert.ToString(row.Cells("c2").Tag)
                Dim top As Integer = bounds.Y + If(note = "", 15, 7)
                Dim title = LaTheme.ThreadCaption(spec, row)
                Using designationFont = LaTheme.Typeface(13.5F), titleFont = LaTheme.Typeface(11.0F), info = LaTheme.Typeface(10.0F)
                    ' Shows a letter x in either case as a multiplication sign, so "M8x1" is drawn
                    ' as "M8×1".
                    Dim designation As String = spec.Designation.Replace("x"c, "×"c).Replace("X"c, "×"c)
                    ' Heights are measured at the same width as the drawing rectangles, so the
                    ' title can start 3 pixels below the designation and the note 6 pixels below
                    ' the title without overlapping.
                    Dim designationHeight = LaTheme.TextHeight(designation, designationFont, bounds.Width - 24)
                    Dim titleHeight = LaTheme.TextHeight(title, titleFont, bounds.Width - 24)
                    TextRenderer.DrawText(graphics, designation, designationFont, New Rectangle(bounds.X + 14, top, Math.Max(1, bounds.Width - 24), designationHeight), dark, textFlags Or TextFormatFlags.WordBreak)
                    TextRenderer.DrawText(graphics, title, titleFont, New Rectangle(bounds.X + 14, top + designationHeight + 3, Math.Max(1, bounds.Width - 24), titleHeight), LaTheme.Muted, textFlags Or TextFormatFlags.WordBreak)
                    If note <> "" Then
                        Dim infoTop = top + designationHeight + titleHeight + 6
                        LaTheme.Symbol(graphics, New RectangleF(bounds.X + 14, infoTop + 1, 14, 14), "info", LaTheme.Muted)
                        ' The note gets whatever height is left in the cell, clamped to at least 1
                        ' pixel when the cell is too short.
                        TextRenderer.DrawText(graphics, note, info, New Rectangle(bounds.X + 34, infoTop, Math.Max(1, bounds.Width - 44), Math.Max(1, bounds.Bottom - infoTop - 5)), LaTheme.Muted, textFlags Or TextFormatFlags.WordBreak)
                    End If
                End Using
                GoTo Painted
            End If

            If columnName = "c3" Then
                ' Only supported specs get the thread icon, but the text always starts at the same
                ' 56-pixel offset, so labels stay aligned.
                If spec.Supported Then LaTheme.ThreadIcon(graphics, New Rectangle(bounds.X + 14, bounds.Y + (bounds.Height - 36) \ 2, 30, 36), spec.Internal, dark)
                Dim kindText = If(spec.Supported, If(spec.Internal, "Internal thread", "External thread"), "Unsupported")
                TextRenderer.DrawText(graphics, kindText, table.Font, New Rectangle(bounds.X + 56, bounds.Y + 6, Math.Max(1, bounds.Width - 66), bounds.Height - 12), dark, textFlags Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                GoTo Painted
            End If

            If columnName = "c5" Then
                ' Shows the value with a comma as the decimal mark and adds the unit only when
                ' there is text, so "12.5" becomes "12,5 mm" and an empty cell stays blank.
                Dim lengthText = Convert.ToString(row.Cells("c5").Value).Replace("."c, ","c)
                If lengthText <> "" Then lengthText &= " mm"
                TextRenderer.DrawText(graphics, lengthText, table.Font, New Rectangle(bounds.X + 12, bounds.Y + 6, Math.Max(1, bounds.Width - 20), bounds.Height - 12), dark, textFlags Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                GoTo Painted
            End If

            If columnName = "c6" Then
                Dim status = Convert.ToString(row.Cells("c6").Value)
                Dim label = status
                Dim tone = LaTheme.Green
                Dim ready = False
                ' The order of the checks matters. Not being selected overrides any status, and
                ' the two substring tests run before the exact matches. "Ready" or any status
                ' starting with "Full profile" is drawn as ready. Any other status keeps its own
                ' text in amber, except "Map face", which is relabelled.
                If Not spec.SelectedForConversion Then
                    label = "Not selected"
                    tone = LaTheme.Muted
                ElseIf status.Contains("Build-up") Then
                    label = "Bore adjustment"
                    tone = LaTheme.Ink
                ElseIf status.Contains("Stock size") Then
                    label = "Size adjustment"
                    tone = LaTheme.Ink
                ElseIf status = "Conflict" Then
                    label = "Conflict"
                    tone = LaTheme.Amber
                ElseIf status = "Ready" OrElse status.StartsWith("Full profile") Then
                    label = "Ready"
                    ready = True
                Else
                    tone = LaTheme.Amber
                    If status = "Map face" Then label = "Face missing"
                End If
                ' A 24-pixel circle centred vertically, 12 pixels from the left edge. The label
                ' starts at 48 to clear it.
                Dim marker As New RectangleF(bounds.X + 12, bounds.Y + (bounds.Height - 24) / 2.0F, 24, 24)
                If ready Then
                    Using fill As New SolidBrush(LaTheme.Yellow)
                        graphics.FillEllipse(fill, marker)
                    End Using
                End If
                Using ring As New Pen(If(ready, LaTheme.Ink, tone), 1.7F)
                    graphics.DrawEllipse(ring, marker)
                    If ready Then graphics.DrawLines(ring, {New PointF(marker.X + 5, marker.Y + 12), New PointF(marker.X + 10, marker.Y + 17), New PointF(marker.X + 19, marker.Y + 7)})
                End Using
                ' The glyph is "i" for the two adjustment cases, which are the only ones toned
                ' Ink. It is "!" for other selected problems and "−" for unselected rows.
                If Not ready Then TextRenderer.DrawText(graphics, If(tone = LaTheme.Ink, "i", If(spec.SelectedForConversion, "!", "−")), table.Font, Rectangle.Round(marker), tone, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                TextRenderer.DrawText(graphics, label, table.Font, New Rectangle(bounds.X + 48, bounds.Y + 6, Math.Max(1, bounds.Width - 58), bounds.Height - 12), dark, textFlags Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                GoTo Painted
            End If

            If columnName = "DetailAktion" Then
                Dim action = Convert.ToString(row.Cells("DetailAktion").Value)
                ' An empty action shows as "Details". Only the exact text "Close" gets a dark
                ' filled pill and the "down" symbol; anything else gets an outlined paper pill
                ' with a chevron.
                If action = "" Then action = "Details"
                Dim closeButton = action = "Close"
                ' The pill is 44 pixels high, centred, and inset 8 pixels on each side. The text
                ' rectangle is narrowed by 29 so it stops before the 16-pixel symbol placed 21
                ' pixels from the pill's right edge.
                Dim pill As New RectangleF(bounds.X + 8, bounds.Y + (bounds.Height - 44) / 2.0F, bounds.Width - 16, 44)
                Using path = LaTheme.RoundPath(pill, 9.0F), fill As New SolidBrush(If(closeButton, LaTheme.Ink, LaTheme.Paper)), outline As New Pen(LaTheme.Line)
                    graphics.FillPath(fill, path)
                    If Not closeButton Then graphics.DrawPath(outline, path)
                End Using
                Dim textColor = If(closeButton, LaTheme.Paper, LaTheme.Ink)
                TextRenderer.DrawText(graphics, action, table.Font, New Rectangle(CInt(pill.X + 7), CInt(pill.Y), CInt(pill.Width - 29), CInt(pill.Height)), textColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                LaTheme.Symbol(graphics, New RectangleF(pill.Right - 21, pill.Y + 14, 16, 16), If(closeButton, "down", "chevron"), textColor)
                GoTo Painted
            End If

Painted:
            ' The focus rectangle is drawn only while the grid has focus and this exact cell is
            ' current, inset by 2 pixels from the cell edge.
            If table.Focused AndAlso table.CurrentCell IsNot Nothing AndAlso table.CurrentCell.RowIndex = e.RowIndex AndAlso table.CurrentCell.ColumnIndex = e.ColumnIndex Then
                ControlPaint.DrawFocusRectangle(graphics, New Rectangle(bounds.X + 2, bounds.Y + 2, bounds.Width - 5, bounds.Height - 5), LaTheme.Ink, LaTheme.Paper)
            End If
            ' The border is painted last, so the custom content cannot cover it.
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Border)
            e.Handled = True
        Finally
            graphics.Restore(previous)
        End Try
    End Sub

    Friend Class CylinderRun
        Public [Base] As Inventor.Point
        Public Axis As Inventor.Vector
        Public Radius As Double
        Public Low As Double
        Public High As Double
        Public FaceCount As Integer
    End Class

    Friend Class ThreadJob
        Public Name As String
        Public Designation As String
        Public DiameterMM As Double
        Public Origin As Inventor.Point
        Public Axis As Inventor.Vector
        Public Internal As Boolean
        Public RightHand As Boolean
        Public Pitch As Double
        Public Length As Double
        Public AvailableLength As Double
        Public OriginalRadius As Double
        Public MajorRadius As Double
        Public MinorRadius As Double
        Public Assignment As String
        Public ManualMapping As Boolean = False
        Public LinkedOversize As Boolean = False
        Public ContinuousSpan As Boolean = False
        Public ShallowProfile As Boolean = False
        Public NeedsCoreFill As Boolean = False
    End Class

    ''' <summary>
    ''' New specs start selected for conversion, right-handed and with NativeFull set. The string
    ''' fields start as "" and both lists are created per instance, so painting can call Replace on
    ''' Designation and add to the lists without a null check.
    ''' </summary>
    Friend Class ThreadSpec
        Public Name As String
        Public SourceFeatureName As String = ""
        Public RecoverLostHole As Boolean = False
        Public NoCurrentCylinder As Boolean = False
        Public HasLinkedCylinder As Boolean = False
        Public TypeIdentifier As String = ""
        Public Designation As String = ""
        Public DiameterMM As Double
        Public PitchMM As Double
        Public [Internal] As Boolean
        Public RightHand As Boolean = True
        Public NativeFull As Boolean = True
        Public NativeDepth As Double
        Public NativeOffset As Double
        Public ExpectedCount As Integer
        Public Supported As Boolean
        Public SelectedForConversion As Boolean = True
        Public ManualSpec As Boolean
        Public ErrorText As String = ""
        Public RawInfo As Object
        Public NativeAxis As Inventor.Vector
        Public OffsetKnown As Boolean
        Public BasePoints As New List(Of Inventor.Point)
        Public Jobs As New List(Of ThreadJob)()
    End Class

    ''' <summary>
    ''' Lets a raw window handle number act where WinForms expects an owner IWin32Window. On a
    ''' 32-bit process, a value outside the Int32 range makes the IntPtr constructor throw
    ''' OverflowException.
    ''' </summary>
    Private Class InventorWindow
        Implements IWin32Window
        Private ReadOnly windowHandle As IntPtr
        Public Sub New(handle As Long)
            windowHandle = New IntPtr(handle)
        End Sub
        ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return windowHandle
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A fixed dialog with no control box, so the cancel button is its only control. The bar runs
    ''' as a marquee, so the values set by StepTo do not show as a fill level.
    ''' </summary>
    Private Class WorkProgress
        Inherits Form
        Private caption As New Label()
        Private bar As New LaProgressBar()
        Private abortButton As LaButton = LaTheme.Button("Cancel after this step")
        Private layout As New TableLayoutPanel()
        Public CancelRequested As Boolean
        Public Sub New(total As Integer)
            Text = "3D Print Thread – Processing"
            ClientSize = New Size(690, 225)
            MinimumSize = New Size(560, 0)
            Font = LaTheme.Typeface(12.0F)
            BackColor = LaTheme.Paper
            ForeColor = LaTheme.Ink
            AutoScaleMode = AutoScaleMode.None
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            ControlBox = False
            layout.Dock = DockStyle.Top
            layout.AutoSize = True
            layout.AutoSizeMode = AutoSizeMode.GrowAndShrink
            layout.Padding = New Padding(22, 18, 22, 18)
            layout.ColumnCount = 1
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layout.RowCount = 4
            For i = 0 To 3 : layout.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : Next
            Dim header As New LaHeader() With {.TitleText = "Creating threads", .Compact = True, .ShowBrand = False, .Subtitle = ""}
            caption.AutoSize = True
            caption.AutoEllipsis = False
            caption.Dock = DockStyle.Top
            caption.MaximumSize = New Size(560, 0)
            caption.Margin = New Padding(0, 8, 0, 12)
            caption.Font = Font
            caption.AccessibleName = "Current step"
            bar.Dock = DockStyle.Top
            bar.Height = 12
            bar.Margin = New Padding(0, 0, 0, 14)
            bar.Maximum = total
            bar.Style = ProgressBarStyle.Marquee
            bar.MarqueeAnimationSpeed = 30
            abortButton.Width = 338
            abortButton.Height = Math.Max(44, Font.Height + 22)
            abortButton.Margin = New Padding(0)
            ' Disabling the button stops a second request. Compact runs again because the new
            ' caption can change the wrapped height.
            AddHandler abortButton.Click, Sub()
                                              CancelRequested = True
                                              abortButton.Enabled = False
                                              caption.Text = "Cancellation requested after the current step …"
                                              Compact()
                                          End Sub
            layout.Controls.Add(header, 0, 0) : layout.Controls.Add(caption, 0, 1) : layout.Controls.Add(bar, 0, 2) : layout.Controls.Add(abortButton, 0, 3)
            Controls.Add(layout)
            ' The first fit waits until the form is shown, when it sits at its real position on
            ' its screen.
            AddHandler Shown, Sub() Compact()
        End Sub

        ''' <summary>
        ''' Lets the caption wrap at the client width minus 48 (the 22-pixel padding on each side
        ''' plus a little slack), never below 300. The form height is set to the layout's preferred
        ''' height plus 4, at least 185, and then the form is clamped to the screen.
        ''' </summary>
        Private Sub Compact()
            caption.MaximumSize = New Size(Math.Max(300, ClientSize.Width - 48), 0)
            layout.PerformLayout()
            Dim height = layout.GetPreferredSize(New Size(ClientSize.Width, 0)).Height
            ClientSize = New Size(ClientSize.Width, Math.Max(185, height + 4))
            LaTheme.FitToScreen(Me)
        End Sub

        ''' <summary>
        ''' Once cancellation is requested, every later step keeps the cancellation text instead of
        ''' the step message. The value is capped at Maximum. Application.DoEvents processes pending
        ''' messages, so a Cancel click is handled between steps of work running on the UI thread.
        ''' </summary>
        Public Sub StepTo(value As Integer, message As String)
            caption.Text = If(CancelRequested, "Cancellation requested after the current step …", message)
            bar.Value = Math.Min(bar.Maximum, value)
            Compact()
            Refresh()
            Application.DoEvents()
        End Sub
    End Class

    Partial Private Class LaTheme
        ''' <summary>
        ''' Amber uses the same value as Red, and Green the same as Muted. Ink and Muted differ, and
        ''' the status glyph choice depends on that difference.
        ''' </summary>
        Public Shared ReadOnly Ink As Color = Color.FromArgb(26, 26, 24)
        Public Shared ReadOnly Red As Color = Color.FromArgb(192, 40, 32)
        Public Shared ReadOnly Paper As Color = Color.FromArgb(240, 237, 229)
        Public Shared ReadOnly Line As Color = Color.FromArgb(138, 138, 135)
        Public Shared ReadOnly Muted As Color = Color.FromArgb(46, 46, 44)
        Public Shared ReadOnly Soft As Color = Color.FromArgb(197, 195, 190)
        Public Shared ReadOnly Yellow As Color = Color.FromArgb(212, 176, 24)
        Public Shared ReadOnly Amber As Color = Color.FromArgb(192, 40, 32)
        Public Shared ReadOnly Green As Color = Color.FromArgb(46, 46, 44)

        ''' <summary>
        ''' Installed font names are read once, when the type is first used, and looked up by exact
        ''' name.
        ''' </summary>
        Private Shared ReadOnly Families As String() = FontNames()
        Private Shared Function FontNames() As String()
            Dim result As New List(Of String)()
            Using fonts As New System.Drawing.Text.InstalledFontCollection()
                For Each family In fonts.Families
                    result.Add(family.Name)
                Next
            End Using
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Treats size as points and converts it to pixels at 96 dpi, so 12 gives 16 px. The first
        ''' listed family that is installed and has a bold style wins; otherwise a generic
        ''' sans-serif font is used. Every call returns a new bold Font, which the caller must
        ''' dispose.
        ''' </summary>
        Public Shared Function Typeface(size As Single) As Font
            For Each face In {"PP Neue Montreal", "PPNeueMontreal", "Segoe UI"}
                If Array.Exists(Families, Function(n) n = face) Then
                    Using family As New FontFamily(face)
                        If family.IsStyleAvailable(FontStyle.Bold) Then Return New Font(family, size * 4.0F / 3.0F, FontStyle.Bold, GraphicsUnit.Pixel)
                    End Using
                End If
            Next
            Return New Font(FontFamily.GenericSansSerif, size * 4.0F / 3.0F, FontStyle.Bold, GraphicsUnit.Pixel)
        End Function

        ''' <summary>
        ''' The scale factor is never below 1, so lower dpi values leave the value unchanged. At 144
        ''' dpi, 10 becomes 15.
        ''' </summary>
        Public Shared Function ScaleToDpi(control As Control, value As Integer) As Integer
            Return CInt(value * Math.Max(1.0, control.DeviceDpi / 96.0))
        End Function
        ''' <summary>
        ''' Recurses through all child controls. The NumericUpDown recolouring runs after the
        ''' recursion because the child pass would otherwise reset its inner text box back to paper.
        ''' </summary>
        Public Shared Sub ApplyPalette(parent As Control)
            If TypeOf parent Is TextBoxBase OrElse TypeOf parent Is NumericUpDown Then
                parent.BackColor = Paper
                parent.ForeColor = Ink
            End If
            If TypeOf parent Is DataGridView Then
                Dim table = CType(parent, DataGridView)
                table.BackgroundColor = Paper
                table.EnableHeadersVisualStyles = False
                table.DefaultCellStyle.BackColor = Paper
                table.DefaultCellStyle.ForeColor = Ink
                table.DefaultCellStyle.SelectionBackColor = Soft
                table.DefaultCellStyle.SelectionForeColor = Ink
                table.ColumnHeadersDefaultCellStyle.BackColor = Soft
                table.ColumnHeadersDefaultCellStyle.ForeColor = Ink
                table.ColumnHeadersDefaultCellStyle.SelectionBackColor = Soft
                table.ColumnHeadersDefaultCellStyle.SelectionForeColor = Ink
                table.RowHeadersDefaultCellStyle.SelectionBackColor = Soft
                table.RowHeadersDefaultCellStyle.SelectionForeColor = Ink
                table.TopLeftHeaderCell.Style.BackColor = Soft
                table.TopLeftHeaderCell.Style.SelectionBackColor = Soft
                table.TopLeftHeaderCell.Style.ForeColor = Ink
                table.TopLeftHeaderCell.Style.SelectionForeColor = Ink
            End If
            For Each child As Control In parent.Controls
                ApplyPalette(child)
            Next
            If TypeOf parent Is NumericUpDown Then
                parent.BackColor = Yellow
                parent.ForeColor = Ink
                For Each child As Control In parent.Controls
                    If TypeOf child Is TextBoxBase Then
                        child.BackColor = Yellow
                        child.ForeColor = Ink
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Only the menu's top-level items are recoloured; submenu items are not visited.
        ''' </summary>
        Public Shared Sub ApplyMenu(menu As ContextMenuStrip)
            menu.BackColor = Paper
            menu.ForeColor = Ink
            menu.ShowImageMargin = False
            menu.Renderer = New ToolStripProfessionalRenderer(New LaPaletteColors())
            For Each item As ToolStripItem In menu.Items
                item.BackColor = Paper
                item.ForeColor = Ink
            Next
        End Sub
        ''' <summary>
        ''' Also reapplies the palette on every call. The size is capped at the working area minus
        ''' 16 pixels (at least 360×300), and the minimum size is lowered to fit that cap. The
        ''' location is clamped so the right and bottom edges stay inside the area, with left and
        ''' top winning when the form is larger. For example, a 690-pixel form at x 1500 on a
        ''' 1920-pixel area moves to 1230.
        ''' </summary>
        Public Shared Sub FitToScreen(form As Form)
            ApplyPalette(form)
            Dim area = Screen.FromHandle(form.Handle).WorkingArea
            Dim maximum As New Size(Math.Max(360, area.Width - 16), Math.Max(300, area.Height - 16))
            form.MinimumSize = New Size(Math.Min(form.MinimumSize.Width, maximum.Width), Math.Min(form.MinimumSize.Height, maximum.Height))
            form.Size = New Size(Math.Min(form.Width, maximum.Width), Math.Min(form.Height, maximum.Height))
            form.Location = New Point(Math.Max(area.Left, Math.Min(form.Left, area.Right - form.Width)), Math.Max(area.Top, Math.Min(form.Top, area.Bottom - form.Height)))
        End Sub
        ''' <summary>
        ''' The diameter is capped at the shorter side so the corner arcs cannot overlap. A radius
        ''' of 5 on a 28-pixel box gives 10, and a radius of 9 on a 44-pixel pill gives 18. Below 1
        ''' pixel, including empty rectangles, a plain rectangle is returned. The caller disposes
        ''' the path.
        ''' </summary>
        Public Shared Function RoundPath(rect As RectangleF, radius As Single) As Drawing2D.GraphicsPath
            Dim path As New Drawing2D.GraphicsPath()
            Dim diameter = Math.Min(radius * 2.0F, Math.Min(rect.Width, rect.Height))
            If diameter < 1.0F Then
                path.AddRectangle(rect)
                Return path
            End If
            path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
            path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
            path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            Return path
        End Function

        ''' <summary>
        ''' Headings use 15 points (20 px) and normal labels 12 points (16 px).
        ''' </summary>
        Public Shared Function Label(text As String, Optional heading As Boolean = False) As Label
            Return New Label() With {
                .Text = text,
                .AutoSize = True,
                .ForeColor = Ink,
                .Font = Typeface(If(heading, 15.0F, 12.0F)),
                .Margin = New Padding(0, 5, 8, 5)
            }
        End Function

        ''' <summary>
        ''' Creates a LaButton with a fixed height of 48 pixels, which callers such as WorkProgress
        ''' may override. The accessible name repeats the visible text.
        ''' </summary>
        Public Shared Function Button(text As String, Optional primary As Boolean = False, Optional glyph As String = "") As LaButton
            Return New LaButton() With {.Text = text, .Primary = primary, .Glyph = glyph, .Font = Typeface(12.0F), .AccessibleName = text, .Height = 48, .Margin = New Padding(4)}
        End Function
    End Class
End Module
