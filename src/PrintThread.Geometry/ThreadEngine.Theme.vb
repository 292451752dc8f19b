' Holds shared measuring and drawing helpers and a few restyled WinForms controls for a thread
' list. SizeThreadRows measures wrapped text with TextHeight to set each grid row's height and the
' grid's visible height. Symbol and ThreadIcon draw line art in fixed design grids scaled to a
' target rectangle, and restore the Graphics state afterwards. LaNotice and LaSymbol draw their
' glyphs through Symbol, and LaNotice keeps its message label's wrap width in step with its own
' size. LaDecimalInput reshapes a NumericUpDown into a centred text field with invariant number
' handling. LaButton recomputes its minimum size whenever its text, font or glyph changes, and
' repaints on hover, press and focus changes.
Option Explicit On
Imports System.Drawing.Drawing2D
Imports PrintThread.Geometry.ThreadEngine

Partial Public Module ThreadEngine
    Partial Private Class LaTheme
        ''' <summary>
        ''' If the path lies under the Documents folder, returns the relative part after "Documents
        ''' / " with backslashes shown as " / ". Otherwise the path comes back unchanged. For
        ''' example, Documents\Jobs\A becomes "Documents / Jobs / A".
        ''' </summary>
        Public Shared Function FolderLabel(ByVal path As String) As String
            Dim home = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments).TrimEnd(IO.Path.DirectorySeparatorChar)
            ' The trailing separator in the match means a sibling folder such as "DocumentsOld" is
            ' not treated as inside Documents. The +1 skips that separator, and the Documents
            ' folder itself is returned unchanged.
            If home <> "" AndAlso path.StartsWith(home & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Return "Documents / " & path.Substring(home.Length + 1).Replace("\", " / ")
            Return path
        End Function
        ''' <summary>
        ''' The location count from cell c4 is left out only when exactly one is expected and there
        ''' is exactly one job. Otherwise the caption reads like "Name · 4 locations".
        ''' </summary>
        Public Shared Function ThreadCaption(ByVal spec As ThreadSpec, ByVal row As DataGridViewRow) As String
            Return spec.Name & If(spec.ExpectedCount = 1 AndAlso spec.Jobs.Count = 1, "", " · " & Convert.ToString(row.Cells("c4").Value) & " locations")
        End Function
        ''' <summary>
        ''' Empty text measures 0. Otherwise the text is word-wrapped at the width (at least 1) with
        ''' an effectively unbounded height, and the result is never below one font line.
        ''' </summary>
        Public Shared Function TextHeight(ByVal text As String, ByVal font As Font, ByVal width As Integer) As Integer
            If text = "" Then Return 0
            Return Math.Max(font.Height, TextRenderer.MeasureText(text, font, New Size(Math.Max(1, width), 10000), TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Height)
        End Function
        ''' <summary>
        ''' Returns without changes unless there are at least 8 columns, one row per spec, and the
        ''' table is a LaThreadGrid that is not already measuring.
        ''' </summary>
        Public Shared Sub SizeThreadRows(ByVal table As DataGridView, ByVal specs As Collections.Generic.List(Of ThreadSpec))
            If table.Columns.Count < 8 OrElse table.Rows.Count <> specs.Count Then Return
            Dim grid = TryCast(table, LaThreadGrid)
            If grid Is Nothing OrElse grid.MeasuringRows Then Return
            ' The flag is set before any height changes, so a nested call returns at the guard
            ' above. Finally clears it even if measuring throws.
            grid.MeasuringRows = True
            Try
            Using title = Typeface(13.5), [sub] = Typeface(11.0), detail = Typeface(10.0)
                Dim pageHeight = 0
                For i = 0 To specs.Count - 1
                    Dim row = table.Rows(i)
                    Dim nameWidth = table.Columns("c2").Width
                    ' The name column stacks three blocks: the designation with x shown as ×, the
                    ' caption, and the detail text from the cell's Tag. The detail is indented a
                    ' further 20 px.
                    Dim nameHeight = TextHeight(specs(i).Designation.Replace("x", "×").Replace("X", "×"), title, nameWidth - 24)
                    Dim subHeight = TextHeight(ThreadCaption(specs(i), row), [sub], nameWidth - 24)
                    Dim detailHeight = TextHeight(Convert.ToString(row.Cells("c2").Tag), detail, nameWidth - 44)
                    ' The row height is the tallest of: 80, the name stack plus 24, and the c6 and
                    ' c5 texts plus 16 each. For example, 22+18+0+24=64 is raised to 80.
                    Dim need = Math.Max(80, nameHeight + subHeight + detailHeight + 24)
                    need = Math.Max(need, TextHeight(Convert.ToString(row.Cells("c6").Value), table.Font, table.Columns("c6").Width - 58) + 16)
                    need = Math.Max(need, TextHeight(Convert.ToString(row.Cells("c5").Value) & " mm", table.Font, table.Columns("c5").Width - 20) + 16)
                    ' Assigning only on change avoids re-layout when the height is already right.
                    If row.Height <> need Then row.Height = need
                    ' Only the first three rows count, so the grid is sized to show about three
                    ' rows.
                    If i < 3 Then pageHeight += need
                Next
                ' The height is capped at 442. For example, a 40 px header with three 80 px rows
                ' gives 40+240+2=282.
                Dim wanted = Math.Min(442, table.ColumnHeadersHeight + pageHeight + 2)
                If table.Rows.Count > 0 AndAlso table.Height <> wanted Then table.Height = wanted
            End Using
            Finally
                grid.MeasuringRows = False
            End Try
        End Sub
        ''' <summary>
        ''' Draws the named glyph in a 24×24 design space scaled into rect. Any unlisted name gets a
        ''' circle containing "?" for "help" and "i" otherwise. Save/Restore keeps the transform and
        ''' smoothing changes from reaching the caller.
        ''' </summary>
        Public Shared Sub Symbol(ByVal g As Graphics, ByVal rect As RectangleF, ByVal kind As String, ByVal color As Color)
            Dim state = g.Save
            Try
                ' The scale also widens the pen: a 48 px rect doubles the 1.7 stroke.
                g.TranslateTransform(rect.X, rect.Y) : g.ScaleTransform(rect.Width / 24, rect.Height / 24)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Using pen As New Pen(color, 1.7F) : pen.StartCap = LineCap.Round : pen.EndCap = LineCap.Round : pen.LineJoin = LineJoin.Round
                    Select Case kind
                        Case "folder" : g.DrawPolygon(pen, New PointF() {New PointF(2, 6), New PointF(9, 6), New PointF(12, 9), New PointF(22, 9), New PointF(22, 21), New PointF(2, 21)}) : g.DrawLine(pen, 2, 12, 22, 12)
                        Case "plus" : g.DrawLine(pen, 12, 4, 12, 20) : g.DrawLine(pen, 4, 12, 20, 12)
                        Case "selection" : g.DrawLine(pen, 3, 5, 21, 5) : g.DrawLine(pen, 3, 12, 21, 12) : g.DrawLine(pen, 3, 19, 21, 19)
                        Case "printer" : g.DrawRectangle(pen, 4, 3, 16, 6) : g.DrawRectangle(pen, 3, 9, 18, 9) : g.DrawRectangle(pen, 6, 15, 12, 6) : g.DrawLine(pen, 17, 12, 18, 12)
                        Case "sliders"
                            ' Draws three rails at y 5, 12 and 19. The Paper-filled knobs hide the
                            ' rail behind them, and the middle knob sits at x 15 while the others
                            ' sit at x 8.
                            For y = 5 To 19 Step 7 : g.DrawLine(pen, 2, y, 22, y) : Next
                            Using fill As New SolidBrush(Paper)
                                For i = 0 To 2
                                    Dim x = If(i = 1, 15, 8), y = 5 + i * 7
                                    g.FillEllipse(fill, x - 3, y - 3, 6, 6) : g.DrawEllipse(pen, x - 3, y - 3, 6, 6)
                                Next
                            End Using
                        Case "down" : g.DrawLines(pen, New PointF() {New PointF(5, 9), New PointF(12, 16), New PointF(19, 9)})
                        Case "chevron" : g.DrawLines(pen, New PointF() {New PointF(9, 5), New PointF(16, 12), New PointF(9, 19)})
                        Case "arrow" : g.DrawLine(pen, 3, 12, 21, 12) : g.DrawLines(pen, New PointF() {New PointF(14, 5), New PointF(21, 12), New PointF(14, 19)})
                        Case "warning"
                            ' The triangle is filled in the glyph colour and the mark is drawn in
                            ' Paper so it reads as a cut-out. The 0.5-unit segment forms the dot.
                            Using fill As New SolidBrush(color) : g.FillPolygon(fill, New PointF() {New PointF(12, 2), New PointF(23, 22), New PointF(1, 22)}) : End Using
                            Using mark As New Pen(Paper, 2) : g.DrawLine(mark, 12, 8, 12, 14) : g.DrawLine(mark, 12, 18, 12, 18.5F) : End Using
                        Case Else
                            g.DrawEllipse(pen, 2, 2, 20, 20)
                            Using font = Typeface(12), brush As New SolidBrush(color), fmt As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                                g.DrawString(If(kind = "help", "?", "i"), font, brush, New RectangleF(2, 1, 20, 22), fmt)
                            End Using
                    End Select
                End Using
            Finally
                g.Restore(state)
            End Try
        End Sub
        ''' <summary>
        ''' Draws a thread symbol on a 28×32 design grid: a hole outline when internal is True,
        ''' otherwise a bolt with its head, shank and end arc.
        ''' </summary>
        Public Shared Sub ThreadIcon(ByVal g As Graphics, ByVal rect As Rectangle, ByVal internal As Boolean, ByVal ink As Color)
            Dim state = g.Save
            Try
                g.TranslateTransform(rect.X, rect.Y) : g.ScaleTransform(rect.Width / 28.0F, rect.Height / 32.0F)
                g.SmoothingMode = SmoothingMode.AntiAlias
                Using pen As New Pen(ink, 1.6F) : pen.LineJoin = LineJoin.Round
                    If internal Then
                        ' Threaded hole: mouth, depth wall, inclined helical groove and lower bore edge.
                        g.DrawEllipse(pen, 4, 2, 20, 7) : g.DrawLine(pen, 4, 6, 4, 27) : g.DrawLine(pen, 24, 6, 24, 27) : g.DrawArc(pen, 4, 23, 20, 7, 0, 180)
                        g.DrawLine(pen, 8, 8, 8, 26) : g.DrawLine(pen, 20, 8, 20, 26)
                        ' For y at 12, 17 and 22, draws short slanted strokes inside each wall to
                        ' suggest the helical groove.
                        For y = 12 To 22 Step 5 : g.DrawLine(pen, 8, y, 11, y + 1) : g.DrawLine(pen, 17, y + 1, 20, y) : Next
                    Else
                        ' External male thread: head, shank, end arc and helical grooves.
                        g.DrawRectangle(pen, 5, 2, 18, 7) : g.DrawLine(pen, 9, 9, 9, 27) : g.DrawLine(pen, 20, 9, 20, 27) : g.DrawArc(pen, 9, 24, 11, 6, 0, 180)
                        ' Draws four slanted lines (y at 12, 16, 20 and 24) across the shank to
                        ' suggest thread grooves.
                        For y = 12 To 24 Step 4 : g.DrawLine(pen, 7, y + 2, 22, y - 1) : Next
                    End If
                End Using
            Finally
                g.Restore(state)
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' A one-row notice banner with a symbol, a wrapping message and a chevron action button.
    ''' </summary>
    Friend Class LaNotice
        Inherits TableLayoutPanel
        Public ReadOnly MessageLabel As Label = LaTheme.Label("", False), ActionButton As LaButton = LaTheme.Button("Check details", False, "chevron")
        Private ReadOnly symbol As New LaSymbol
        Public Sub New(Optional ByVal warning As Boolean = False)
            ' GrowAndShrink with DockStyle.Top lets the banner's height follow the message's
            ' wrapped height.
            AutoSize = True : AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink : Dock = DockStyle.Top : Padding = New Padding(12, 4, 12, 4) : Margin = New Padding(0, 2, 0, 8) : ColumnCount = 3 : RowCount = 1
            ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 34)) : ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize)) : RowStyles.Add(New RowStyle(SizeType.AutoSize))
            ' Warning mode uses the Yellow background and the warning glyph. The children copy
            ' BackColor so they blend into the banner.
            BackColor = If(warning, LaTheme.Yellow, LaTheme.Soft) : symbol.Glyph = If(warning, "warning", "info") : symbol.Ink = LaTheme.Ink : symbol.Size = New Size(30, 32) : symbol.Anchor = AnchorStyles.Left : symbol.Margin = New Padding(0) : symbol.BackColor = BackColor : MessageLabel.ForeColor = LaTheme.Ink
            ' In warning mode, any outside change to the message colour is reset to Ink, so the
            ' text stays Ink on yellow.
            If warning Then AddHandler MessageLabel.ForeColorChanged, Sub(sender, e) If MessageLabel.ForeColor <> LaTheme.Ink Then MessageLabel.ForeColor = LaTheme.Ink
            MessageLabel.BackColor = BackColor : MessageLabel.Dock = DockStyle.Fill : MessageLabel.TextAlign = ContentAlignment.MiddleLeft : MessageLabel.Margin = New Padding(5, 4, 12, 4)
            ActionButton.FlatText = True : ActionButton.BackColor = BackColor : ActionButton.Width = 128 : ActionButton.Margin = New Padding(0) : ActionButton.Anchor = AnchorStyles.Right
            Controls.Add(symbol, 0, 0) : Controls.Add(MessageLabel, 1, 0) : Controls.Add(ActionButton, 2, 0) : AccessibleRole = AccessibleRole.Grouping
        End Sub
        Public Property Message As String
            Get
                Return MessageLabel.Text
            End Get
            Set(ByVal value As String)
                ' AccessibleName mirrors the message, so the grouping is announced with its text.
                MessageLabel.Text = value : AccessibleName = value
            End Set
        End Property
        Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
            ' Sets the label's wrap width to the client width minus the 34 px symbol column, 24 px
            ' padding, the button width and 20 px, with a floor of 220. Height 0 leaves the
            ' label's height unbounded. For example, 600 px with a 128 px button gives 394.
            MyBase.OnSizeChanged(e) : MessageLabel.MaximumSize = New Size(Math.Max(220, ClientSize.Width - 34 - 24 - ActionButton.Width - 20), 0)
        End Sub
    End Class
    Private Class LaSymbol
        Inherits Control
        Public Property Glyph As String = "info"
        Public Property Ink As Color = LaTheme.Ink
        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True) : TabStop = False
        End Sub
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' Clears to BackColor, then draws the glyph inset 2 px on every side.
            e.Graphics.Clear(BackColor) : LaTheme.Symbol(e.Graphics, New RectangleF(2, 2, Width - 4, Height - 4), Glyph, Ink)
        End Sub
    End Class
    Private Class LaDecimalInput
        Inherits NumericUpDown
        Private arranging As Boolean = False
        Public Sub New()
            ' Equal minimum and maximum heights pin the control at 48 px while the width stays
            ' free.
            AutoSize = False : BorderStyle = BorderStyle.None : TextAlign = HorizontalAlignment.Center : BackColor = LaTheme.Yellow : Font = LaTheme.Typeface(12) : MinimumSize = New Size(82, 48) : MaximumSize = New Size(0, 48) : Height = 48
        End Sub
        Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
            ' Setting the inner box's bounds can raise layout again, so nested calls return at
            ' once while arranging is True.
            If arranging Then Return
            arranging = True
            Try
                MyBase.OnLayout(e)
                For Each child As Control In Controls
                    If TypeOf child Is TextBox Then
                        ' Centres the edit box vertically and insets it 4 px on each side, using
                        ' the theme colours.
                        Dim box = CType(child, TextBox) : box.BackColor = LaTheme.Yellow : box.ForeColor = LaTheme.Ink : box.BorderStyle = BorderStyle.None : box.TextAlign = HorizontalAlignment.Center : box.SetBounds(4, Math.Max(0, (ClientSize.Height - box.PreferredHeight) \ 2), Math.Max(1, ClientSize.Width - 8), box.PreferredHeight)
                    Else
                        ' The other children, the spin buttons, are hidden and left out of tab
                        ' order.
                        child.Visible = False : child.TabStop = False
                    End If
                Next
            Finally
                arranging = False
            End Try
        End Sub
        Protected Overrides Sub UpdateEditText()
            ChangingText = True
            Try
                ' en-US formatting always uses a period as the decimal mark. For example, 2
                ' decimal places and a value of 3.5 give "3.50". ChangingText keeps this
                ' assignment from counting as a user edit.
                Text = Value.ToString("F" & DecimalPlaces.ToString(System.Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.GetCultureInfo("en-US"))
            Finally
                ChangingText = False
            End Try
        End Sub
        Protected Overrides Sub ValidateEditText()
            ' Commas become periods, so "1,25" reads as 1.25. Only a sign and a decimal point are
            ' allowed, so "1,234.5" becomes "1.234.5" and fails to parse.
            Dim value As Decimal, text = Me.Text.Trim().Replace(",", ".")
            UserEdit = False
            ' Out-of-range values are clamped to Minimum..Maximum. A failed parse leaves Value as
            ' it was, and the UpdateEditText call below rewrites the text from it.
            If Decimal.TryParse(text, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, value) Then Me.Value = Math.Max(Minimum, Math.Min(Maximum, value))
            UpdateEditText()
        End Sub
    End Class
    Partial Friend Class LaButton
        Inherits Button
        Public Property Primary As Boolean
        Public Property Dark As Boolean
        Public Property FlatText As Boolean
        ''' <summary>
        ''' hover and pressed hold the pointer state that each Invalidate repaints.
        ''' </summary>
        Private glyphValue As String = "", hover, pressed As Boolean
        Public Property Glyph As String
            Get
                Return glyphValue
            End Get
            Set(ByVal value As String)
                glyphValue = value : MeasureButton() : Invalidate()
            End Set
        End Property
        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            FlatStyle = FlatStyle.Flat : FlatAppearance.BorderSize = 0 : BackColor = LaTheme.Paper : ForeColor = LaTheme.Ink : Cursor = Cursors.Hand : UseVisualStyleBackColor = False
        End Sub
        ''' <summary>
        ''' Minimum width is the text width + 28 + a glyph allowance, at least 44. The allowance is
        ''' 46 for "arrow", 28 for any other glyph, 16 more for "selection" or "sliders", and 0 with
        ''' no glyph. For example, 60 px of text with "sliders" gives 132. Minimum height is the
        ''' text height + 20, at least 48.
        ''' </summary>
        Private Sub MeasureButton()
            ' Font can be Nothing when Text changes early, and then measuring is skipped.
            If Font Is Nothing Then Return
            Dim text = TextRenderer.MeasureText(Me.Text, Font, New Size(10000, 1000), TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix)
            Dim glyph = If(glyphValue = "arrow", 46, If(glyphValue = "", 0, 28))
            If glyphValue = "selection" OrElse glyphValue = "sliders" Then glyph += 16
            MinimumSize = New Size(Math.Max(44, text.Width + 28 + glyph), Math.Max(48, text.Height + 20))
        End Sub
        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e) : MeasureButton()
        End Sub
        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e) : MeasureButton()
        End Sub
        Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
            hover = True : Invalidate() : MyBase.OnMouseEnter(e)
        End Sub
        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            ' Leaving clears pressed so a drag-out doesn't keep the pressed look.
            hover = False : pressed = False : Invalidate() : MyBase.OnMouseLeave(e)
        End Sub
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            ' Only the left button shows the pressed state.
            pressed = e.Button = MouseButtons.Left : Invalidate() : MyBase.OnMouseDown(e)
        End Sub
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            pressed = False : Invalidate() : MyBase.OnMouseUp(e)
        End Sub
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            Invalidate() : MyBase.OnGotFocus(e)
        End Sub
        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            ' Losing focus mid-press also clears the pressed look.
            pressed = False : Invalidate() : MyBase.OnLostFocus(e)
        End Sub
        Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
            ' Disabling resets both states, since no matching leave or up event may follow.
            hover = False : pressed = False : Invalidate() : MyBase.OnEnabledChanged(e)
        End Sub
    End Class
End Module
