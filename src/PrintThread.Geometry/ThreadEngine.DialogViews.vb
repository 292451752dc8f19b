' Holds the event handlers and shared state behind the thread dialog: copying a diagnostic log,
' opening the current STL in a slicer, showing or hiding a details box, and checking thread size,
' pitch, offset and length against the selected face. DialogClosure carries the report and owner
' form, which DetailsView reaches through Handlers. DialogLayout reads face data through
' Context.Face, so Context and its Face must be set before painting or validating. Each class has
' a copy constructor, but some fields are not copied and must be assigned afterwards.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Public Module ThreadEngine
    Partial Friend Class DialogClosure

        Friend Sub OnCopyDiagnosticClick(ByVal sender As Object, ByVal e As EventArgs)
            ' Passes the whole log text, not just the summary, together with Owner.
            CopyDiagnostic(Report.Log.ToString(), Owner)
        End Sub

        Friend Sub OnOpenSlicerClick(ByVal sender As Object, ByVal e As EventArgs)
            OpenCurrentStlInSlicer(Report.Summary, Owner)
        End Sub
    End Class

    Partial Friend Class DetailsView
        Friend Target As String
        Friend MessageLabel As Label
        Friend DetailsLayout As TableLayoutPanel
        Friend DetailsBox As TextBox
        Friend SkipDetailsCheck As Boolean
        Friend OnLayoutChanged As Action
        Friend ShowErrorFirst As Boolean
        Friend Handlers As DialogClosure
        Friend DetailsButton, CopyDetailsButton, ErrorFocusButton, DefaultFocusButton As Button

        ''' <summary>
        ''' Handlers is not copied here, so it must be assigned before any handler that reaches
        ''' Handlers.Owner or Handlers.Report runs.
        ''' </summary>
        Public Sub New(Optional ByVal other As DetailsView = Nothing)
            If other IsNot Nothing Then
                Target = other.Target
                MessageLabel = other.MessageLabel
                DetailsLayout = other.DetailsLayout
                DetailsBox = other.DetailsBox
                DetailsButton = other.DetailsButton
                CopyDetailsButton = other.CopyDetailsButton
                SkipDetailsCheck = other.SkipDetailsCheck
                OnLayoutChanged = other.OnLayoutChanged
                ShowErrorFirst = other.ShowErrorFirst
                ErrorFocusButton = other.ErrorFocusButton
                DefaultFocusButton = other.DefaultFocusButton
            End If
        End Sub

        Friend Sub OnOpenLinkClick(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' UseShellExecute lets Target be any path or address the shell can open. Any
                ' failure appears in a message box owned by the dialog instead of propagating out
                ' of the click.
                Process.Start(New ProcessStartInfo(Target) With {.UseShellExecute = True})
            Catch ex As Exception
                LaMessageBox.Show(Handlers.Owner, ex.Message, "3D Print Thread", MessageBoxButtons.OK, MessageBoxIcon.None)
            End Try
        End Sub

        Friend Sub ResizeLabelAndForm()
            ' A maximum height of 0 leaves the height unlimited, so the label wraps at the width.
            ' The width is at least 280: a 300-wide client gives 248, which is raised to 280.
            MessageLabel.MaximumSize = New Size(Math.Max(280, Handlers.Owner.ClientSize.Width - 52), 0)
            DetailsLayout.PerformLayout()
            ' The layout is measured at the owner's current client width, so the new height
            ' follows the wrapped label. The client height is at least 180.
            Dim preferredHeight = DetailsLayout.GetPreferredSize(New Size(Handlers.Owner.ClientSize.Width, 0)).Height
            Handlers.Owner.ClientSize = New Size(Handlers.Owner.ClientSize.Width, Math.Max(180, preferredHeight + 4))
            LaTheme.FitToScreen(Handlers.Owner)
        End Sub

        Friend Sub OnToggleDetailsClick(ByVal sender As Object, ByVal e As EventArgs)
            DetailsBox.Visible = Not DetailsBox.Visible
            DetailsBox.TabStop = DetailsBox.Visible
            DetailsButton.Text = If(DetailsBox.Visible, "Details for", "Details")
            ' The copy button also stays visible while the box is hidden, unless SkipDetailsCheck
            ' is set or the report detail is the "Check details" placeholder.
            CopyDetailsButton.Visible = DetailsBox.Visible OrElse (Not SkipDetailsCheck AndAlso Handlers.Report.Detail <> "Check details")
            OnLayoutChanged()
        End Sub

        Friend Sub OnDetailsFocusClick(ByVal sender As Object, ByVal e As EventArgs)
            OnLayoutChanged()
            ' The layout is refreshed before focus moves, so focus goes to a button in its final
            ' position.
            If ShowErrorFirst Then
                ErrorFocusButton.Focus()
            Else
                DefaultFocusButton.Focus()
            End If
        End Sub
    End Class

    Partial Friend Class DialogLayout
        ''' <summary>
        ''' The copy constructor does not copy Context or ValidationHandler.
        ''' </summary>
        Friend IconLayout As TableLayoutPanel
        Friend NominalDiameter As NumericUpDown
        Friend Pitch As NumericUpDown
        Friend Offset As NumericUpDown
        Friend Length As NumericUpDown
        Friend FaceLabel As Label
        Friend Culture As Globalization.CultureInfo
        Friend IsValid As Func(Of Boolean)
        Friend ChangedCallback As Action
        Friend ContentPanel As Panel
        Friend Context As DialogContext
        Friend ValidationHandler As EventHandler
        Friend OkButton As Button
        Private ValidationNotice As LaNotice

        Public Sub New(Optional ByVal other As DialogLayout = Nothing)
            If other IsNot Nothing Then
                IconLayout = other.IconLayout
                NominalDiameter = other.NominalDiameter
                Pitch = other.Pitch
                Offset = other.Offset
                Length = other.Length
                FaceLabel = other.FaceLabel
                Culture = other.Culture
                OkButton = other.OkButton
                IsValid = other.IsValid
                ValidationNotice = other.ValidationNotice
                ChangedCallback = other.ChangedCallback
                ContentPanel = other.ContentPanel
            End If
        End Sub

        Friend Sub OnThreadIconPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim iconSize = 36
            ' Draws a 30 by 36 icon at x 12, centred vertically with its top at least 4. A panel
            ' height of 50 gives a top of 7, and a height of 30 gives -3, which is raised to 4.
            LaTheme.ThreadIcon(e.Graphics, New Rectangle(12, Math.Max(4, (IconLayout.Height - iconSize) \ 2), 30, iconSize), Context.Face.Spec.Internal, LaTheme.Ink)
        End Sub

        Friend Function IsInputValid() As Boolean
            ' The 0.0001 tolerance lets rounding pass: face 20, offset 5, length 15.00005 is
            ' accepted. Length and pitch are divided by 10 before ThreadLengthFits.
            Return NominalDiameter.Value > 0D AndAlso Pitch.Value > 0D AndAlso Offset.Value + Length.Value <= CDec(Context.Face.FaceLength) + 0.0001D AndAlso ThreadLengthFits(CDbl(Length.Value) / 10.0, CDbl(Pitch.Value) / 10.0)
        End Function

        Friend Sub RefreshValidation()
            Dim availableFromStart = Math.Max(0D, CDec(Context.Face.FaceLength) - Offset.Value)
            FaceLabel.Text = "Selected face: " & Context.Face.FaceLength.ToString("0.###", Culture) & " mm · Available from start: " & availableFromStart.ToString("0.###", Culture) & " mm"

            ' Only the first failing check in the chain below sets a message.
            Dim message = ""
            If NominalDiameter.Value <= 0D Then
                message = "Enter a nominal diameter greater than 0 mm."
            ElseIf Pitch.Value <= 0D Then
                message = "Enter a pitch greater than 0 mm."
            ElseIf availableFromStart < Pitch.Value - 0.0001D Then
                message = "The offset leaves less than one pitch. Reduce the offset or choose 'Use full length'."
            ElseIf Not ThreadLengthFits(CDbl(Length.Value) / 10.0, CDbl(Pitch.Value) / 10.0) Then
                message = "Thread length must be at least " & Pitch.Value.ToString("0.###", Culture) & " mm (one pitch)."
            ElseIf Offset.Value + Length.Value > CDec(Context.Face.FaceLength) + 0.0001D Then
                message = "The thread extends beyond the face. The maximum length from this start position is " & availableFromStart.ToString("0.###", Culture) & " mm. Reduce the length or reset the offset."
            End If

            ' The button follows the IsValid delegate rather than the message, and the notice is
            ' shown exactly when the button is disabled.
            OkButton.Enabled = IsValid()
            ValidationNotice.Message = message
            ValidationNotice.Visible = Not OkButton.Enabled
        End Sub

        Friend Sub OnValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            ChangedCallback()
        End Sub

        Friend Sub OnResetOffsetClick(ByVal sender As Object, ByVal e As EventArgs)
            ' ValidateChildren commits any text being typed into a numeric box, so that pending
            ' edit cannot overwrite the reset values. The reset then uses the whole face.
            Context.Dialog.ValidateChildren()
            Offset.Value = 0D
            Length.Value = CDec(Context.Face.FaceLength)
            ChangedCallback()
        End Sub

        Friend Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
            ' Values are committed and the callback runs before OkButton.Enabled is read, so the
            ' dialog closes based on current input.
            Context.Dialog.ValidateChildren()
            ChangedCallback()
            If OkButton.Enabled Then
                Context.Dialog.DialogResult = DialogResult.OK
                Context.Dialog.Close()
            End If
        End Sub

        Friend Sub OnResizeLabel(ByVal sender As Object, ByVal e As EventArgs)
            ' Uses the same 280 minimum as ResizeLabelAndForm, with a 56 margin measured against
            ' the content panel.
            FaceLabel.MaximumSize = New Size(Math.Max(280, ContentPanel.ClientSize.Width - 56), 0)
        End Sub
    End Class

    Partial Friend Class FaceInfo
        Friend FaceLength As Double
        Friend Spec As ThreadSpec

        Public Sub New(Optional ByVal other As FaceInfo = Nothing)
            If other IsNot Nothing Then
                Spec = other.Spec
                FaceLength = other.FaceLength
            End If
        End Sub
    End Class

    Friend Class DialogContext
        Friend Dialog As Form
        Friend Face As FaceInfo

        ''' <summary>
        ''' Face is not copied and must be set separately.
        ''' </summary>
        Public Sub New(Optional ByVal other As DialogContext = Nothing)
            If other IsNot Nothing Then
                Dialog = other.Dialog
            End If
        End Sub

        Friend Sub OnFormShown(ByVal sender As Object, ByVal e As EventArgs)
            ' Runs on Shown, so the fit uses the form's real size after it is laid out.
            LaTheme.FitToScreen(Dialog)
        End Sub
    End Class

    Partial Friend Class JobCapture
        Friend Job As ThreadJob

        Public Sub New(Optional ByVal other As JobCapture = Nothing)
            If other IsNot Nothing Then
                Job = other.Job
            End If
        End Sub

        Private Function MatchesJob(ByVal oldJob As ThreadJob) As Boolean
            ' The stored Job is passed second, after the older job.
            Return SameCapturedJob(oldJob, Job)
        End Function
    End Class
End Module
