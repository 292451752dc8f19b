' Custom-drawn WinForms controls that share the LaTheme palette, fonts and drawing helpers: a
' button, a toggle switch, a pill-shaped radio choice, a grid, a header, a menu colour table, a
' message box and a progress bar. The painted controls turn on UserPaint or override OnPaint,
' clear to their background, draw rounded shapes through LaTheme.RoundPath and text through
' TextRenderer. The button, switch and choice draw a focus cue only when focused and ShowFocusCues
' is set. Because the base control no longer paints, the switch and choice call Invalidate on each
' state change they show so OnPaint runs again. LaMessageBox builds a modal form from
' LaTheme.Label and LaTheme.Button and returns the DialogResult of the button pressed. Option
' Strict Off lets the Single geometry below pass straight into Integer Rectangle constructors,
' rounding as it converts.
Option Strict Off

Imports System.Drawing.Drawing2D

Partial Public Module ThreadEngine

    Partial Friend Class LaButton : Inherits Button

        ''' <summary>
        ''' Paints the whole button: fill and text colours come from the Primary, Dark, hover and
        ''' Enabled state, and an optional glyph narrows the text box before the text is drawn.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)

            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(BackColor)

            ' Insets 2 px and trims 5 from width and height so the outline and anti-aliased edges
            ' stay inside the control; pressed drops the shape 1 px. A 120x40 button gives
            ' 2,2,115,35, or Y 3 while pressed.
            Dim rect = New RectangleF(2, 2 + If(pressed, 1, 0), Width - 5, Height - 5)
            ' The first match wins: Primary, then Dark, then hover, else the plain back colour.
            Dim fill = If(Primary, LaTheme.Red, If(Dark, LaTheme.Ink, If(hover, LaTheme.Soft, BackColor)))
            Dim textColor = If(Primary OrElse Dark, LaTheme.Paper, LaTheme.Ink)
            If Primary AndAlso hover Then
                fill = LaTheme.Red
            End If
            ' Disabled overrides every other colour choice.
            If Not Enabled Then
                fill = LaTheme.Soft : textColor = LaTheme.Muted
            End If

            ' The shape is chosen by the caption text, so renaming Cancel, Close or Help changes
            ' it. Half the height makes a pill with fully round ends (a rect 35 high gives radius
            ' 17.5); other buttons use a fixed 10 px corner.
            Dim radius = If(Primary OrElse Text = "Cancel" OrElse Text = "Close" OrElse Text = "Help", rect.Height / 2, 10.0F)
            Using path = LaTheme.RoundPath(rect, radius)
                Using br = New SolidBrush(fill)
                    g.FillPath(br, path)
                End Using
                ' Only plain buttons get a border; Primary and Dark fills stand on their own, and
                ' FlatText suppresses it.
                If Not Primary AndAlso Not Dark AndAlso Not FlatText Then
                    Using pen = New Pen(LaTheme.Line, 1)
                        g.DrawPath(pen, path)
                    End Using
                End If
            End Using

            ' Keeps 12 px clear on each side of the text; Math.Max stops a tiny button producing a
            ' zero or negative width.
            Dim textBounds = New Rectangle(rect.X + 12, rect.Y, Math.Max(1, rect.Width - 24), rect.Height)
            If glyphValue = "arrow" Then
                ' The arrow badge is a circle at the right edge, height minus 8, capped at 36. For
                ' a rect 35 high it is 27 px across, sits 4 px in from the right and holds an 11
                ' px arrow after the 8 px inset; the text then ends 8 px left of it.
                Dim badgeSize = Math.Min(rect.Height - 8, 36.0F)
                Dim badge = New RectangleF(rect.Right - badgeSize - 4, rect.Y + (rect.Height - badgeSize) / 2, badgeSize, badgeSize)
                Using br = New SolidBrush(If(Enabled, LaTheme.Paper, LaTheme.Soft))
                    g.FillEllipse(br, badge)
                End Using
                LaTheme.Symbol(g, New RectangleF(badge.X + 8, badge.Y + 8, badge.Width - 16, badge.Height - 16), "arrow", If(Enabled, LaTheme.Red, textColor))
                textBounds.Width = Math.Max(1, CInt(badge.Left - textBounds.Left - 8))
            ElseIf glyphValue <> "" Then
                ' These glyphs draw as a 20 px leading icon; the text box shifts right by 28 to
                ' clear it.
                Dim drawGlyph = glyphValue = "folder" OrElse glyphValue = "help" OrElse glyphValue = "selection" OrElse glyphValue = "sliders" OrElse glyphValue = "plus" OrElse glyphValue = "printer"
                If drawGlyph Then
                    LaTheme.Symbol(g, New RectangleF(rect.X + 12, rect.Y + (rect.Height - 20) / 2, 20, 20), glyphValue, textColor)
                    textBounds.X += 28 : textBounds.Width = Math.Max(1, textBounds.Width - 28)
                End If
                ' Any glyph not in the leading set, plus selection and sliders, also gets a 16 px
                ' trailing indicator 25 px from the right: down for menu, selection and sliders, a
                ' chevron otherwise. The text loses 20 px on the right.
                If Not drawGlyph OrElse glyphValue = "selection" OrElse glyphValue = "sliders" Then
                    LaTheme.Symbol(g, New RectangleF(rect.Right - 25, rect.Y + (rect.Height - 16) / 2, 16, 16),
                        If(glyphValue = "menu", "down", If(glyphValue = "selection" OrElse glyphValue = "sliders", "down", "chevron")),
                        textColor)
                    textBounds.Width = Math.Max(1, textBounds.Width - 20)
                End If
            End If
            ' NoPrefix shows an ampersand literally instead of as a mnemonic underline; SingleLine
            ' with centring keeps the caption on one row.
            TextRenderer.DrawText(g, Text, Font, textBounds, textColor,
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
            If Focused AndAlso ShowFocusCues Then
                ' The ring follows the full control, offset by half a pixel so the 1.5 px pen
                ' lands crisply, and reuses the body radius so its corners match.
                Using path = LaTheme.RoundPath(New RectangleF(0.5F, 0.5F, Width - 2, Height - 2), radius)
                    Using pen = New Pen(LaTheme.Ink, 1.5F)
                        g.DrawPath(pen, path)
                    End Using
                End Using
            End If

        End Sub

    End Class

    ''' <summary>
    ''' A CheckBox drawn as a label on the left and an On/Off word plus a sliding toggle on the
    ''' right.
    ''' </summary>
    Private Class LaSwitch : Inherits CheckBox

        Public Sub New()
            MyBase.New()
            ' UserPaint with AllPaintingInWmPaint hands all drawing to OnPaint, double buffering
            ' stops flicker, and ResizeRedraw repaints the whole face when the size changes.
            SetStyle(ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
            AutoSize = False : Height = 38 : BackColor = LaTheme.Paper : Font = LaTheme.Typeface(12) : Cursor = Cursors.Hand
        End Sub

        ''' <summary>
        ''' Checked, focus and enabled state are drawn only by OnPaint, so each change must
        ''' invalidate or the old look stays on screen.
        ''' </summary>
        Protected Overrides Sub OnCheckedChanged(e As EventArgs)
            Invalidate()
            MyBase.OnCheckedChanged(e)
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            Invalidate()
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            Invalidate()
            MyBase.OnLostFocus(e)
        End Sub

        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            Invalidate()
            MyBase.OnEnabledChanged(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' The scale is the smaller of the DPI factor and the height against a 36 px design. At
            ' 96 DPI and height 38 it is 1; at 144 DPI and height 38 it is about 1.056, so the
            ' toggle never grows taller than the control.
            Dim g = e.Graphics, factor = CSng(Math.Min(g.DpiX / 96.0, Height / 36.0))
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(BackColor)
            Dim textColor = If(Enabled, LaTheme.Ink, LaTheme.Muted)
            ' The label gets everything left of the last 110 scaled pixels, which the On/Off word
            ' and the track use; EndEllipsis trims long text.
            TextRenderer.DrawText(g, Text, Font, New Rectangle(CInt(3 * factor), 0, Math.Max(1, Width - CInt(110 * factor)), Height), textColor,
                TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            ' The track is 56x26 scaled, 4 px in from the right edge and centred vertically.
            Dim track = New RectangleF(Width - 60 * factor, (Height - 26 * factor) / 2, 56 * factor, 26 * factor)
            Using path = LaTheme.RoundPath(track, 13 * factor)
                Using br = New SolidBrush(If(Checked AndAlso Enabled, LaTheme.Yellow, LaTheme.Line))
                    g.FillPath(br, path)
                End Using
            End Using
            ' The knob is 20 px with a 3 px margin: off sits at track X+3, on at Right-23, which
            ' leaves the same 3 px on the right of a 56 px track.
            Dim knobX = If(Checked, track.Right - 23 * factor, track.X + 3 * factor)
            Dim knob = New RectangleF(knobX, track.Y + 3 * factor, 20 * factor, 20 * factor)
            Using br = New SolidBrush(LaTheme.Paper)
                g.FillEllipse(br, knob)
            End Using
            If Checked Then
                Using pen = New Pen(textColor, 1.5F * factor)
                    ' A small check mark drawn inside the knob, placed relative to the track top
                    ' so it moves with the knob.
                    g.DrawLines(pen, {New PointF(knobX + 5 * factor, track.Y + 13 * factor), New PointF(knobX + 9 * factor, track.Y + 17 * factor), New PointF(knobX + 15 * factor, track.Y + 10 * factor)})
                End Using
            End If
            ' The On/Off word fills the 38 px gap from Width-102 to Width-64, just left of the
            ' track, which starts at Width-60.
            TextRenderer.DrawText(g, If(Checked, "On", "Off"), Font, New Rectangle(Width - CInt(102 * factor), 0, CInt(38 * factor), Height), textColor,
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(g, New Rectangle(1, 1, Width - 3, Height - 3), LaTheme.Ink, BackColor)
        End Sub

    End Class

    ''' <summary>
    ''' A RadioButton drawn as a pill-shaped choice with a thread icon. InternalThread picks which
    ''' icon LaTheme.ThreadIcon draws.
    ''' </summary>
    Private Class LaKindChoice : Inherits RadioButton

        Public Property InternalThread As Boolean
        Public Sub New()
            MyBase.New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
            AutoSize = False : Height = 60 : BackColor = LaTheme.Paper : Font = LaTheme.Typeface(12) : Cursor = Cursors.Hand
        End Sub

        Protected Overrides Sub OnCheckedChanged(e As EventArgs)
            Invalidate()
            MyBase.OnCheckedChanged(e)
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            Invalidate()
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnLostFocus(e As EventArgs)
            Invalidate()
            MyBase.OnLostFocus(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' Same scaling rule as the switch, against a 60 px design height.
            Dim g = e.Graphics, factor = CSng(Math.Min(g.DpiX / 96.0, Height / 60.0))
            g.SmoothingMode = SmoothingMode.AntiAlias : g.Clear(BackColor)
            ' Insets 2 scaled pixels and takes 1 more off width and height so the right and bottom
            ' edges of the pill stay inside the client area.
            Dim outline = New RectangleF(2 * factor, 2 * factor, Width - 4 * factor - 1, Height - 4 * factor - 1), lineColor = LaTheme.Ink
            Using path = LaTheme.RoundPath(outline, outline.Height / 2)
                Using br = New SolidBrush(If(Checked, LaTheme.Yellow, LaTheme.Soft))
                    g.FillPath(br, path)
                End Using
            End Using

            ' The 28x32 icon sits 16 px in and is centred vertically; the text starts at 54 so it
            ' clears the icon.
            LaTheme.ThreadIcon(g, New Rectangle(CInt(16 * factor), CInt((Height - 32 * factor) / 2), CInt(28 * factor), CInt(32 * factor)), InternalThread, lineColor)
            TextRenderer.DrawText(g, Text, Font, New Rectangle(CInt(54 * factor), 0, Width - CInt(62 * factor), Height), lineColor,
                TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            If Focused AndAlso ShowFocusCues Then
                ' The focus rectangle is drawn against the current pill colour so its dotted
                ' pattern blends with the fill underneath.
                ControlPaint.DrawFocusRectangle(g, New Rectangle(CInt(4 * factor), CInt(4 * factor), Width - CInt(8 * factor), Height - CInt(8 * factor)), lineColor, If(Checked, LaTheme.Yellow, LaTheme.Soft))
            End If
        End Sub
    End Class

    Private Class LaThreadGrid : Inherits DataGridView
        Public Property MeasuringRows As Boolean = False
        Public Sub New()
            MyBase.New()
            DoubleBuffered = True
        End Sub

        ''' <summary>
        ''' Masking with KeyCode makes modified presses such as Shift+Enter match too. Reporting
        ''' Enter and Space as input keys sends them to the grid instead of letting the form handle
        ''' them first, for example through an AcceptButton.
        ''' </summary>
        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Enter, Keys.Space : Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function
    End Class

    ''' <summary>
    ''' A two-column header: title and brand share the first row, and the subtitle spans both
    ''' columns in the second.
    ''' </summary>
    Private Class LaHeader : Inherits TableLayoutPanel

        Private ReadOnly titleLabel As New Label
        Private ReadOnly subtitleLabel As New Label
        Private ReadOnly brand As New FlowLayoutPanel

        Public Sub New()
            MyBase.New()
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink : Dock = DockStyle.Top
            BackColor = LaTheme.Paper : TabStop = False
            ColumnCount = 2 : RowCount = 2
            ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize)) : RowStyles.Add(New RowStyle(SizeType.AutoSize)) : RowStyles.Add(New RowStyle(SizeType.AutoSize))

            titleLabel.AutoSize = True : titleLabel.AutoEllipsis = False : titleLabel.Dock = DockStyle.Fill : titleLabel.Font = LaTheme.Typeface(28.5F) : titleLabel.ForeColor = LaTheme.Ink : titleLabel.Text = "3D Print Thread"
            titleLabel.Margin = New Padding(0, 0, 12, 6)
            subtitleLabel.AutoSize = True : subtitleLabel.AutoEllipsis = False : subtitleLabel.Dock = DockStyle.Fill : subtitleLabel.Font = LaTheme.Typeface(12) : subtitleLabel.ForeColor = LaTheme.Ink
            subtitleLabel.Margin = New Padding(0, 0, 0, 8) : subtitleLabel.Visible = False
            brand.AutoSize = True : brand.AutoSizeMode = AutoSizeMode.GrowAndShrink : brand.WrapContents = False : brand.Margin = New Padding(6, 5, 0, 0)
            ' The brand is two adjacent character labels, the opening one in Ink and the closing
            ' one in Red.
            Dim brandOpen = LaTheme.Label(ChrW(10216), False), brandClose = LaTheme.Label(ChrW(10217), False)
            brandOpen.Font = LaTheme.Typeface(10) : brandOpen.ForeColor = LaTheme.Ink : brandOpen.Margin = New Padding(0)
            brandClose.Font = LaTheme.Typeface(10) : brandClose.ForeColor = LaTheme.Red : brandClose.Margin = New Padding(0)
            brand.Controls.AddRange({brandOpen, brandClose})
            Controls.Add(titleLabel, 0, 0) : Controls.Add(brand, 1, 0) : Controls.Add(subtitleLabel, 0, 1) : SetColumnSpan(subtitleLabel, 2)
        End Sub

        Public Property Compact As Boolean
            Get
                ' Compact is read back from the font size alone, so setting the title font
                ' elsewhere also changes what this reports.
                Return titleLabel.Font.Size < 30
            End Get
            Set(value As Boolean)
                titleLabel.Font = LaTheme.Typeface(If(value, 18, 28.5F))
            End Set
        End Property

        Public Property TitleText As String
            Get
                Return titleLabel.Text
            End Get
            Set(value As String)
                titleLabel.Text = value
            End Set
        End Property

        Public Property Subtitle As String
            Get
                Return subtitleLabel.Text
            End Get
            Set(value As String)
                ' A blank or whitespace subtitle hides the label so the second row takes no space.
                subtitleLabel.Text = value : subtitleLabel.Visible = Not String.IsNullOrWhiteSpace(value)
            End Set
        End Property

        Public Property ShowBrand As Boolean
            Get
                Return brand.Visible
            End Get
            Set(value As Boolean)
                ' With the brand hidden, the title spans both columns and gets the freed width.
                brand.Visible = value : If Not value Then SetColumnSpan(titleLabel, 2) Else SetColumnSpan(titleLabel, 1)
            End Set
        End Property

    End Class
    ''' <summary>
    ''' A colour table for a ToolStrip professional renderer. The gradient begin and end colours and
    ''' the three image-margin stages are all given the same colour, so menus draw flat in theme
    ''' colours.
    ''' </summary>
    Private Class LaPaletteColors : Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return LaTheme.Paper
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return LaTheme.Soft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return LaTheme.Line
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return LaTheme.Line
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return LaTheme.Soft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return LaTheme.Soft
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return LaTheme.Paper
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return LaTheme.Paper
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return LaTheme.Paper
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return LaTheme.Line
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return LaTheme.Paper
            End Get
        End Property

    End Class

    Private Class LaMessageBox
        ''' <summary>
        ''' Accepts the same button and icon sets as MessageBox.Show, so a call can switch between
        ''' them by name.
        ''' </summary>
        Public Shared Function Show(owner As IWin32Window, message As String,
                           Optional title As String = "3D Print Thread",
                           Optional buttons As MessageBoxButtons = MessageBoxButtons.OK,
                           Optional icon As MessageBoxIcon = MessageBoxIcon.None) As DialogResult
            Using dialog = New Form()
                dialog.Text = title : dialog.Font = LaTheme.Typeface(12) : dialog.BackColor = LaTheme.Paper : dialog.ForeColor = LaTheme.Ink : dialog.AutoScaleMode = AutoScaleMode.None
                dialog.AutoSize = True : dialog.AutoSizeMode = AutoSizeMode.GrowAndShrink : dialog.FormBorderStyle = FormBorderStyle.FixedDialog : dialog.MaximizeBox = False : dialog.MinimizeBox = False : dialog.StartPosition = FormStartPosition.CenterParent
                ' One button per result of the set, each named as its result reads.
                Dim results As DialogResult()
                Select Case buttons
                    Case MessageBoxButtons.OKCancel : results = {DialogResult.OK, DialogResult.Cancel}
                    Case MessageBoxButtons.YesNo : results = {DialogResult.Yes, DialogResult.No}
                    Case MessageBoxButtons.YesNoCancel : results = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
                    Case MessageBoxButtons.RetryCancel : results = {DialogResult.Retry, DialogResult.Cancel}
                    Case MessageBoxButtons.AbortRetryIgnore : results = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
                    ' OK, and any set not listed above, gives a single OK button.
                    Case Else : results = {DialogResult.OK}
                End Select
                ' Asterisk, Exclamation, Hand and Stop share values with these four members, so
                ' they map too; any other icon gives Nothing and shows no icon.
                Dim glyph = If(icon = MessageBoxIcon.Information, SystemIcons.Information, If(icon = MessageBoxIcon.Warning, SystemIcons.Warning,
                            If(icon = MessageBoxIcon.Error, SystemIcons.Error, If(icon = MessageBoxIcon.Question, SystemIcons.Question, Nothing))))
                ' The first result becomes the primary button. Button captions come from the enum
                ' names, such as Yes or Retry.
                Dim content = New FlowLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(22)},
                        body = LaTheme.Label(message, False), ok = LaTheme.Button(results(0).ToString(), True, ""),
                        row = New FlowLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False, .Margin = New Padding(0)}
                ' The message wraps at 620 px wide while its height stays free; each button is 110
                ' px wide.
                body.MaximumSize = New Size(620, 0) : body.Margin = New Padding(0, 0, 0, 18) : ok.DialogResult = results(0) : ok.Width = 110 : row.Controls.Add(ok)
                For Each result In results.Skip(1)
                    Dim other = LaTheme.Button(result.ToString(), False, "") : other.DialogResult = result : other.Width = 110 : row.Controls.Add(other)
                Next
                ' The icon stands above the message; None shows none.
                If glyph IsNot Nothing Then
                    Dim mark As New Panel With {.Size = glyph.Size, .Margin = New Padding(0, 0, 0, 12)}
                    AddHandler mark.Paint, Sub(sender, e) e.Graphics.DrawIcon(glyph, 0, 0)
                    content.Controls.Add(mark)
                End If
                ' Enter clicks the first button and Esc the last, so a lone OK answers both with
                ' OK.
                content.Controls.Add(body) : content.Controls.Add(row) : dialog.Controls.Add(content) : dialog.AcceptButton = ok : dialog.CancelButton = row.Controls(row.Controls.Count - 1)
                ' The fit runs once the form is shown, after auto-size has settled its final size.
                AddHandler dialog.Shown, Sub() LaTheme.FitToScreen(dialog)
                ' Closing from the title bar returns Cancel. The Using block disposes the form
                ' after the modal loop ends.
                Return dialog.ShowDialog(owner)
            End Using
        End Function
    End Class


    ''' <summary>
    ''' A progress bar painted as a flat red fill on a soft background, with no border and no
    ''' animation.
    ''' </summary>
    Private Class LaProgressBar : Inherits ProgressBar

        Public Sub New()
            MyBase.New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
            BackColor = LaTheme.Soft : ForeColor = LaTheme.Red
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(LaTheme.Soft)
            ' The fill is Value over Maximum; Minimum is not subtracted. The Maximum guard avoids
            ' a division by zero. Value 30 of 120 gives 0.25, a quarter-width bar.
            Dim ratio = If(Maximum > 0, CDbl(Value) / Maximum, 0.0)
            If Style = System.Windows.Forms.ProgressBarStyle.Marquee Then
                ' Marquee has no real progress, so it shows a still bar at least a quarter wide.
                ratio = Math.Max(0.25, ratio)
            End If

            Using br As New SolidBrush(LaTheme.Red)
                e.Graphics.FillRectangle(br, 0, 0, CInt(ClientSize.Width * ratio), ClientSize.Height)
            End Using
        End Sub
    End Class

End Module
