' Matches cylindrical regions of a part body to native thread definitions, turns them into thread
' jobs, and builds a solid ring for full-profile bores. ReadJobs tries each native start point
' through MatchingJobs and JobForRun, which rely on each CylinderRun's Low/High as filled by
' AxialLimits. JobForMode can widen a job over adjoining fitting runs when the external policy
' allows it, and FaceMatchesJob or ContinuousSpanMatches rechecks a job against runs.
' BuildCoreFill uses CoreFaces and, for curved bore rims, a healed helper document. Lengths and
' radii are in cm and spec diameters and pitches in mm, with shared tolerances of 0.00001 cm for
' radius, 0.00003 cm for position and 0.999999 for parallel axes.
Imports Inventor

Partial Public Module ThreadEngine
    ''' <summary>
    ''' Sets run.Low and run.High to the least and greatest positions of the face boundary along
    ''' run.Axis, measured from run.Base. These are distances only for a unit-length axis. Rim
    ''' circles and arcs square to the axis give one value each, their centre. Every other edge is
    ''' sampled, and earlier limits are overwritten.
    ''' </summary>
    Private Sub AxialLimits(ByVal face As Face, ByVal run As CylinderRun)
        Dim values As New List(Of Double)()
        For Each e As Edge In face.Edges
            ' A rim circle lies in a plane across the axis, so its centre alone fixes its axial
            ' position. Tilted circles return Nothing and are sampled instead.
            Dim centre = AxialCircleCentre(e, run.Axis)
            If centre IsNot Nothing Then
                values.Add(run.Base.VectorTo(centre).DotProduct(run.Axis))
            Else
                Dim evaluator = e.Evaluator
                Dim tMin As Double = 0.0R
                Dim tMax As Double = 0.0R
                Dim count As Integer = 0
                ' Starts empty; GetStrokes fills it with count points stored as flat x, y, z
                ' triples.
                Dim strokes(-1) As Double
                ' Records which evaluator call was running so the rethrown exception names it
                ' along with the edge's curve type.
                Dim operation As String = "CurveEvaluator.GetParamExtents"

                Try
                    evaluator.GetParamExtents(tMin, tMax)
                    operation = "CurveEvaluator.GetStrokes"
                    evaluator.GetStrokes(tMin, tMax, 0.00001R, count, strokes)
                Catch ex As System.Exception
                    Throw New InvalidOperationException(
                        operation & " | Boundary type=" &
                        e.GeometryType.ToString() & ": " &
                        ex.Message, ex)
                End Try

                ' Guards the indexing below: each sample reads three consecutive entries, so the
                ' array needs at least 3 * count.
                Need(
                    strokes IsNot Nothing AndAlso
                    count > 0 AndAlso
                    strokes.Length >= 3 * count,
                    "The boundary curve could not be sampled.")

                For sample As Integer = 0 To count - 1
                    ' Dot product of (sample − Base) with Axis written out, the same projection
                    ' the circle branch gets from VectorTo and DotProduct.
                    Dim projection =
                        (strokes(3 * sample) - run.Base.X) * run.Axis.X +
                        (strokes(3 * sample + 1) - run.Base.Y) * run.Axis.Y +
                        (strokes(3 * sample + 2) - run.Base.Z) * run.Axis.Z

                    Need(
                        Not Double.IsNaN(projection) AndAlso
                        Not Double.IsInfinity(projection),
                        "The boundary curve has invalid coordinates.")

                    values.Add(projection)
                Next
            End If
        Next

        ' A face bounded by a single rim circle yields only one value and fails here.
        Need(values.Count >= 2, "The cylinder face has no axial limits.")
        ' Sorting and taking both ends gives min and max, e.g. values {1.2, -0.3, 0.8} give Low =
        ' -0.3 and High = 1.2.
        values.Sort()
        run.Low = values(0)
        run.High = values(values.Count - 1)
    End Sub
    ''' <summary>
    ''' Math.Abs ignores the sign of the normal, so either orientation counts. The 0.999999 limit
    ''' allows roughly 0.08 degrees of tilt.
    ''' </summary>
    Private Function AxialCircleCentre(ByVal edge As Edge, ByVal axis As Vector) As Point
        If edge.GeometryType = CurveTypeEnum.kCircleCurve Then
            Dim circle = CType(edge.Geometry, Circle)
            If Math.Abs(circle.Normal.AsVector().DotProduct(axis)) > 0.999999R Then Return circle.Center.Copy()
        ElseIf edge.GeometryType = CurveTypeEnum.kCircularArcCurve Then
            Dim arc = CType(edge.Geometry, Arc3d)
            If Math.Abs(arc.Normal.AsVector().DotProduct(axis)) > 0.999999R Then Return arc.Center.Copy()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Requires radii within 0.00001 cm, parallel axes in either direction, and b.Base on a's axis
    ''' line. For a unit a.Axis, the cross-product length is the perpendicular offset, so the bases
    ''' may sit anywhere along the line.
    ''' </summary>
    Private Function SameCylinder(ByVal a As CylinderRun, ByVal b As CylinderRun) As Boolean
        Return Math.Abs(a.Radius - b.Radius) < 0.00001R _
            AndAlso Math.Abs(a.Axis.DotProduct(b.Axis)) > 0.999999R _
            AndAlso a.Base.VectorTo(b.Base).CrossProduct(a.Axis).Length < 0.00001R
    End Function
    ''' <summary>
    ''' Distance in cm between the axis lines of two parallel runs, whatever their radii. Axes that
    ''' are not parallel never share a line and give PositiveInfinity.
    ''' </summary>
    Private Function AxesParallelOffset(ByVal a As CylinderRun, ByVal b As CylinderRun) As Double
        If Math.Abs(a.Axis.DotProduct(b.Axis)) <= 0.999999R Then Return Double.PositiveInfinity
        ' The cross-product length is |offset| times the sine of the angle, which is the
        ' perpendicular distance when a.Axis has unit length.
        Return a.Base.VectorTo(b.Base).CrossProduct(a.Axis).Length
    End Function
    ''' <summary>
    ''' The axis-line tolerance SameCylinder uses.
    ''' </summary>
    Private Const CylinderAxisToleranceCm As Double = 0.00001R
    ''' <summary>
    ''' Works on copies so TranslateBy and ScaleBy leave the caller's origin and axis unchanged. The
    ''' result is origin + distance × axis, so a negative distance goes backwards, and distance is
    ''' in cm only for a unit axis.
    ''' </summary>
    Private Function PointAlong(ByVal origin As Point, ByVal axis As Vector, ByVal distance As Double) As Point
        Dim p = origin.Copy()
        Dim offset = axis.Copy()
        offset.ScaleBy(distance)
        p.TranslateBy(offset)
        Return p
    End Function
    ''' <summary>
    ''' Coordinates are held in cm and multiplied by 10 for display, so (0.3, 0, 1.25) prints as 3,
    ''' 0 and 12.5 mm.
    ''' </summary>
    Private Function PointText(ByVal p As Point) As String
        Return "(" & Fmt(p.X * 10.0R) & "; " & Fmt(p.Y * 10.0R) &
               "; " & Fmt(p.Z * 10.0R) & ") mm"
    End Function
    Private Function VectorText(ByVal v As Vector) As String
        Return "(" & Fmt(v.X) & "; " & Fmt(v.Y) & "; " & Fmt(v.Z) & ")"
    End Function
    ''' <summary>
    ''' radius × 20 turns a cm radius into a mm diameter. External tolerance is max(0.2, 0.2 ×
    ''' pitch), so M6x1 accepts 5.8–6.2 mm. With linkedExternal it also accepts oversize up to
    ''' diameter + max(tolerance, pitch), i.e. 7 mm for M6x1. Internal threads are delegated.
    ''' </summary>
    Private Function DiameterFits(
        ByVal s As ThreadSpec,
        ByVal radius As Double,
        Optional ByVal linkedExternal As Boolean = False) As Boolean
        If s.Internal Then Return InternalDiameterFits(s.DiameterMM, s.PitchMM, radius * 20.0R)
        Dim tolerance = Math.Max(0.2R, s.PitchMM * 0.2R)
        Return Math.Abs(radius * 20.0R - s.DiameterMM) <= tolerance OrElse
               (linkedExternal AndAlso radius * 20.0R > s.DiameterMM AndAlso
                radius * 20.0R <= s.DiameterMM + Math.Max(tolerance, s.PitchMM) + 0.00001R)
    End Function

    Private Function JobForMode(
        ByVal s As ThreadSpec,
        ByVal captured As ThreadJob,
        ByVal runs As List(Of CylinderRun),
        ByVal through As Boolean) As ThreadJob
        ' Field-by-field copy with Origin and Axis copied, so moving selected.Origin never alters
        ' captured. ContinuousSpan is not taken from captured and is set only by the widening
        ' below.
        Dim selected As New ThreadJob()
        selected.Name = captured.Name
        selected.Designation = captured.Designation
        selected.DiameterMM = captured.DiameterMM
        selected.Origin = captured.Origin.Copy()
        selected.Axis = captured.Axis.Copy()
        selected.Internal = captured.Internal
        selected.RightHand = captured.RightHand
        selected.Pitch = captured.Pitch
        selected.Length = captured.Length
        selected.AvailableLength = captured.AvailableLength
        selected.OriginalRadius = captured.OriginalRadius
        selected.Assignment = captured.Assignment
        selected.LinkedOversize = captured.LinkedOversize
        selected.ManualMapping = captured.ManualMapping

        ' When the policy declines, the job keeps its captured extent.
        If Not ShouldExtendFullThread(
            through, s.NativeFull,
            captured.ManualMapping, captured.LinkedOversize) Then
            Return selected
        End If

        ' low and high are positions along captured.Axis from captured.Origin, starting as the
        ' captured span [0, Length]. radius collects the largest radius among absorbed runs.
        Dim low = 0.0R
        Dim high = captured.Length
        Dim radius = captured.OriginalRadius
        Dim changed = True

        ' Passes repeat until nothing grows, so a run reachable only through another run is
        ' absorbed whatever its list order. For example, captured [0, 1], A [0.8, 1.6] and B
        ' listed before A at [1.6, 2.4] give [0, 2.4] on the second pass.
        Do While changed
            changed = False
            For Each run As CylinderRun In runs
                If RunFitsThread(run, selected) Then
                    ' Both run ends are projected onto the captured axis; min and max follow
                    ' because run.Axis may point the opposite way.
                    Dim lowProjection =
                        captured.Origin.VectorTo(
                            PointAlong(run.Base, run.Axis, run.Low)
                        ).DotProduct(captured.Axis)
                    Dim highProjection =
                        captured.Origin.VectorTo(
                            PointAlong(run.Base, run.Axis, run.High)
                        ).DotProduct(captured.Axis)
                    Dim runLow = Math.Min(lowProjection, highProjection)
                    Dim runHigh = Math.Max(lowProjection, highProjection)
                    ' Runs separated from the current span by more than 0.00003 cm are skipped and
                    ' do not contribute to radius.
                    If runLow > high + 0.00003R OrElse runHigh < low - 0.00003R Then Continue For
                    If runLow < low OrElse runHigh > high Then
                        low = Math.Min(low, runLow)
                        high = Math.Max(high, runHigh)
                        changed = True
                    End If
                    ' Any overlapping fitting run raises radius, including one lying fully inside
                    ' the span.
                    radius = Math.Max(radius, run.Radius)
                End If
            Next
        Loop

        ' The job changes only when the span grew or the radius moved. Because low ≤ 0, a span
        ' widened to [-0.5, 1.2] moves Origin 0.5 cm back and gives Length 1.7.
        If low < -0.00003R OrElse high > captured.Length + 0.00003R OrElse
           Math.Abs(radius - captured.OriginalRadius) > 0.00001R Then
            selected.Origin = PointAlong(captured.Origin, captured.Axis, low)
            selected.Length = high - low
            selected.AvailableLength = selected.Length
            selected.OriginalRadius = radius
            selected.ContinuousSpan = True
            selected.Assignment &= "; durchgehend über passende Abschnitte"
        End If
        Return selected
    End Function

    ''' <summary>
    ''' Finds ThreadExtentPolicy at runtime by its assembly-qualified name and calls its public
    ''' static ShouldExtend with the four flags in this order, converting the result with CBool. A
    ''' missing type or method fails through Need, and the lookup repeats on every call.
    ''' </summary>
    Private Function ShouldExtendFullThread(
        ByVal extensionRequested As Boolean,
        ByVal nativeFullDepth As Boolean,
        ByVal manualMapping As Boolean,
        ByVal linkedOversize As Boolean) As Boolean
        Dim type = System.Type.GetType(
            "PrintThread.AddIn.ThreadExtentPolicy, PrintThread.AddIn", False)
        Need(type IsNot Nothing, "3D Print Thread thread-extent policy is unavailable.")
        Dim method = type.GetMethod("ShouldExtend",
            Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
        Need(method IsNot Nothing, "3D Print Thread thread-extent policy is incomplete.")
        Return CBool(method.Invoke(Nothing,
            {extensionRequested, nativeFullDepth, manualMapping, linkedOversize}))
    End Function

    ''' <summary>
    ''' Checks that axes are parallel and the job origin lies within 0.00003 cm of the run's axis
    ''' line. j.Pitch is in cm: × 10 gives mm for the internal check, and × 2 equals 0.2 × pitch in
    ''' mm, matching DiameterFits but without the oversize allowance; pitch 0.15 cm allows 0.3 mm.
    ''' </summary>
    Private Function RunFitsThread(ByVal run As CylinderRun, ByVal j As ThreadJob) As Boolean
        If Math.Abs(run.Axis.DotProduct(j.Axis)) < 0.999999R Then Return False
        If run.Base.VectorTo(j.Origin).CrossProduct(j.Axis).Length > 0.00003R Then Return False
        If j.Internal Then Return InternalDiameterFits(j.DiameterMM, j.Pitch * 10.0R, run.Radius * 20.0R)
        Return Math.Abs(run.Radius * 20.0R - j.DiameterMM) <= Math.Max(0.2R, j.Pitch * 2.0R)
    End Function

    Private Function ContinuousSpanMatches(
        ByVal runs As List(Of CylinderRun),
        ByVal j As ThreadJob) As Boolean
        ' reached is the furthest axial position covered so far by a chain of runs starting at the
        ' job origin.
        Dim reached = 0.0R
        Dim foundThread = False
        Dim changed = True
        Do While changed
            changed = False
            For Each run As CylinderRun In runs
                If Not RunFitsThread(run, j) Then Continue For
                ' Internal jobs without core fill count only runs no wider than the minor radius,
                ' and external jobs only runs at least the major radius. Runs that merely pass the
                ' diameter tolerance are ignored otherwise.
                If j.Internal AndAlso Not j.NeedsCoreFill AndAlso
                   run.Radius > j.MinorRadius + 0.000001R Then Continue For
                If Not j.Internal AndAlso run.Radius < j.MajorRadius - 0.000001R Then Continue For
                Dim low = j.Origin.VectorTo(
                    PointAlong(run.Base, run.Axis, run.Low)).DotProduct(j.Axis)
                Dim high = j.Origin.VectorTo(
                    PointAlong(run.Base, run.Axis, run.High)).DotProduct(j.Axis)
                Dim runLow = Math.Min(low, high)
                Dim runHigh = Math.Max(low, high)
                ' A run joins the chain if it starts no later than reached and ends at or after
                ' the origin. For Length 1.0, runs [-0.1, 0.6] and [0.6, 1.0] reach 1.0, but a gap
                ' at 0.6–0.7 leaves reached at 0.6.
                If runLow > reached + 0.00003R OrElse runHigh < -0.00003R Then Continue For
                foundThread = True
                If runHigh > reached Then
                    reached = runHigh
                    changed = True
                End If
            Next
        Loop

        ' foundThread stops a job of near-zero length from passing with no run at all.
        Return foundThread AndAlso reached >= j.Length - 0.00003R
    End Function

    ''' <summary>
    ''' Builds a job for one run starting at nativePoint along axis, or returns Nothing when
    ''' diameter, direction, position or length do not fit. number is only used in the provisional
    ''' name.
    ''' </summary>
    Private Function JobForRun(
        ByVal s As ThreadSpec,
        ByVal run As CylinderRun,
        ByVal nativePoint As Point,
        ByVal axis As Vector,
        ByVal number As Integer,
        Optional ByVal linkedExternal As Boolean = False) As ThreadJob
        If Not DiameterFits(s, run.Radius, linkedExternal) Then Return Nothing
        If Math.Abs(run.Axis.DotProduct(axis)) < 0.999999R Then Return Nothing
        ' nativePoint is accepted either on the run's axis line or on its surface, each within
        ' 0.00003 cm. With radius 0.25, a point 0.4 off the axis is rejected.
        Dim normalDistance = run.Base.VectorTo(nativePoint).CrossProduct(axis).Length
        If normalDistance > 0.00003R AndAlso
           Math.Abs(normalDistance - run.Radius) > 0.00003R Then Return Nothing

        ' start is nativePoint projected onto the run's axis line; all later positions are
        ' measured from it along axis.
        Dim start = PointAlong(run.Base, run.Axis,
            run.Base.VectorTo(nativePoint).DotProduct(run.Axis))
        Dim low = start.VectorTo(PointAlong(run.Base, run.Axis,
            run.Low)).DotProduct(axis)
        Dim high = start.VectorTo(PointAlong(run.Base, run.Axis,
            run.High)).DotProduct(axis)
        Dim runLow = Math.Min(low, high)
        Dim runHigh = Math.Max(low, high)
        ' A run lying wholly behind start in the axis direction gives no job.
        If runHigh <= 0.00003R Then Return Nothing
        ' The thread begins at start, or later if the run begins later, and ends at the run end or
        ' NativeDepth. Run [-0.2, 1.5] with depth 1.0 gives Length 1.0 and AvailableLength 1.5.
        ' Run [0.3, 0.8] moves Origin 0.3 forward and gives Length 0.5.
        Dim threadStart = Math.Max(0.0R, runLow)
        Dim threadEnd = If(s.NativeFull, runHigh, Math.Min(runHigh, s.NativeDepth))
        ' PitchMM / 10 converts to cm, the unit of the Pitch field.
        If Not ThreadLengthFits(threadEnd - threadStart, s.PitchMM / 10.0R) Then Return Nothing

        Dim j As New ThreadJob()
        j.Name = s.Name & " #" & number.ToString()
        j.Designation = s.Designation
        j.DiameterMM = s.DiameterMM
        j.Origin = PointAlong(start, axis, threadStart)
        j.Axis = axis.Copy()
        j.Internal = s.Internal
        j.RightHand = s.RightHand
        j.Pitch = s.PitchMM / 10.0R
        j.Length = threadEnd - threadStart
        j.AvailableLength = runHigh - threadStart
        j.OriginalRadius = run.Radius
        j.Assignment = "Automatisch"
        ' Only feature-run searches pass linkedExternal, so an oversize blank is flagged only
        ' there.
        j.LinkedOversize = linkedExternal AndAlso IsOversizeBlank(s, run.Radius)
        If j.LinkedOversize Then j.Assignment &= "; verknüpftes Rohmaß Ø" & Fmt(run.Radius * 20.0R) & " mm auf M" & Fmt(s.DiameterMM) & " reduzieren; Bereich am Feature begrenzt"
        If run.FaceCount > 1 Then j.Assignment &= "; " & run.FaceCount.ToString() & " Teilflächen"
        ' Notes that the job was shortened against the native feature: start moved forward or end
        ' before NativeDepth.
        If threadStart > 0.00003R OrElse (Not s.NativeFull AndAlso threadEnd < s.NativeDepth - 0.00003R) Then j.Assignment &= "; auf aktuellen Zylinder begrenzt"
        Return j
    End Function

    Private Sub ReadJobs(
        ByVal s As ThreadSpec,
        ByVal featureRuns As List(Of CylinderRun),
        ByVal bodyRuns As List(Of CylinderRun),
        ByVal log As System.Text.StringBuilder)
        Need(s.NativeAxis IsNot Nothing,
             s.Name & ": native thread direction is missing. Map the face and start edge.")
        Need(s.BasePoints.Count > 0,
             s.Name & ": native thread start points are missing. Map the face and start edge.")
        Need(s.NativeFull OrElse s.NativeDepth > 0.0R,
             s.Name & ": thread depth is missing. Confirm it during mapping.")

        ' Each native start point must resolve to exactly one region, tried in order: feature runs
        ' forward, body runs forward, reversed direction, lost-hole recovery.
        For start = 0 To s.BasePoints.Count - 1
            Dim point = s.BasePoints(start)
            log.AppendLine("START " & s.Name & " #" &
                           (start + 1).ToString() & " | " &
                           PointText(point) & " | Richtung=" &
                           VectorText(s.NativeAxis))
            ' Feature runs allow linked oversize blanks; the body fallback does not, and its use
            ' is logged.
            Dim matching = MatchingJobs(s, featureRuns, point,
                                        s.NativeAxis, start + 1, False, True)
            If matching.Count = 0 Then
                matching = MatchingJobs(s, bodyRuns, point,
                                        s.NativeAxis, start + 1, False, False)
                If matching.Count > 0 Then
                    log.AppendLine("ZUORDNUNG " & s.Name &
                        ": aktueller Gesamtkörper statt Feature-Flächen.")
                End If
            End If
            ' Reverse search runs only when forward found nothing, and only for runs whose end is
            ' near the point. It is accepted only with exactly one candidate, so several reverse
            ' candidates leave matching empty.
            If matching.Count = 0 Then
                Dim reverse = s.NativeAxis.Copy()
                reverse.ScaleBy(-1.0R)
                Dim reverseMatches = MatchingJobs(
                    s, featureRuns, point, reverse, start + 1, True, True)
                If reverseMatches.Count = 0 Then
                    reverseMatches = MatchingJobs(
                        s, bodyRuns, point, reverse, start + 1, True, False)
                End If
                log.AppendLine("RICHTUNGSPRÜFUNG " & s.Name & ": vorwärts=0; eindeutig am Rand liegende Rückwärts-Kandidaten=" & reverseMatches.Count.ToString())
                If reverseMatches.Count = 1 Then
                    reverseMatches(0).Assignment &= "; Richtung in den Körper"
                    matching = reverseMatches
                End If
            End If
            ' Recovery is attempted only when enabled and all earlier searches came up empty; a
            ' single result is logged with old and new origin.
            If matching.Count = 0 AndAlso s.RecoverLostHole Then
                matching = RecoverLostHoleJobs(
                    s, featureRuns, bodyRuns, point, start + 1)
                log.AppendLine("BEZUGSWIEDERHERSTELLUNG " & s.Name &
                               " | Kandidaten=" & matching.Count.ToString())
                If matching.Count = 1 Then
                    log.AppendLine("BEZUGSWIEDERHERSTELLUNG " & s.Name &
                        " | Alt=" & PointText(point) &
                        " | Neu=" & PointText(matching(0).Origin) &
                        " | " & matching(0).Assignment)
                End If
            End If
            ' Two or more forward matches skip the later searches and end here too.
            Need(
                matching.Count = 1,
                s.Name & ": " & matching.Count.ToString() &
                " matching cylinder regions for start #" &
                (start + 1).ToString() &
                ". Map the face and start edge; see CYLINDER/START details.")

            Dim job = matching(0)
            ' Several start points can lead to the same physical region; a duplicate of a job
            ' already kept is logged and skipped.
            If s.Jobs.Exists(
                Function(oldJob) SameCapturedJob(oldJob, job)) Then
                log.AppendLine(
                    "DOPPELSTART " & s.Name & " | Start #" &
                    (start + 1).ToString() &
                    " führt zur bereits erfassten physischen Gewindestelle; kein zweiter Schnitt")
                Continue For
            End If
            ' Renaming by the current count keeps numbers consecutive after skipped duplicates:
            ' starts 1, 2 and 3 with 2 a duplicate become #1 and #2.
            job.Name = s.Name & " #" & (s.Jobs.Count + 1).ToString()
            s.Jobs.Add(job)
        Next

        Need(s.Jobs.Count > 0,
             s.Name & ": no physical thread location captured.")
        ' Can be smaller than BasePoints.Count when duplicates were skipped.
        s.ExpectedCount = s.Jobs.Count
        log.AppendLine("PHYSISCHE STELLEN " & s.Name &
                       " | Native Startpunkte=" &
                       s.BasePoints.Count.ToString() &
                       " | Eindeutige Gewindebereiche=" &
                       s.ExpectedCount.ToString())
    End Sub

    ''' <summary>
    ''' Returns a job for every run that yields one; the caller decides what a count of zero or
    ''' several means.
    ''' </summary>
    Private Function MatchingJobs(
        ByVal s As ThreadSpec,
        ByVal runs As List(Of CylinderRun),
        ByVal p As Point,
        ByVal axis As Vector,
        ByVal n As Integer,
        Optional ByVal endOnly As Boolean = False,
        Optional ByVal linkedExternal As Boolean = False) As List(Of ThreadJob)
        Dim result As New List(Of ThreadJob)()
        For Each run As CylinderRun In runs
            If endOnly Then
                ' With endOnly, p's axial position must lie within max(0.02 cm, two pitches) of
                ' either run end. Pitch 1.5 mm gives 0.3 cm; pitch 0.05 mm hits the 0.02 floor.
                Dim distance = run.Base.VectorTo(p).DotProduct(run.Axis)
                If Math.Min(Math.Abs(distance - run.Low),
                            Math.Abs(distance - run.High)) >
                    Math.Max(0.02R, 2.0R * s.PitchMM / 10.0R) Then Continue For
            End If
            Dim j As ThreadJob = JobForRun(s, run, p, axis, n, linkedExternal)
            If j IsNot Nothing Then result.Add(j)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Outside continuous spans, exactly one run must share OriginalRadius within 0.00001 cm, be
    ''' coaxial, and cover origin to Length. Zero or several such runs give False.
    ''' </summary>
    Private Function FaceMatchesJob(ByVal runs As List(Of CylinderRun),
                                    ByVal j As ThreadJob) As Boolean
        If j.ContinuousSpan Then Return ContinuousSpanMatches(runs, j)

        Dim count = 0
        For Each run As CylinderRun In runs
            If Math.Abs(run.Radius - j.OriginalRadius) > 0.00001R Then Continue For
            If Math.Abs(run.Axis.DotProduct(j.Axis)) < 0.999999R Then Continue For
            If run.Base.VectorTo(j.Origin).CrossProduct(j.Axis).Length > 0.00003R Then Continue For
            Dim low = j.Origin.VectorTo(PointAlong(run.Base, run.Axis, run.Low)).DotProduct(j.Axis)
            Dim high = j.Origin.VectorTo(PointAlong(run.Base, run.Axis, run.High)).DotProduct(j.Axis)
            If Math.Min(low, high) <= 0.00003R AndAlso
               Math.Max(low, high) >= j.Length - 0.00003R Then count += 1
        Next
        Return count = 1
    End Function

    ''' <summary>
    ''' Volume is computed at accuracy 0.000001 and must be positive and finite. The range box needs
    ''' positive extent in X, Y and Z, so flat or degenerate bodies fail.
    ''' </summary>
    Private Sub CheckBasicBody(ByVal body As SurfaceBody, ByVal label As String)
        Need(body IsNot Nothing, label & ": body missing.")
        Need(body.IsSolid AndAlso body.Faces.Count > 0, label & ": not a solid body.")
        Dim volume = body.Volume(0.000001R)
        Need(volume > 0.0R AndAlso Not Double.IsNaN(volume) AndAlso
             Not Double.IsInfinity(volume), label & ": invalid volume.")
        Dim r = body.PreciseRangeBox
        Need(r.MinPoint.X < r.MaxPoint.X AndAlso
             r.MinPoint.Y < r.MaxPoint.Y AndAlso
             r.MinPoint.Z < r.MaxPoint.Z, label & ": invalid body dimensions.")
    End Sub
    Private Sub CheckPersistentBody(
        ByVal body As SurfaceBody, ByVal log As System.Text.StringBuilder,
        ByVal label As String)
        CheckBasicBody(body, label)
        Dim valid As Boolean = False
        Dim validityChecked As Boolean = False
        Try
            Dim details As Object = Nothing
            ' Level 1 validation; the details output is not read.
            valid = body.IsEntityValid(Nothing, 1, details)
            validityChecked = True
        Catch ex As System.Runtime.InteropServices.COMException
            log.AppendLine("PRÜFHINWEIS " & label &
                ": IsEntityValid nicht verfügbar (0x" &
                ex.ErrorCode.ToString("X8") &
                "). Fortsetzung mit Update2, Einzelkörper, Volumen und Maßvergleich; keine bestätigte zusätzliche API-Qualitätsprüfung.")
        End Try
        If validityChecked Then
            Need(valid, label & ": Inventor explicitly reports an invalid body.")
            log.AppendLine("KÖRPERPRÜFUNG " & label &
                ": IsEntityValid Stufe 1 bestanden.")
        End If
    End Sub

    ''' <summary>
    ''' Returns a transient ring from MinorRadius to OriginalRadius plus overlap over the job span,
    ''' trimmed for curved rims. It reads the part's first body and adds nothing to the part.
    ''' </summary>
    Private Function BuildCoreFill(
        ByVal app As Application, ByVal doc As PartDocument,
        ByVal j As ThreadJob, ByVal log As System.Text.StringBuilder) As SurfaceBody
        Dim body = doc.ComponentDefinition.SurfaceBodies(1)
        Dim ending = PointAlong(j.Origin, j.Axis, j.Length)
        ' The outer radius reaches slightly past the bore wall so the ring overlaps existing
        ' material: pitch 0.1 cm gives 0.0001 and 0.05 cm gives 0.00005.
        Dim overlap =
            Math.Min(0.0001R, j.Pitch * 0.001R)
        Dim outer = app.TransientBRep.CreateSolidCylinderCone(
            j.Origin, ending, j.OriginalRadius + overlap,
            j.OriginalRadius + overlap, j.OriginalRadius + overlap)
        Dim core = app.TransientBRep.CreateSolidCylinderCone(
            j.Origin, ending, j.MinorRadius, j.MinorRadius, j.MinorRadius)
        ' DoBoolean writes its result into its first argument, so outer becomes the outer cylinder
        ' minus the core.
        app.TransientBRep.DoBoolean(
            outer, core, BooleanTypeEnum.kBooleanTypeDifference)
        Dim boreFaces = CoreFaces(app, body, j)
        Need(boreFaces.Count > 0,
             j.Name & ": no matching bore face found for the full profile.")
        Dim circularRims = True
        For Each face As Face In boreFaces
            If Not HasCircularRims(face) Then circularRims = False
        Next
        ' When each bore face is bounded only by full circles and line segments, the ring is used
        ' untrimmed.
        If circularRims Then
            CheckBasicBody(outer, "Kernaufbau mit kreisförmigen Rändern")
            log.AppendLine("KERNAUFBAU " & j.Name &
                " | Kreisförmige Ränder: begrenzter Ring ohne Heilung; Aufbau ausschließlich in der Druckkopie.")
            Return outer
        End If

        Dim helper As PartDocument = Nothing
        ' stage is updated before each phase so a failure message names the phase reached.
        Dim stage As String = "Hilfskörper für gekrümmte Lochränder öffnen"
        Try
            Dim helperTemplate As String =
                app.FileManager.GetTemplateFile(
                    DocumentTypeEnum.kPartDocumentObject)
            ' The helper part is created hidden from the default part template.
            helper = CType(
                app.Documents.Add(
                    DocumentTypeEnum.kPartDocumentObject,
                    helperTemplate, False), PartDocument)
            Dim helperDefinition = helper.ComponentDefinition
            Need(helperDefinition.SurfaceBodies.Count = 0,
                 "An empty part template is required for bore build-up.")
            ' A copy of the body is added so the original document stays untouched.
            helperDefinition.Features.NonParametricBaseFeatures.Add(
                app.TransientBRep.Copy(body))
            Need(helper.Update2(False), "The helper body could not be calculated.")
            ' Faces passed to the helper's feature must come from the helper body, so CoreFaces
            ' runs again there.
            Dim helperFaces = CoreFaces(
                app, helperDefinition.SurfaceBodies(1), j)
            Need(helperFaces.Count > 0,
                 "The selected bore face is missing from the helper body.")
            stage = "Heal the bore face in the helper body"
            ' Deleting the bore faces with healing closes the hole; the volume check below
            ' confirms material was added.
            Dim healed = helperDefinition.Features.DeleteFaceFeatures.Add(
                helperFaces, True)
            Need(helper.Update2(False), "The bore face could not be healed.")
            Need(healed.HealthStatus = HealthStatusEnum.kUpToDateHealth,
                 "Bore-face healing reports an error.")
            Need(helperDefinition.SurfaceBodies.Count = 1 AndAlso
                 helperDefinition.SurfaceBodies(1).IsSolid,
                 "The healed helper body is not a single solid.")
            Dim filledBody = helperDefinition.SurfaceBodies(1)
            CheckPersistentBody(filledBody, log, "Geheilte Kernhülle")
            Need(filledBody.Volume(0.000001R) > body.Volume(0.000001R),
                 "Healing did not fill the bore.")
            stage = "Limit the build-up ring to the healed body envelope"
            ' Intersecting with a copy of the healed body trims the ring to the part's envelope
            ' while leaving filledBody unchanged.
            app.TransientBRep.DoBoolean(
                outer, app.TransientBRep.Copy(filledBody),
                BooleanTypeEnum.kBooleanTypeIntersect)
            CheckBasicBody(outer, "Begrenzter Kernaufbau")
            log.AppendLine("KERNAUFBAU " & j.Name &
                " | Gekrümmte Lochränder: Ring mit geheilter Hilfshülle beschnitten; Original und übrige Hohlräume bleiben Ausgangsgeometrie.")
            Return outer
        Catch ex As System.Exception
            Throw New InvalidOperationException(
                j.Name & " | " & stage & ": " & ex.Message &
                " Full profile not created. Reduce the original bore or disable full-profile mode in the dialog.",
                ex)
        Finally
            ' The helper is closed without saving on success and failure alike. A close error is
            ' only logged, so it cannot replace an exception already being thrown.
            If helper IsNot Nothing Then
                Try
                    helper.Close(True)
                Catch ex As System.Exception
                    log.AppendLine("Kernaufbau-Hilfsdokument konnte nicht geschlossen werden: " & ex.Message)
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Collects cylindrical faces coaxial with the job whose radius lies above MinorRadius and at
    ''' most OriginalRadius, and whose axial extent overlaps the job span.
    ''' </summary>
    Private Function CoreFaces(
        ByVal app As Application,
        ByVal body As SurfaceBody,
        ByVal j As ThreadJob) As FaceCollection
        Dim result = app.TransientObjects.CreateFaceCollection()
        For Each face As Face In body.Faces
            If face.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
            Dim geometry = CType(face.Geometry, Cylinder)
            ' A temporary CylinderRun lets AxialLimits be reused; the axis is normalized so
            ' projections come out in cm.
            Dim run As New CylinderRun()
            run.Base = geometry.BasePoint.Copy()
            run.Axis = geometry.AxisVector.AsVector()
            run.Axis.Normalize()
            run.Radius = geometry.Radius

            If Math.Abs(run.Axis.DotProduct(j.Axis)) < 0.999999R Then Continue For
            If run.Base.VectorTo(j.Origin).CrossProduct(j.Axis).Length > 0.00003R Then Continue For
            If run.Radius <= j.MinorRadius + 0.000001R OrElse
               run.Radius > j.OriginalRadius + 0.00001R Then Continue For

            AxialLimits(face, run)
            Dim low = j.Origin.VectorTo(
                PointAlong(run.Base, run.Axis, run.Low)).DotProduct(j.Axis)
            Dim high = j.Origin.VectorTo(
                PointAlong(run.Base, run.Axis, run.High)).DotProduct(j.Axis)
            ' Faces lying entirely at or before the origin, or at or after the end, are excluded:
            ' [-0.5, 0] is dropped and [-0.5, 0.2] is kept.
            If Not (Math.Max(low, high) <= 0.00003R) AndAlso
               Not (Math.Min(low, high) >= j.Length - 0.00003R) Then
                result.Add(face)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Edges may only be full circles or line segments, and at least two circles are required. Any
    ''' arc or other curve, such as a rim on a curved outer face, gives False.
    ''' </summary>
    Private Function HasCircularRims(ByVal face As Face) As Boolean
        Dim circles As Integer = 0
        For Each e As Edge In face.Edges
            If e.GeometryType = CurveTypeEnum.kCircleCurve AndAlso _
               TypeOf e.Geometry Is Circle Then
                circles += 1
            ElseIf e.GeometryType <> CurveTypeEnum.kLineSegmentCurve Then
                Return False
            End If
        Next
        Return circles >= 2
    End Function

End Module
