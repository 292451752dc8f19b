' Lets the user map a thread onto an Inventor part by hand. After a cylindrical face and a
' boundary edge are picked, the code finds the coaxial cylinder region that contains the face. It
' derives a default offset and length from the spec's base points and native depth, and a modal
' dialog confirms them before a ThreadJob is appended to the spec. CylinderRuns builds the regions
' by merging touching coaxial cylinder faces, and ManualSettings is the dialog, handing edited
' values back through ByRef arguments. Model geometry is in centimetres, while the dialog and log
' use millimetres, converted by factors of 10.
Imports System.Globalization

Partial Public Module ThreadEngine
    ''' <summary>
    ''' Walks the user through two picks and a dialog, then appends one ThreadJob to spec.Jobs. Esc
    ''' at either pick, or cancelling the dialog, returns without adding a job. The 0.00003 cm
    ''' tolerance used throughout equals the 0.0003 mm shown in the dialog.
    ''' </summary>
    Private Sub AssignManually(app As Inventor.Application, doc As Inventor.PartDocument, spec As ThreadSpec, owner As Windows.Forms.IWin32Window, log As System.Text.StringBuilder)
        Need(spec.Supported, "This thread type is unsupported.")
        doc.Activate()
        ' The prompt is set before the first Pick, and the Finally block clears it on every exit
        ' path, including the early returns and any failed check.
        app.StatusBarText = "Gewindestelle " & spec.Name & ": zylindrische Gewindefläche wählen. Esc = Abbrechen."
        Try
            Dim picked As Object =
                app.CommandManager.Pick(Inventor.SelectionFilterEnum.kPartFaceCylindricalFilter,
                                        "Select thread face – " & spec.Name)
            ' Pick returns Nothing when the user presses Esc, so the method leaves without
            ' touching spec.
            If picked Is Nothing Then Return
            Dim threadFace As Inventor.Face = CType(picked, Inventor.Face)
            Dim threadCylinder As Inventor.Cylinder = CType(threadFace.Geometry, Inventor.Cylinder)
            ' The picked face alone covers only its own axial extent. The loop below reads
            ' selected.Low and selected.High as positions along selected.Axis from selected.Base
            ' to locate the face inside the merged regions.
            Dim selected As New CylinderRun With {
                .Base = threadCylinder.BasePoint.Copy(),
                .Axis = threadCylinder.AxisVector.AsVector(),
                .Radius = threadCylinder.Radius
            }
            AxialLimits(threadFace, selected)

            ' Scans every face of the first surface body and merges coaxial, touching cylinder
            ' faces into runs, so a thread face split into several faces is measured as one
            ' region. Passing Nothing as log keeps this scan out of the log.
            Dim cylinders As List(Of CylinderRun) =
                CylinderRuns(doc.ComponentDefinition.SurfaceBodies(1).Faces, Nothing, "Druckkopie")
            Dim selectedRuns As New List(Of CylinderRun)
            For Each run In cylinders
                If SameCylinder(run, selected) Then
                    ' Both ends of the picked face are projected onto the run's own axis, because
                    ' the run's base point can differ from the face's. A run qualifies only if it
                    ' contains both ends within tolerance: with a face spanning 1–2 cm, a run
                    ' spanning 0–3 cm qualifies but a run spanning 0–1.5 cm does not.
                    Dim leftPosition As Double = run.Base.VectorTo(PointAlong(selected.Base, selected.Axis, selected.Low)).DotProduct(run.Axis)
                    Dim rightPosition As Double = run.Base.VectorTo(PointAlong(selected.Base, selected.Axis, selected.High)).DotProduct(run.Axis)
                    If Math.Min(leftPosition, rightPosition) >= run.Low - 0.00003 AndAlso
                       Math.Max(leftPosition, rightPosition) <= run.High + 0.00003 Then
                        selectedRuns.Add(run)
                    End If
                End If
            Next
            ' Both zero matching runs and more than one matching run stop here.
            Need(selectedRuns.Count = 1, "The selected face does not belong to an unambiguously measurable cylinder region.")
            Dim runSelection As CylinderRun = selectedRuns(0)

            Dim startObject As Object =
                app.CommandManager.Pick(Inventor.SelectionFilterEnum.kPartEdgeFilter,
                                        "Select a circular or arc edge at the thread start. Esc = cancel.")
            If startObject Is Nothing Then Return
            Dim startEdge As Inventor.Edge = CType(startObject, Inventor.Edge)
            ' When AxialCircleCentre returns Nothing, the next check turns that into a message
            ' asking for a perpendicular circular edge.
            Dim centre As Inventor.Point = AxialCircleCentre(startEdge, runSelection.Axis)
            Need(centre IsNot Nothing, "Select a circular or arc edge perpendicular to the thread axis.")
            ' Run axes are normalized in CylinderRuns, so this cross-product length is the
            ' centre's distance from the thread axis.
            Need(runSelection.Base.VectorTo(centre).CrossProduct(runSelection.Axis).Length < 0.00003,
                 "The start edge is not concentric with the selected thread face.")
            ' A concentric edge could still bound a different coaxial cylinder. At least one face
            ' adjacent to the edge must be the same cylinder as the selected run.
            Dim edgeOnSelectedCylinder As Boolean = False
            For Each edgeFace As Inventor.Face In startEdge.Faces
                If edgeFace.SurfaceType = Inventor.SurfaceTypeEnum.kCylinderSurface Then
                    Dim cylinder As Inventor.Cylinder = CType(edgeFace.Geometry, Inventor.Cylinder)
                    Dim edgeCylinderRun As New CylinderRun With {
                        .Base = cylinder.BasePoint,
                        .Axis = cylinder.AxisVector.AsVector(),
                        .Radius = cylinder.Radius
                    }
                    If SameCylinder(runSelection, edgeCylinderRun) Then edgeOnSelectedCylinder = True
                End If
            Next
            Need(edgeOnSelectedCylinder,
                 "The start edge must belong to this cylinder; an edge of a related face is allowed.")
            ' A dot product with the unit axis gives the edge's axial position in the run's
            ' coordinates. It must match Low or High, so an edge in the middle of the region is
            ' refused.
            Dim startPosition As Double = runSelection.Base.VectorTo(centre).DotProduct(runSelection.Axis)
            Need(Math.Abs(startPosition - runSelection.Low) < 0.00003 OrElse
                 Math.Abs(startPosition - runSelection.High) < 0.00003,
                 "Select a boundary edge at either end of the contiguous cylinder region.")
            ' The start position belongs to the selected edge; the thread progresses
            ' from that point toward the opposite end of the cylinder region.
            Dim farEnd As Inventor.Point =
                PointAlong(runSelection.Base, runSelection.Axis,
                           If(Math.Abs(startPosition - runSelection.Low) < 0.00003, runSelection.High, runSelection.Low))
            ' forward points from the start edge to the opposite end, and its length before
            ' Normalize is the usable length in cm. Example: with Low 0 and High 2.5 and the edge
            ' at Low, farEnd lies at 2.5 and availableCm is 2.5 (25 mm).
            Dim forward As Inventor.Vector = centre.VectorTo(farEnd)
            Dim availableCm As Double = forward.Length
            forward.Normalize()
            ' defaultOffsetMM, previousJobEndMM and defaultLengthMM hold millimetres. They are
            ' filled as cm × 10, passed to ManualSettings as offsetMM and lengthMM, and divided by
            ' 10 before they become model lengths.
            Dim defaultOffsetMM As Double = 0
            Dim previousJobEndMM As Double = 0

            ' Points that are neither on the axis (distance within tolerance) nor on the cylinder
            ' wall are skipped.
            For Each point In spec.BasePoints
                Dim distance As Double = runSelection.Base.VectorTo(point).CrossProduct(runSelection.Axis).Length
                If distance > 0.00003 AndAlso Math.Abs(distance - runSelection.Radius) > 0.00003 Then Continue For
                Dim offset As Double = centre.VectorTo(point).DotProduct(forward)
                ' With RecoverLostHole set, points lying before the start edge or beyond the far
                ' end are skipped rather than used.
                If spec.RecoverLostHole AndAlso (offset < -0.00003 OrElse offset > availableCm + 0.00003) Then Continue For
                ' Only the first base point that lies on the axis or on the cylinder wall, and not
                ' beyond the far end, sets the defaults. offset is signed along forward, so a
                ' point 0.2 cm before the start edge gives offset -0.2 and previousJobEndMM 2
                ' (mm).
                If offset < availableCm + 0.00003 Then
                    defaultOffsetMM = ManualOffsetAtStart(offset, availableCm) * 10
                    previousJobEndMM = Math.Max(0, -offset) * 10
                    ' A point strictly inside the region ends the search with these defaults. A
                    ' point at the far end, within tolerance of availableCm, clears
                    ' previousJobEndMM and is logged instead. Points further out than that are
                    ' passed over, and the loop continues.
                    If offset < availableCm - 0.00003 Then Exit For
                    previousJobEndMM = 0
                    log.AppendLine("STARTKANTE " & spec.Name & ": alter Startpunkt liegt am gegenüberliegenden Ende; Abstand 0 ab der gewählten Kante vorbelegt.")
                    Exit For
                End If
            Next

            ' A full thread takes whatever remains after the offset. Any other thread takes its
            ' native depth in mm minus the part that lay before the start edge, floored at zero.
            ' Example: NativeDepth 1.2 cm with previousJobEndMM 2 gives 12 − 2 = 10 mm.
            Dim defaultLengthMM As Double =
                If(spec.NativeFull, availableCm * 10 - defaultOffsetMM,
                   Math.Max(0, spec.NativeDepth * 10 - previousJobEndMM))
            ' Caps a partial thread at the remaining length: with availableCm 0.8 and offset 0,
            ' the 10 mm above becomes 8 mm.
            If spec.NativeDepth > 0 AndAlso Not spec.NativeFull Then defaultLengthMM = Math.Min(defaultLengthMM, availableCm * 10 - defaultOffsetMM)
            ' A spec without an expected count starts the dialog at one location. The confirmed
            ' count is stored back into spec.ExpectedCount below.
            Dim stations As Integer = If(spec.ExpectedCount > 0, spec.ExpectedCount, 1)
            ' ManualSettings writes the edited offset, length and count back through ByRef. For
            ' manual specs it also sets diameter, pitch, kind and handedness on spec, so the job
            ' below is built from the confirmed values.
            If Not ManualSettings(spec, availableCm * 10, defaultOffsetMM, defaultLengthMM, stations, owner) Then Return

            ' The job number follows the current job count, so the first job is "#1". Origin moves
            ' from the edge centre along forward by the offset in cm, and AvailableLength is what
            ' remains beyond that offset.
            Dim job As New ThreadJob With {
                .Name = spec.Name & " #" & (spec.Jobs.Count + 1).ToString(),
                .Designation = "M" & Fmt(spec.DiameterMM) & "x" & Fmt(spec.PitchMM),
                .DiameterMM = spec.DiameterMM,
                .Origin = PointAlong(centre, forward, defaultOffsetMM / 10),
                .Axis = forward,
                .Internal = spec.Internal,
                .RightHand = spec.RightHand,
                .Pitch = spec.PitchMM / 10,
                .Length = defaultLengthMM / 10,
                .AvailableLength = availableCm - defaultOffsetMM / 10,
                .OriginalRadius = threadCylinder.Radius,
                .ManualMapping = True,
                .Assignment = "Manuell bestätigt; " & runSelection.FaceCount.ToString() & " Zylinderflächen"
            }
            ' The dialog values are checked again in model units: the length must be at least one
            ' pitch per ThreadLengthFits and must not reach past the region beyond the offset.
            Need(ThreadLengthFits(job.Length, job.Pitch) AndAlso
                 job.Length <= job.AvailableLength + 0.00003,
                 "Thread length must be at least one pitch and remain within the cylinder region.")
            ' The face diameter (radius × 20, in mm) must suit the designation, as decided by
            ' DiameterFits.
            Need(DiameterFits(spec, threadCylinder.Radius, True),
                 "Face diameter Ø" & Fmt(threadCylinder.Radius * 20) & " mm does not match " & job.Designation & ".")
            ' An oversize blank is still accepted, and the reduction to the nominal size is
            ' recorded in Assignment.
            job.LinkedOversize = IsOversizeBlank(spec, threadCylinder.Radius)
            If job.LinkedOversize Then
                job.Assignment &= "; Rohmaß Ø" & Fmt(threadCylinder.Radius * 20) & " mm wird auf M" &
                                  Fmt(spec.DiameterMM) & " reduziert"
            End If
            ' ExpectedCount, Designation, Jobs and the error fields change only after every check
            ' above has passed.
            spec.ExpectedCount = stations
            spec.Designation = job.Designation
            spec.Jobs.Add(job)
            spec.ErrorText = ""
            spec.NoCurrentCylinder = False
            log.AppendLine("MANUELL " & job.Name & " | " & job.Designation &
                           " | Stellenzahl=" & stations.ToString() &
                           " | Offset=" & Fmt(defaultOffsetMM) &
                           " mm | Länge=" & Fmt(defaultLengthMM) &
                           " mm | Richtung=" & VectorText(job.Axis))
        Finally
            app.StatusBarText = ""
        End Try
    End Sub

    ''' <summary>
    ''' Builds and shows a modal dialog for offset, length and location count, plus diameter, pitch,
    ''' kind and handedness for manual specs. If the dialog is not confirmed, it returns False and
    ''' leaves the ByRef arguments and spec unchanged. On OK it writes them back. All values are in
    ''' mm, and availableMM bounds both offset and length.
    ''' </summary>
    Private Function ManualSettings(spec As ThreadSpec, availableMM As Double, ByRef offsetMM As Double,
                                    ByRef lengthMM As Double, ByRef confirmedCount As Integer,
                                    owner As Windows.Forms.IWin32Window) As Boolean
        Using Dialog As New Windows.Forms.Form()
            Dialog.Text = "3D Print Thread – " & If(spec.ManualSpec, "Add thread", "Map thread")
            Dialog.ClientSize = New Drawing.Size(820, 760)
            Dialog.MinimumSize = New Drawing.Size(760, 600)
            Dialog.Font = LaTheme.Typeface(12.0F)
            Dialog.BackColor = LaTheme.Paper
            Dialog.ForeColor = LaTheme.Ink
            ' AutoScaleMode None keeps the fixed pixel sizes below unscaled.
            Dialog.AutoScaleMode = Windows.Forms.AutoScaleMode.None
            Dialog.StartPosition = Windows.Forms.FormStartPosition.CenterParent
            ' The fixed en-US culture makes the available-length text always use a decimal point.
            Dim Culture As CultureInfo = CultureInfo.GetCultureInfo("en-US")

            ' The scrolling panel hosts the auto-sized layout, so the content stays reachable when
            ' the form is shrunk toward its 760×600 minimum.
            Dim ContentPanel As New Windows.Forms.Panel With {.Dock = Windows.Forms.DockStyle.Fill, .AutoScroll = True}
            Dim layout As New Windows.Forms.TableLayoutPanel With {
                .Dock = Windows.Forms.DockStyle.Top,
                .AutoSize = True,
                .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
                .Padding = New Windows.Forms.Padding(24, 18, 24, 18)
            }
            layout.ColumnCount = 1
            layout.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 100))
            layout.RowCount = 8
            ' The eight rows hold, in order, the header, kind choice, catalog summary, fields,
            ' message label, full-length button, handedness switch and notice.
            For row As Integer = 0 To 7
                layout.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.AutoSize))
            Next
            ContentPanel.Controls.Add(layout)

            Dim header As New LaHeader With {
                .Compact = True,
                .TitleText = If(spec.ManualSpec, "Add thread", "Map thread"),
                .Subtitle = spec.Name & " · Thread face and start edge selected",
                .Margin = New Windows.Forms.Padding(0, 0, 0, 14)
            }
            layout.Controls.Add(header, 0, 0)

            Dim kindPanel As New Windows.Forms.TableLayoutPanel With {
                .AutoSize = True,
                .Dock = Windows.Forms.DockStyle.Top,
                .ColumnCount = 2,
                .RowCount = 1
            }
            kindPanel.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 50))
            kindPanel.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 50))
            kindPanel.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.AutoSize))
            kindPanel.MinimumSize = New Drawing.Size(0, 64)
            kindPanel.Margin = New Windows.Forms.Padding(0, 0, 0, 12)
            Dim internalKind As New LaKindChoice With {
                .InternalThread = True,
                .Text = "Internal thread",
                .AccessibleName = "Internal thread",
                .Dock = Windows.Forms.DockStyle.Fill,
                .MinimumSize = New Drawing.Size(0, 64)
            }
            Dim externalKind As New LaKindChoice With {
                .InternalThread = False,
                .Text = "External thread",
                .AccessibleName = "External thread",
                .Dock = Windows.Forms.DockStyle.Fill,
                .MinimumSize = New Drawing.Size(0, 64)
            }
            kindPanel.Controls.Add(internalKind, 0, 0)
            kindPanel.Controls.Add(externalKind, 1, 0)
            ' The kind choices mirror spec.Internal but are shown and editable only for a manual
            ' spec. Catalog specs show their kind in the summary row below instead.
            internalKind.Checked = spec.Internal
            externalKind.Checked = Not spec.Internal
            internalKind.Enabled = spec.ManualSpec
            externalKind.Enabled = spec.ManualSpec
            kindPanel.Visible = spec.ManualSpec
            layout.Controls.Add(kindPanel, 0, 1)

            ' Catalog mapping derives these values from the selected name; the information is shown below
            ' without exposing technical field labels.
            Dim IconLayout As New Windows.Forms.TableLayoutPanel With {
                .AutoSize = True,
                .Dock = Windows.Forms.DockStyle.Top,
                .BackColor = LaTheme.Soft,
                .Padding = New Windows.Forms.Padding(50, 10, 12, 10),
                .Margin = New Windows.Forms.Padding(0, 0, 0, 12)
            }
            IconLayout.ColumnCount = 1
            IconLayout.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 100))
            IconLayout.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.AutoSize))
            Dim catalogLabel As Windows.Forms.Label =
                LaTheme.Label(
                    If(spec.Internal, "Internal thread", "External thread") & " · " & spec.Designation & " · " &
                    If(spec.RightHand, "Right-hand thread", "Left-hand thread"), False)
            catalogLabel.Dock = Windows.Forms.DockStyle.Top
            IconLayout.Controls.Add(catalogLabel, 0, 0)
            IconLayout.Visible = Not spec.ManualSpec
            ' Draws a one-pixel border. Width and height are reduced by one so the right and
            ' bottom lines fall inside the client area, and nothing is drawn when the panel has no
            ' room.
            AddHandler IconLayout.Paint, Sub(sender, e)
                                             Dim bounds As Drawing.Rectangle = IconLayout.ClientRectangle
                                             bounds.Width = Math.Max(0, bounds.Width - 1)
                                             bounds.Height = Math.Max(0, bounds.Height - 1)
                                             If bounds.Width > 0 AndAlso bounds.Height > 0 Then
                                                 Using pen As New Drawing.Pen(LaTheme.Line)
                                                     e.Graphics.DrawRectangle(pen, bounds)
                                                 End Using
                                             End If
                                         End Sub
            layout.Controls.Add(IconLayout, 0, 2)

            Dim fields As New Windows.Forms.TableLayoutPanel With {
                .AutoSize = True,
                .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
                .Dock = Windows.Forms.DockStyle.Top,
                .ColumnCount = 2
            }
            fields.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 100))
            fields.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Absolute, 192))
            fields.RowCount = 5
            For row As Integer = 0 To 4
                fields.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.AutoSize))
            Next

            Dim NominalDiameter As New LaDecimalInput
            Dim Pitch As New LaDecimalInput
            Dim Offset As New LaDecimalInput
            Dim Length As New LaDecimalInput
            Dim stationInput As New LaDecimalInput
            ' The array order fixes the row order and matches labels. Indices 0–1 are diameter and
            ' pitch and index 4 is the location count, which the visibility test below relies on.
            Dim inputs As Windows.Forms.NumericUpDown() = {NominalDiameter, Pitch, Offset, Length,
                                                           stationInput}
            Dim labels As String() = {"Nominal diameter (mm)", "Pitch (mm)", "Offset from selected start edge (mm)",
                                      "Thread length (mm)", "Number of thread locations"}
            For i As Integer = 0 To 4
                Dim label As Windows.Forms.Label = LaTheme.Label(labels(i), False)
                label.Dock = Windows.Forms.DockStyle.Fill
                label.TextAlign = Drawing.ContentAlignment.MiddleLeft
                label.Margin = New Windows.Forms.Padding(0, 6, 12, 6)
                inputs(i).DecimalPlaces = 3
                inputs(i).Dock = Windows.Forms.DockStyle.Fill
                inputs(i).Margin = New Windows.Forms.Padding(0, 4, 0, 4)
                inputs(i).AccessibleName = labels(i)
                fields.Controls.Add(label, 0, i)
                fields.Controls.Add(inputs(i), 1, i)
                ' Diameter and pitch rows are hidden for catalog specs, and the count row is
                ' hidden once the spec already has an expected count.
                If (i < 2 AndAlso Not spec.ManualSpec) OrElse (i = 4 AndAlso spec.ExpectedCount > 0) Then
                    label.Visible = False
                    inputs(i).Visible = False
                End If
            Next
            NominalDiameter.Minimum = 0
            ' Maximum is raised to the spec's value when that is larger, so assigning Value stays
            ' in range. Negative values are clamped to zero.
            NominalDiameter.Maximum = CDec(Math.Max(1000, spec.DiameterMM))
            NominalDiameter.Increment = 0.1D
            NominalDiameter.Value = CDec(Math.Max(0, spec.DiameterMM))
            Pitch.Minimum = 0
            Pitch.Maximum = CDec(Math.Max(100, spec.PitchMM))
            Pitch.Increment = 0.1D
            Pitch.Value = CDec(Math.Max(0, spec.PitchMM))
            NominalDiameter.Enabled = spec.ManualSpec
            Pitch.Enabled = spec.ManualSpec

            Offset.Minimum = 0
            Offset.Maximum = CDec(availableMM)
            Offset.Increment = 0.5D
            ' Incoming values are clamped into 0..availableMM before assignment, so the dialog
            ' opens even when a proposed offset or length exceeds the region.
            Offset.Value = CDec(Math.Max(0, Math.Min(offsetMM, availableMM)))
            Length.Minimum = 0
            Length.Maximum = CDec(availableMM)
            Length.Increment = 0.5D
            Length.Value = CDec(Math.Max(0, Math.Min(lengthMM, availableMM)))
            stationInput.Minimum = 1
            stationInput.Maximum = CDec(Math.Max(100, confirmedCount))
            ' Overrides the three decimal places set in the loop, so the count is a whole number.
            stationInput.DecimalPlaces = 0
            stationInput.Value = CDec(Math.Max(1, confirmedCount))
            stationInput.Enabled = spec.ExpectedCount = 0

            layout.Controls.Add(fields, 0, 3)
            Dim FaceLabel As Windows.Forms.Label = LaTheme.Label("", False)
            FaceLabel.Dock = Windows.Forms.DockStyle.Top
            FaceLabel.Margin = New Windows.Forms.Padding(0, 8, 0, 8)
            layout.Controls.Add(FaceLabel, 0, 4)
            Dim fullLength As LaButton = LaTheme.Button("Use full length", False, "")
            fullLength.Width = 292
            fullLength.Margin = New Windows.Forms.Padding(0, 0, 0, 14)
            fullLength.AccessibleDescription = "Reset the offset and use the full selected cylinder length."
            layout.Controls.Add(fullLength, 0, 5)
            ' Pitch direction is a manual entry option; for a known thread profile it stays locked.
            Dim rightHand As New LaSwitch With {
                .Text = "Right-hand thread (off: left-hand)",
                .AccessibleName = "Right-hand thread (off: left-hand)",
                .Checked = spec.RightHand,
                .Enabled = spec.ManualSpec,
                .Visible = spec.ManualSpec,
                .Dock = Windows.Forms.DockStyle.Top
            }
            layout.Controls.Add(rightHand, 0, 6)

            Dim notice As New LaNotice(True)
            notice.ActionButton.Visible = False
            notice.Visible = False
            layout.Controls.Add(notice, 0, 7)

            Dim buttons As New Windows.Forms.FlowLayoutPanel With {
                .Dock = Windows.Forms.DockStyle.Bottom,
                .AutoSize = True,
                .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
                .FlowDirection = Windows.Forms.FlowDirection.RightToLeft,
                .WrapContents = True,
                .Padding = New Windows.Forms.Padding(18, 12, 18, 12)
            }
            Dim commit As LaButton = LaTheme.Button(If(spec.ManualSpec, "Add to list", "Confirm mapping"), True, "arrow")
            commit.Width = 308
            Dim cancel As LaButton = LaTheme.Button("Cancel", False, "")
            cancel.Width = 146
            cancel.DialogResult = Windows.Forms.DialogResult.Cancel
            buttons.Controls.AddRange({commit, cancel})
            Dialog.Controls.Add(ContentPanel)
            Dialog.Controls.Add(buttons)

            Const limitTolerance As Double = 0.00003
            ' Commit requires positive diameter, pitch and length, offset plus length within
            ' availableMM, and a length of at least one pitch. ThreadLengthFits takes cm, hence
            ' the division by 10.
            Dim IsValid As Func(Of Boolean) =
                Function() As Boolean
                    Dim ready As Boolean = NominalDiameter.Value > 0 AndAlso Pitch.Value > 0
                    Return ready AndAlso Length.Value > 0 AndAlso
                        Offset.Value + Length.Value <= availableMM + limitTolerance AndAlso
                        ThreadLengthFits(CDbl(Length.Value) / 10, CDbl(Pitch.Value) / 10)
                End Function
            ' Runs after every input change. It shrinks Length.Maximum to what remains after the
            ' offset, enables commit only while IsValid holds, and rewrites the message. Example:
            ' availableMM 25 with offset 5 caps the length at 20.
            Dim ChangedCallback As Action =
                Sub()
                    Length.Maximum = CDec(Math.Max(0, availableMM - CDbl(Offset.Value)))
                    Dim ready As Boolean = NominalDiameter.Value > 0 AndAlso Pitch.Value > 0
                    commit.Enabled = IsValid()
                    If Not ready Then
                        FaceLabel.Text = "Enter the nominal diameter and pitch; a pitch is greater than zero and is measured in mm."
                        FaceLabel.ForeColor = LaTheme.Red
                    Else
                        FaceLabel.Text = "Available thread length: " & availableMM.ToString("0.###", Culture) &
                                         " mm · At least one pitch is required. Tolerance: 0.0003 mm"
                        FaceLabel.ForeColor = LaTheme.Amber
                    End If
                    notice.Visible = False
                End Sub
            For Each input As Windows.Forms.NumericUpDown In inputs
                AddHandler input.ValueChanged, Sub() ChangedCallback()
            Next
            ' Offset is set first because its change runs ChangedCallback, which raises
            ' Length.Maximum back to availableMM before Length is set to it. The explicit call
            ' covers the case where neither value changed.
            AddHandler fullLength.Click, Sub()
                                             Offset.Value = 0D
                                             Length.Value = CDec(availableMM)
                                             ChangedCallback()
                                         End Sub
            AddHandler commit.Click,
                Sub()
                    ' Enter reaches this handler through AcceptButton too, so an invalid state
                    ' never closes the dialog and only refreshes the message.
                    If Not IsValid() Then
                        ChangedCallback()
                        Return
                    End If
                    Dialog.DialogResult = Windows.Forms.DialogResult.OK
                    Dialog.Close()
                End Sub
            Dialog.AcceptButton = commit
            Dialog.CancelButton = cancel
            AddHandler Dialog.Shown, Sub() Dialog.Activate()
            ' Limits the message label to the panel width minus the 24-pixel padding on each side,
            ' so long text wraps instead of widening the layout.
            AddHandler ContentPanel.Resize, Sub() FaceLabel.MaximumSize = New Drawing.Size(Math.Max(0, ContentPanel.ClientSize.Width - 48), 0)
            ' The first call sets the message and the commit state before the dialog appears.
            ChangedCallback()
            If Dialog.ShowDialog(owner) <> Windows.Forms.DialogResult.OK Then Return False
            offsetMM = CDbl(Offset.Value)
            lengthMM = CDbl(Length.Value)
            confirmedCount = CInt(stationInput.Value)
            ' Only manual specs take diameter, pitch, kind and handedness from the dialog; catalog
            ' specs keep theirs.
            If spec.ManualSpec Then
                spec.DiameterMM = CDbl(NominalDiameter.Value)
                spec.PitchMM = CDbl(Pitch.Value)
                spec.Internal = internalKind.Checked
                spec.RightHand = rightHand.Checked
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Places a label and a NumericUpDown at fixed pixel positions from y on dlg and returns the
    ''' input. The value is clamped into range first, so minimum 0, maximum 10 and value 12 give 10.
    ''' Anchoring to the top right keeps the input at the form's right edge on resize.
    ''' </summary>
    Private Function NumericField(dlg As Windows.Forms.Form, labelText As String, y As Integer, minimum As Decimal, maximum As Decimal, value As Decimal) As Windows.Forms.NumericUpDown
        Dim label As Windows.Forms.Label = LaTheme.Label(labelText, False)
        label.SetBounds(24, y + 4, 490, 29)
        Dim input As New Windows.Forms.NumericUpDown With {
            .DecimalPlaces = 3,
            .Minimum = minimum,
            .Maximum = maximum,
            .Value = Math.Max(minimum, Math.Min(maximum, value))
        }
        input.SetBounds(574, y, 202, 31)
        input.Anchor = Windows.Forms.AnchorStyles.Top Or Windows.Forms.AnchorStyles.Right
        input.AccessibleName = labelText
        dlg.Controls.AddRange({label, input})
        Return input
    End Function

    ''' <summary>
    ''' Turns the cylindrical faces of a collection into axial runs, then merges runs on the same
    ''' cylinder whose ranges touch or overlap. Nothing for faces gives an empty list. log is
    ''' optional, and label only tags the log lines.
    ''' </summary>
    Private Function CylinderRuns(faces As Object, log As System.Text.StringBuilder, label As String) As List(Of CylinderRun)
        Dim result As New List(Of CylinderRun)
        If faces Is Nothing Then Return result
        ' The face collection is 1-based and accessed late-bound through Object.
        For i As Integer = 1 To faces.Count
            Dim face As Inventor.Face
            Dim cylinder As Inventor.Cylinder
            Dim run As CylinderRun
            ' An exception while reading one face skips only that face, and when a log is given it
            ' records the exception message.
            Try
                face = faces.Item(i)
                If face.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Continue For
                cylinder = CType(face.Geometry, Inventor.Cylinder)
                run = New CylinderRun With {
                    .Base = cylinder.BasePoint.Copy(),
                    .Axis = cylinder.AxisVector.AsVector()
                }
                ' A normalized axis makes the dot and cross products used elsewhere return lengths
                ' in cm.
                run.Axis.Normalize()
                run.Radius = cylinder.Radius
                AxialLimits(face, run)
                run.FaceCount = 1
                ' Faces with no more than 0.00001 cm of axial extent are rejected here.
                Need(run.High - run.Low > 0.00001, "The cylinder face has no measurable axial length.")
                result.Add(run)
                If log IsNot Nothing Then log.AppendLine("ZYLINDER " & label & " | Fläche=" & i.ToString() & " | Ø=" & Fmt(run.Radius * 20) & " mm | Länge=" & Fmt((run.High - run.Low) * 10) & " mm | Achse=" & VectorText(run.Axis) & " | Anfang=" & PointText(PointAlong(run.Base, run.Axis, run.Low)) & " | Ende=" & PointText(PointAlong(run.Base, run.Axis, run.High)))
            Catch ex As Exception
                If log IsNot Nothing Then log.AppendLine("FLÄCHE " & label & " #" & i.ToString() & " nicht auswertbar: " & ex.Message)
            End Try
        Next
        ' Repeats until a full pass finds no pair to merge. After each merge both loops stop and
        ' the scan restarts, because RemoveAt shifts indices and the grown range of i may now
        ' reach runs already passed. Example: runs spanning 0–1 and 1–2.5 cm on one cylinder
        ' become 0–2.5 with FaceCount 2.
        Dim merged As Boolean = True
        While merged
            merged = False
            For i As Integer = 0 To result.Count - 1
                For j As Integer = i + 1 To result.Count - 1
                    If SameCylinder(result(i), result(j)) Then
                        Dim leftB As Inventor.Point = PointAlong(result(j).Base, result(j).Axis, result(j).Low)
                        Dim rightB As Inventor.Point = PointAlong(result(j).Base, result(j).Axis, result(j).High)
                        ' The ends of run j are projected onto the axis of run i from its base
                        ' point, since the two runs may have different bases or opposite axis
                        ' directions. Min and Max put the projections in order.
                        Dim first As Double = result(i).Base.VectorTo(leftB).DotProduct(result(i).Axis)
                        Dim second As Double = result(i).Base.VectorTo(rightB).DotProduct(result(i).Axis)
                        Dim minimum As Double = Math.Min(first, second)
                        Dim maximum As Double = Math.Max(first, second)
                        ' Ranges that overlap, or come within 0.00003 cm of touching, count as one
                        ' contiguous region.
                        If minimum <= result(i).High + 0.00003 AndAlso maximum >= result(i).Low - 0.00003 Then
                            result(i).Low = Math.Min(result(i).Low, minimum)
                            result(i).High = Math.Max(result(i).High, maximum)
                            result(i).FaceCount += result(j).FaceCount
                            result.RemoveAt(j)
                            merged = True
                            Exit For
                        End If
                    End If
                Next
                If merged Then Exit For
            Next
        End While
        Return result
    End Function

End Module
