' Checks whether the threads found in a part can be converted, and works out the numbers that
' conversion needs. PrepareSpec fills a ThreadSpec from the native thread information and rejects
' everything except cylindrical metric M profiles. AddPointCollection, CaptureStartEdges and
' SetExpectedCount then fill its BasePoints and ExpectedCount. For each job, ConfigureProfile
' computes the major and minor radii, and the radial bounds that ThreadJobsConflict compares
' depend on that result, so ConfigureProfile must run first. MarkThreadConflictRows marks
' overlapping jobs in the grid without stopping, while ValidateJobs stops at the first failing
' Need check.
Imports Inventor

Partial Public Module ThreadEngine

    'Appends copies of the points in a native point collection to the spec's BasePoints.
    Private Sub AddPointCollection(
        s As Geometry.ThreadEngine.ThreadSpec,
        points As Object,
        log As System.Text.StringBuilder,
        propertyName As String)

        ' A missing collection is only logged, so the spec keeps whatever BasePoints it already
        ' had.
        If points Is Nothing Then
            log.AppendLine("METADATEN " & s.Name & ": " & propertyName & " liefert Nothing.")
            Exit Sub
        End If

        Dim n As Integer = CInt(points.Count)
        Dim added As New System.Collections.Generic.List(Of Inventor.Point)

        ' The native collection is indexed from 1, so the loop runs from 1 to Count.
        For i As Integer = 1 To n
            Dim p As Object = points.Item(i)
            Need(p IsNot Nothing,
                 s.Name & ": " & propertyName & " contains an empty point.")
            ' The points are gathered in a local list and appended in one step, so BasePoints
            ' receives none of them unless every item passes the check.
            added.Add(DirectCast(p, Inventor.Point).Copy())
        Next

        s.BasePoints.AddRange(added)
        log.AppendLine("METADATEN " & s.Name & ": " & propertyName & " = " &
                       n.ToString() & " Punkte.")
    End Sub

    ''' <summary>
    ''' Builds start points from the circular start edges. Each edge's axial circle centre is
    ''' shifted along the native axis by the confirmed offset and added unless an equal point is
    ''' already present.
    ''' </summary>
    Private Sub CaptureStartEdges(
        s As Geometry.ThreadEngine.ThreadSpec,
        edges As Object,
        log As System.Text.StringBuilder)

        ' Without edges the method returns before logging anything.
        If edges Is Nothing Then
            Exit Sub
        End If

        For i As Integer = 1 To CInt(edges.Count)
            Dim ed As Inventor.Edge = DirectCast(edges.Item(i), Inventor.Edge)
            Dim c As Inventor.Point = AxialCircleCentre(ed, s.NativeAxis)
            ' Edges that AxialCircleCentre does not resolve to a circle centre add no point.
            If c Is Nothing Then
                Continue For
            End If

            c = PointAlong(c, s.NativeAxis, s.NativeOffset)
            If Not s.BasePoints.Exists(Function(p) p.IsEqualTo(c)) Then
                s.BasePoints.Add(c)
            End If
        Next

        ' The logged number is the total in BasePoints, including points added before this call.
        log.AppendLine("METADATEN " & s.Name &
                       ": Ersatz-Startpunkte aus StartEdge und " &
                       "bestätigtem Offset: " &
                       s.BasePoints.Count.ToString())
    End Sub

    ''' <summary>
    ''' Uses the start points as the count of thread locations when there are any. Otherwise it
    ''' counts distinct matching cylinder runs.
    ''' </summary>
    Private Sub SetExpectedCount(
        s As Geometry.ThreadEngine.ThreadSpec,
        runs As System.Collections.Generic.List(Of Geometry.ThreadEngine.CylinderRun),
        log As System.Text.StringBuilder)

        If s.BasePoints.Count > 0 Then
            s.ExpectedCount = s.BasePoints.Count
            Return
        End If

        Dim distinct As New System.Collections.Generic.List(
            Of Geometry.ThreadEngine.CylinderRun)()
        For Each r As Geometry.ThreadEngine.CylinderRun In runs
            ' A run counts if its radius fits the spec and, when a native axis is known, its axis
            ' is parallel to it (|dot| ≥ 0.999999, either direction). It must also not lie within
            ' CylinderAxisToleranceCm of a run already counted. For example, two runs on one axis
            ' plus one run on a parallel axis 3 cm away give a count of 2, and the first run on
            ' each axis is the one kept.
            If DiameterFits(s, r.Radius, False) AndAlso
               (s.NativeAxis Is Nothing OrElse
                Not (Math.Abs(s.NativeAxis.DotProduct(r.Axis)) < 0.999999)) AndAlso
               Not distinct.Exists(
                   Function(q) AxesParallelOffset(q, r) <= CylinderAxisToleranceCm) Then

                distinct.Add(r)
            End If
        Next

        s.ExpectedCount = distinct.Count
        log.AppendLine("METADATEN " & s.Name &
                       ": Stellenzahl aus zugehörigen Zylinderachsen = " &
                       s.ExpectedCount.ToString() & ".")
    End Sub

    Private Sub LogSpec(s As Geometry.ThreadEngine.ThreadSpec, log As Text.StringBuilder)
        ' Depth and offset are held in cm and multiplied by 10 for the mm text. The offset is
        ' printed only when OffsetKnown is set.
        log.AppendLine("METADATEN " & s.Name & " | " & s.Designation & " | Innen=" &
                       s.Internal.ToString() & " | Rechts=" & s.RightHand.ToString() &
                       " | Voll=" & s.NativeFull.ToString() & " | Tiefe=" &
                       Fmt(s.NativeDepth * 10.0) & " mm | Offset=" &
                       If(s.OffsetKnown, Fmt(s.NativeOffset * 10.0) & " mm",
                          "nicht separat vorhanden; native Startpunkte maßgeblich"))
    End Sub

    ''' <summary>
    ''' Reads one late-bound property as text. Any exception is turned into a "nicht lesbar" text
    ''' rather than passed on, and an unknown property name gives "".
    ''' </summary>
    Private Function NativeThreadText(info As Object, propertyName As String) As String
        Try
            Select Case propertyName
                Case "Metric"
                    Return CBool(info.Metric).ToString()
                Case "Designation"
                    Return CStr(info.ThreadDesignation)
                Case "Identifier"
                    Return CStr(info.ThreadTypeIdentifier)
                Case "ThreadType"
                    Return CStr(info.ThreadType)
                Case "Pitch"
                    ' G17 with the invariant culture writes the pitch with all its significant
                    ' digits and a dot, whatever the local culture.
                    Return CDbl(info.Pitch).ToString("G17",
                        System.Globalization.CultureInfo.InvariantCulture)
                Case "Internal"
                    Return CBool(info.Internal).ToString()
            End Select
        Catch ex As Exception
            Return "nicht lesbar: " & ex.Message
        End Try
        Return ""
    End Function

    Private Sub PrepareSpec(
        s As Geometry.ThreadEngine.ThreadSpec,
        info As Object,
        Optional log As System.Text.StringBuilder = Nothing)

        ' The designation and identifier are read before the type checks so that every rejection
        ' message can name them. The log line is written before the checks, so rejected threads
        ' still appear in it.
        Need(info IsNot Nothing, s.Name & ": thread information is missing.")
        s.RawInfo = info
        s.Designation = NativeThreadText(info, "Designation")
        s.TypeIdentifier = NativeThreadText(info, "Identifier")

        If log IsNot Nothing Then
            log.AppendLine("GEWINDETYP " & s.Name & " | Bezeichnung=" & s.Designation &
                           " | Metric=" & NativeThreadText(info, "Metric") &
                           " | Identifier=" & s.TypeIdentifier &
                           " | Tabelle=" & NativeThreadText(info, "ThreadType") &
                           " | Native Steigung=" & NativeThreadText(info, "Pitch") &
                           " | Innen=" & NativeThreadText(info, "Internal"))
        End If

        Need(TypeOf info Is Inventor.StandardThreadInfo,
             s.Name & " (" & s.Designation & "): tapered/special threads are unsupported.")
        Need(CBool(info.Metric),
             s.Name & " (" & s.Designation &
             "): inch threads are not automatically supported; identifier=" &
             s.TypeIdentifier & ".")

        ' Accepts designations such as "M8", "M8x1.25", "M 10,5 x 1" or "M8x1.25-6H". Group 1 is
        ' the nominal diameter, group 2 is the optional pitch, and a trailing tolerance class is
        ' matched but ignored.
        Dim m As System.Text.RegularExpressions.Match =
            System.Text.RegularExpressions.Regex.Match(s.Designation,
                "^\s*M\s*(\d+(?:[.,]\d+)?)\s*(?:[xX×]\s*(\d+(?:[.,]\d+)?))?\s*(?:-\s*\d+[A-Za-z]{1,2})?\s*$")
        Need(m.Success,
             s.Name & " (" & s.Designation &
             "): only cylindrical metric M profiles are supported; designation does not match. Identifier=" &
             s.TypeIdentifier & ".")

        s.DiameterMM = ParseNumber(m.Groups(1).Value)
        ' The pitch always comes from the native information. The designation's pitch, if present,
        ' is only compared with it.
        s.PitchMM = CDbl(info.Pitch)
        Need(s.DiameterMM > 0.0 AndAlso s.PitchMM > 0.0 AndAlso
             Not Double.IsNaN(s.PitchMM) AndAlso Not Double.IsInfinity(s.PitchMM),
             s.Name & ": invalid thread dimensions.")

        If m.Groups(2).Success Then
            Need(Math.Abs(s.PitchMM - ParseNumber(m.Groups(2).Value)) < 0.00001,
                 s.Name & ": native pitch conflicts with the M designation.")
        End If

        s.Internal = CBool(info.Internal)
        s.RightHand = CBool(info.RightHanded)
        ' Supported is set only here, after every check above has passed.
        s.Supported = True
    End Sub

    ''' <summary>
    ''' The length must be at least one pitch (within 1e-7) and positive. For example, a pitch of
    ''' 0.125 rejects a length of 0.1.
    ''' </summary>
    Private Function ThreadLengthFits(length As Double, pitch As Double) As Boolean
        Return pitch > 0.0 AndAlso length >= pitch - 0.0000001 AndAlso length > 0.00001
    End Function

    ''' <summary>
    ''' Only external threads can be oversize. The blank diameter (radius × 20, in mm) must exceed
    ''' the nominal diameter by more than max(0.2, 0.2 × pitch) mm. For M8x1.25 the allowance is
    ''' 0.25, so blanks above 8.25 mm count as oversize.
    ''' </summary>
    Private Function IsOversizeBlank(s As Geometry.ThreadEngine.ThreadSpec, radius As Double) As Boolean
        Return Not s.Internal AndAlso
               radius * 20.0 > s.DiameterMM + Math.Max(0.2, s.PitchMM * 0.2) + 0.00001
    End Function

    ''' <summary>
    ''' Sets MajorRadius, MinorRadius, NeedsCoreFill and ShallowProfile on the job. The conflict
    ''' bounds and ProfileDepthMessage read these values. Clearance is in mm, and dividing it by 20
    ''' turns it into a radius in the same cm unit as DiameterMM / 20.
    ''' </summary>
    Private Sub ConfigureProfile(
        j As Geometry.ThreadEngine.ThreadJob,
        clearance As Double,
        allowShallow As Boolean,
        fullProfile As Boolean)

        Need(j.Pitch > 0.0 AndAlso j.DiameterMM > 0.0 AndAlso j.OriginalRadius > 0.0 AndAlso
             clearance >= 0.0 AndAlso clearance <= 0.5,
             j.Name & ": invalid profile dimensions.")

        Dim depth As Double
        If j.Internal Then
            ' For internal threads, clearance widens the major radius. Unless a full profile is
            ' requested, the minor radius never goes below the existing bore plus clearance, so
            ' the bore is not filled. Example: M8 with pitch 0.125, bore radius 0.34 and clearance
            ' 0.2 gives major 0.41, full minor 0.34234 and minor 0.35.
            j.MajorRadius = j.DiameterMM / 20.0 + clearance / 20.0
            Dim fullMinor As Double = j.MajorRadius - 0.541265877365 * j.Pitch
            j.MinorRadius = If(fullProfile, fullMinor,
                               Math.Max(fullMinor, j.OriginalRadius + clearance / 20.0))
        Else
            ' For external threads, the major radius is capped by the existing blank and then
            ' reduced by clearance. Example: nominal radius 0.4, original 0.4, clearance 0.2 and
            ' pitch 0.125 give major 0.39 and minor about 0.3133.
            j.MajorRadius = Math.Min(j.DiameterMM / 20.0, j.OriginalRadius) - clearance / 20.0
            j.MinorRadius = j.MajorRadius - 0.613434661014 * j.Pitch
        End If

        ' A core fill is needed only when a full internal profile reaches below the existing bore.
        ' For example, a bore radius of 0.36 against a full minor of 0.34234 needs one.
        j.NeedsCoreFill = j.Internal AndAlso fullProfile AndAlso
                          j.OriginalRadius > j.MinorRadius + 0.000001
        depth = j.MajorRadius - j.MinorRadius

        ' The depth must be at least max(1e-5, 1 % of pitch). An internal bore larger than the
        ' major radius makes the depth negative and fails here.
        Need(depth >= Math.Max(0.00001, j.Pitch * 0.01),
             j.Name & ": bore too large or profile depth nearly zero. A cut cannot add material; reduce the bore in the original.")
        Need(j.MinorRadius > 0.0, j.Name & ": invalid minor diameter.")
        ' The profile must lie inside existing material. For internal threads without a full
        ' profile, the bore may not exceed the minor radius. For external threads, the blank must
        ' reach the major radius.
        Need(If(j.Internal,
                fullProfile OrElse j.OriginalRadius <= j.MinorRadius + 0.000001,
                j.OriginalRadius >= j.MajorRadius - 0.000001),
             j.Name & ": this clearance requires material build-up; material removal is supported.")

        ' A profile shallower than 30 % of the pitch is flagged and rejected unless allowShallow
        ' is set. The flag stays on the job for later use.
        j.ShallowProfile = depth < j.Pitch * 0.3 - 0.0000001
        Need(Not j.ShallowProfile OrElse allowShallow,
             ProfileDepthMessage(j) & vbCrLf &
             "Enable 'Allow shallow print profile' or reduce the bore in the original.")
    End Sub

    Private Function ProfileDepthMessage(j As Geometry.ThreadEngine.ThreadJob) As String
        Return j.Name & " (" & j.Designation & "): radiale Profiltiefe " &
               Fmt((j.MajorRadius - j.MinorRadius) * 10.0) & " mm; Kern-Ø " &
               Fmt(j.MinorRadius * 20.0) & " mm; Außen-Ø " &
               Fmt(j.MajorRadius * 20.0) & " mm; glatte Spitze ~" &
               Fmt(CrestFlatFraction(j) * 100.0) & " % der Steigung." &
               If(j.NeedsCoreFill, " Kernaufbau nur in der Druckkopie erforderlich.", "")
    End Function

    ''' <summary>
    ''' Estimates the flat crest width as a fraction of the pitch. The flank width is a base of
    ''' pitch/8 (internal) or pitch/6 (external) plus 2 × depth / √3, and the result is clamped to
    ''' 0..1. Example: external, pitch 0.125, depth 0.0767 gives about 12.5 %.
    ''' </summary>
    Private Function CrestFlatFraction(j As Geometry.ThreadEngine.ThreadJob) As Double
        Dim flankWidth As Double = If(j.Internal, j.Pitch / 8.0, j.Pitch / 6.0) +
                                   2.0 * (j.MajorRadius - j.MinorRadius) / Math.Sqrt(3.0)
        Return Math.Max(0.0, Math.Min(1.0, 1.0 - flankWidth / j.Pitch))
    End Function

    Private Function ThreadRangesOverlap(aLow As Double, aHigh As Double,
                                         bLow As Double, bHigh As Double,
                                         tolerance As Double) As Boolean
        ' The overlap length must exceed the tolerance, so ranges that only touch, such as [0,1]
        ' and [1,2], do not overlap.
        Return Math.Min(aHigh, bHigh) - Math.Max(aLow, bLow) > tolerance
    End Function

    Private Function ThreadRadialLow(j As Geometry.ThreadEngine.ThreadJob) As Double
        ' This is the lower radial bound of the material the job touches. Internal threads get an
        ' extra margin of min(0.002, 2 % of pitch) below the minor radius, and the result is never
        ' below the original radius's minimum or zero.
        Return Math.Max(0.0, Math.Min(j.OriginalRadius,
                        j.MinorRadius - If(j.Internal, Math.Min(0.002, j.Pitch * 0.02), 0.0)))
    End Function

    Private Function ThreadRadialHigh(j As Geometry.ThreadEngine.ThreadJob) As Double
        ' This is the upper radial bound. It covers the original surface (raised slightly when a
        ' core fill is needed) and the major radius, plus the same margin for external threads.
        Return Math.Max(j.OriginalRadius + If(j.NeedsCoreFill, Math.Min(0.0001, j.Pitch * 0.001), 0.0),
                        j.MajorRadius + If(j.Internal, 0.0, Math.Min(0.002, j.Pitch * 0.02)))
    End Function

    Private Function ThreadJobsConflict(
        first As Geometry.ThreadEngine.ThreadJob,
        second As Geometry.ThreadEngine.ThreadJob) As Boolean

        ' Only jobs whose axes are parallel or antiparallel (|dot| > 0.999999) can conflict.
        If Math.Abs(first.Axis.DotProduct(second.Axis)) <= 0.999999 Then
            Return False
        ElseIf first.Origin.VectorTo(second.Origin).CrossProduct(second.Axis).Length >= 0.00001 Then
            Return False
        Else
            Dim startOffset As Double = first.Origin.VectorTo(second.Origin).DotProduct(first.Axis)
            ' The second job's start and end are projected onto the first axis. Multiplying by the
            ' dot product lets an opposite-facing axis project backwards. The first job spans 0 to
            ' Length along its own axis.
            Dim endOffset As Double = startOffset + second.Length * first.Axis.DotProduct(second.Axis)
            If Not ThreadRangesOverlap(0.0, first.Length,
                                       Math.Min(startOffset, endOffset),
                                       Math.Max(startOffset, endOffset), 0.00001) Then
                Return False
            Else
                Return ThreadRangesOverlap(ThreadRadialLow(first), ThreadRadialHigh(first),
                                           ThreadRadialLow(second), ThreadRadialHigh(second),
                                           0.0000001)
            End If
        End If
    End Function

    Private Function ThreadConflictText(
        first As Geometry.ThreadEngine.ThreadJob,
        second As Geometry.ThreadEngine.ThreadJob) As String

        Return "Gewindebereiche überschneiden sich: " & first.Name & " (" & first.Designation &
               ") / " & second.Name & " (" & second.Designation & ")." & vbCrLf &
               "Axialer Bereich UND radialer Bearbeitungsbereich überschneiden sich. Gewindelänge oder Zuordnung prüfen; alternativ eines der Gewinde abwählen."
    End Function

    ''' <summary>
    ''' Starts within 0.00003 of the available length, or beyond it, give 0, and negative starts
    ''' also give 0. Example: with 1.0 available, 0.99998 gives 0, -0.1 gives 0 and 0.4 gives 0.4.
    ''' </summary>
    Private Function ManualOffsetAtStart(nativeStart As Double, available As Double) As Double
        If nativeStart >= available - 0.00003 Then
            Return 0.0
        Else
            Return Math.Max(0.0, nativeStart)
        End If
    End Function

    Private Function InternalDiameterFits(nominalMM As Double, pitchMM As Double,
                                          actualMM As Double) As Boolean
        ' The actual diameter may be up to two pitches below nominal and up to 0.02 above it. For
        ' M8x1.25 that is 5.5 to 8.02.
        Return actualMM >= nominalMM - 2.0 * pitchMM - 0.00001 AndAlso
               actualMM <= nominalMM + 0.02
    End Function

    ''' <summary>
    ''' Marks grid rows whose jobs overlap and returns their indices in order of first conflict. The
    ''' grid row index is taken to equal the index in specs.
    ''' </summary>
    Private Function MarkThreadConflictRows(
        table As System.Windows.Forms.DataGridView,
        specs As System.Collections.Generic.List(Of Geometry.ThreadEngine.ThreadSpec),
        runs As System.Collections.Generic.List(Of Geometry.ThreadEngine.CylinderRun),
        through As Boolean,
        clearance As Double,
        allowShallow As Boolean,
        fullProfile As Boolean) As System.Collections.Generic.List(Of Integer)

        Dim jobs As New System.Collections.Generic.List(Of Geometry.ThreadEngine.ThreadJob)
        Dim jobRows As New System.Collections.Generic.List(Of Integer)
        Dim conflictRows As New System.Collections.Generic.List(Of Integer)

        For row As Integer = 0 To specs.Count - 1
            Dim spec As Geometry.ThreadEngine.ThreadSpec = specs(row)
            If spec.SelectedForConversion AndAlso spec.Supported AndAlso MappingComplete(spec) Then
                For Each job As Geometry.ThreadEngine.ThreadJob In spec.Jobs
                    ' Unlike ValidateJobs, a job whose mode setup or profile setup throws is
                    ' simply left out of the conflict check here.
                    Try
                        Dim modeJob As Geometry.ThreadEngine.ThreadJob =
                            JobForMode(spec, job, runs, through)
                        ' The profile must be configured before the conflict test, because the
                        ' radial bounds read the radii set here.
                        ConfigureProfile(modeJob, clearance, allowShallow, fullProfile)
                        jobs.Add(modeJob)
                        jobRows.Add(row)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Next

        ' Each unordered pair of jobs is tested once.
        For i As Integer = 0 To jobs.Count - 2
            For k As Integer = i + 1 To jobs.Count - 1
                If ThreadJobsConflict(jobs(i), jobs(k)) Then
                    Dim conflict As String = ThreadConflictText(jobs(i), jobs(k))
                    For Each rowIndex As Integer In New Integer() {jobRows(i), jobRows(k)}
                        Dim gridRow As System.Windows.Forms.DataGridViewRow = table.Rows(rowIndex)
                        ' A row is restyled only on its first conflict, but the text of every
                        ' conflict is appended to its tooltip and error text.
                        If Not conflictRows.Contains(rowIndex) Then
                            conflictRows.Add(rowIndex)
                            gridRow.Cells("c6").Value = "Conflict"
                            gridRow.Cells("c2").Tag = "Bearbeitungsbereich prüfen"
                            gridRow.DefaultCellStyle.BackColor = Geometry.ThreadEngine.LaTheme.Soft
                        End If
                        gridRow.Cells("c6").ToolTipText &= vbCrLf & conflict
                        gridRow.ErrorText &= If(gridRow.ErrorText = "", "", vbCrLf) & conflict
                    Next
                End If
            Next
        Next

        Return conflictRows
    End Function

    ''' <summary>
    ''' Builds the final job list and stops at the first failed Need check, in this order:
    ''' selection, support, mapping count, profile, length, face match, then conflict with jobs
    ''' accepted earlier.
    ''' </summary>
    Private Function ValidateJobs(
        doc As Inventor.PartDocument,
        specs As System.Collections.Generic.List(Of Geometry.ThreadEngine.ThreadSpec),
        clearance As Double,
        Optional through As Boolean = False,
        Optional allowShallow As Boolean = False,
        Optional fullProfile As Boolean = False) As System.Collections.Generic.List(Of Geometry.ThreadEngine.ThreadJob)

        Dim jobs As New System.Collections.Generic.List(Of Geometry.ThreadEngine.ThreadJob)
        Need(specs.Exists(Function(s) s.SelectedForConversion),
             "Select at least one thread or add a manual thread.")

        ' Cylinder runs are collected from the faces of the document's first surface body only.
        Dim runs As System.Collections.Generic.List(Of Geometry.ThreadEngine.CylinderRun) =
            CylinderRuns(doc.ComponentDefinition.SurfaceBodies(1).Faces, Nothing, "Druckkopie")

        For Each spec As Geometry.ThreadEngine.ThreadSpec In specs
            If spec.SelectedForConversion Then
                Need(spec.Supported,
                     If(spec.ErrorText <> "", spec.ErrorText, spec.Name & ": unsupported thread type."))
                ' The number of mapped jobs must equal ExpectedCount exactly. When an ErrorText is
                ' stored, it is shown instead of the count message.
                Need(spec.ExpectedCount > 0 AndAlso spec.Jobs.Count = spec.ExpectedCount,
                     If(spec.ErrorText = "",
                        spec.Name & ": mapping incomplete. Expected=" & spec.ExpectedCount.ToString() &
                        ", mapped=" & spec.Jobs.Count.ToString(),
                        spec.ErrorText))

                For Each job As Geometry.ThreadEngine.ThreadJob In spec.Jobs
                    Dim modeJob As Geometry.ThreadEngine.ThreadJob = JobForMode(spec, job, runs, through)
                    ConfigureProfile(modeJob, clearance, allowShallow, fullProfile)
                    ' The length must fit the pitch and must not exceed the available face length
                    ' by more than 1e-5.
                    Need(ThreadLengthFits(modeJob.Length, modeJob.Pitch) AndAlso
                         modeJob.Length <= modeJob.AvailableLength + 0.00001,
                         modeJob.Name & ": length is outside the selected face.")
                    Need(FaceMatchesJob(runs, modeJob),
                         modeJob.Name & ": thread location does not match the print copy unambiguously.")
                    ' Each job is compared only with jobs accepted before it, so every pair is
                    ' checked once.
                    For Each other As Geometry.ThreadEngine.ThreadJob In jobs
                        Need(Not ThreadJobsConflict(other, modeJob), ThreadConflictText(other, modeJob))
                    Next
                    jobs.Add(modeJob)
                Next
            End If
        Next

        Need(jobs.Count > 0, "No selected thread location is mapped. Check the selection.")
        Return jobs
    End Function

    ''' <summary>
    ''' Four health states get fixed texts, and any other state is shown by its enum name.
    ''' </summary>
    Private Function HealthDescription(health As Inventor.HealthStatusEnum) As String
        Select Case health
            Case Inventor.HealthStatusEnum.kDriverLostHealth
                Return "Reference missing"
            Case Inventor.HealthStatusEnum.kOutOfDateHealth
                Return "nicht aktuell"
            Case Inventor.HealthStatusEnum.kBeyondStopNodeHealth
                Return "hinter der Bauteilende-Markierung"
            Case Inventor.HealthStatusEnum.kUnknownHealth
                Return "Status unbekannt"
            Case Else
                Return health.ToString()
        End Select
    End Function

End Module
