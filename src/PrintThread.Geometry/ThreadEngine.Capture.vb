' Reads an Inventor part and turns its thread features, tapped holes and patterns of them into
' ThreadSpec rows. Each row carries jobs matched against cylindrical face runs, and problems are
' stored as ErrorText on the row instead of ending the capture. Threads and holes are captured
' first. Patterns come last because they find their seeds by source feature name among the rows
' already gathered, then transform each seed job into every further pattern element. Lengths are
' kept in Inventor's internal centimetres and are multiplied by 10 only for the millimetre text in
' the log.
Imports Inventor

Partial Public Module ThreadEngine

    ''' <summary>
    ''' Builds the full list of rows for one part. The cylinder runs of the whole body are computed
    ''' once and shared by every spec as a fallback match set and as the check that a job still lies
    ''' on the current body.
    ''' </summary>
    Private Function CaptureSource(doc As PartDocument,
                                   warnings As List(Of String),
                                   log As Text.StringBuilder) As List(Of ThreadSpec)
        Dim pd = doc.ComponentDefinition
        ' Everything below indexes SurfaceBodies(1), and this guard requires it to be the only
        ' body and to be solid.
        Need(pd.SurfaceBodies.Count = 1 AndAlso pd.SurfaceBodies(1).IsSolid,
             "Exactly one solid body is required.")
        Dim result As New List(Of ThreadSpec)()

        ' Each feature's status is logged. An unhealthy feature that is not suppressed adds a
        ' warning but does not stop the capture.
        For Each f As PartFeature In pd.Features
            Try
                log.AppendLine($"QUELLE {f.Name} | {f.HealthStatus} ({CInt(f.HealthStatus)}) | Unterdrückt={f.Suppressed}")
                If Not f.Suppressed AndAlso f.HealthStatus <> HealthStatusEnum.kUpToDateHealth Then _
                    warnings.Add($"{f.Name}: {HealthDescription(f.HealthStatus)}")
                ' A feature with this name prefix marks a part that already holds generated
                ' threads, so capture stops here.
                Need(Not f.Name.StartsWith("DRARETRA_"), "Open the original; this part already contains print threads.")
            Catch ex As InvalidOperationException
                ' An InvalidOperationException is rethrown out of CaptureSource. Any other
                ' exception while reading one feature becomes a warning and a log entry.
                Throw
            Catch ex As Exception
                warnings.Add($"{f.Name}: Status nicht lesbar")
                log.AppendLine(ex.ToString())
            End Try
        Next

        Dim bodyRuns = CylinderRuns(pd.SurfaceBodies(1).Faces, log, "Gesamtkörper")

        For Each f As ThreadFeature In pd.Features.ThreadFeatures
            ' Suppressed features and features beyond the stop node produce no row at all.
            If f.Suppressed OrElse f.HealthStatus = HealthStatusEnum.kBeyondStopNodeHealth Then Continue For
            Dim s As New ThreadSpec() With {.Name = f.Name, .SourceFeatureName = f.Name}
            Try
                PrepareSpec(s, f.ThreadInfo, log)
                s.NativeFull = f.FullDepth
                ' A full-depth thread has no depth to read. For a partial thread, ParameterValue
                ' returns 0 when the depth parameter is Nothing.
                If Not s.NativeFull Then
                    log.AppendLine($"METADATEN {s.Name}: ThreadDepth lesen")
                    s.NativeDepth = ParameterValue(f.ThreadDepth, "ThreadDepth", s.Name, log)
                End If
                CapturePointsAndAxis(s, log)
                ' ThreadOffset as optional native metadata
                Try
                    Dim p = f.ThreadOffset
                    If p IsNot Nothing Then
                        s.NativeOffset = CDbl(p.Value)
                        s.OffsetKnown = True
                    Else
                        log.AppendLine($"METADATEN {s.Name}: ThreadOffset liefert Nothing; native Startpunkte enthalten den Offset bereits. Kein .Value-Zugriff auf Nothing.")
                    End If
                Catch ex As Exception
                    log.AppendLine($"METADATEN {s.Name}: ThreadOffset nicht lesbar: {ex.Message}")
                End Try
                Dim runs = CylinderRuns(f.ThreadedFace, log, s.Name)
                ' Records whether the feature's own face still has a cylinder of the thread's
                ' diameter. CaptureFailure reads this flag to choose its error text.
                s.HasLinkedCylinder = runs.Exists(Function(r) DiameterFits(s, r.Radius, False))
                ' Start edges are only a fallback: they are used when the thread info gave no base
                ' points, a direction is known, and either the offset is known or the thread is
                ' full depth.
                If s.BasePoints.Count = 0 AndAlso s.NativeAxis IsNot Nothing _
                    AndAlso (s.OffsetKnown OrElse s.NativeFull) Then
                    CaptureStartEdges(s, f.StartEdge, log)
                End If
                SetExpectedCount(s, runs, log)
                LogSpec(s, log)
                ReadJobs(s, runs, bodyRuns, log)
            Catch ex As Exception
                ' Jobs are cleared so a partly read spec never keeps half of its locations. The
                ' spec is still added below, carrying its error.
                s.Jobs.Clear()
                CaptureFailure(s, bodyRuns, ex)
                log.AppendLine($"ERFASSUNG {s.Name}: {ex.ToString()}")
            End Try
            result.Add(s)
        Next

        For Each hole As HoleFeature In pd.Features.HoleFeatures
            If hole.Suppressed OrElse hole.HealthStatus = HealthStatusEnum.kBeyondStopNodeHealth Then Continue For
            ' A lost-driver hole is flagged here. RecoverLostHoleJobs requires this flag before it
            ' attempts any recovery.
            Dim s As New ThreadSpec() With {
                .Name = hole.Name,
                .SourceFeatureName = hole.Name,
                .RecoverLostHole = hole.HealthStatus = HealthStatusEnum.kDriverLostHealth}
            Try
                ' Untapped holes leave the loop before result.Add, so plain holes produce no row.
                If Not hole.Tapped Then Continue For
                PrepareSpec(s, hole.TapInfo, log)
                s.NativeFull = CBool(s.RawInfo.FullThreadDepth)
                If Not s.NativeFull Then
                    log.AppendLine($"METADATEN {s.Name}: TapInfo.ThreadDepth lesen")
                    s.NativeDepth = ParameterValue(CType(s.RawInfo.ThreadDepth, Parameter), "TapInfo.ThreadDepth",
                        s.Name, log)
                End If
                ' Holes get a fixed zero offset marked as known. This also meets
                ' RecoverLostHoleJobs's zero-offset condition.
                s.NativeOffset = 0.0
                s.OffsetKnown = True
                CapturePointsAndAxis(s, log)
                ' When the tap info yields no base points, the hole centre points are used
                ' instead.
                If s.BasePoints.Count = 0 Then AddPointCollection(s, hole.HoleCenterPoints, log, "HoleCenterPoints")
                Dim runs = CylinderRuns(hole.SideFaces, log, s.Name)
                SetExpectedCount(s, runs, log)
                LogSpec(s, log)
                ReadJobs(s, runs, bodyRuns, log)
            Catch ex As Exception
                s.Jobs.Clear()
                CaptureFailure(s, bodyRuns, ex)
                log.AppendLine($"ERFASSUNG {s.Name}: {ex.ToString()}")
            End Try
            result.Add(s)
        Next

        ' Patterns must run after threads and holes are in result, because seeds are found there
        ' by feature name.
        CapturePatterns(pd, result, bodyRuns, log)

        For Each s In result
            ' A spec with jobs but no expected count takes its job count. For example, 3 jobs with
            ' ExpectedCount 0 gives ExpectedCount 3, which MappingComplete then treats as
            ' complete.
            If s.Jobs.Count > 0 AndAlso s.ExpectedCount = 0 Then s.ExpectedCount = s.Jobs.Count
            log.AppendLine($"GEWINDE {s.Name} | {s.Designation} | Stellen erwartet={If(s.ExpectedCount > 0, s.ExpectedCount.ToString(), "unbekannt")} | erfasst={s.Jobs.Count} | {s.ErrorText}")
            For Each j In s.Jobs
                ' OriginalRadius is in centimetres: ×2 gives the diameter and ×10 gives
                ' millimetres, so a radius of 0.4 logs Ø 8 mm. Length is only ×10.
                log.AppendLine($"ZUGEORDNET {j.Name} | Ø={Fmt(j.OriginalRadius * 20.0)} mm | Länge={Fmt(j.Length * 10.0)} mm | {j.Assignment}")
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Always stores the exception message as ErrorText. When the thread size is known and no
    ''' cylinder of that diameter exists on the feature face or on the whole body, it sets
    ''' NoCurrentCylinder and replaces the message with an instruction to deselect the row.
    ''' </summary>
    Private Sub CaptureFailure(s As ThreadSpec,
                               bodyRuns As List(Of CylinderRun),
                               failure As Exception)
        s.ErrorText = failure.Message
        ' Without a supported designation and a positive diameter and pitch, DiameterFits has
        ' nothing to compare, so NoCurrentCylinder is left as it was.
        If Not s.Supported OrElse s.DiameterMM <= 0.0 OrElse s.PitchMM <= 0.0 Then Return
        s.NoCurrentCylinder = Not s.HasLinkedCylinder _
            AndAlso Not bodyRuns.Exists(Function(r) DiameterFits(s, r.Radius, False))
        If s.NoCurrentCylinder Then
            s.ErrorText =
                $"{s.Name} ({s.Designation}): Kein passender zylindrischer Bereich am aktuellen Körper erfasst. Zum Auslassen Häkchen entfernen oder 'Vollständig erkannte auswählen' klicken."
        End If
    End Sub

    ''' <summary>
    ''' True only when the expected count is known and met exactly. Two expected with 2 jobs passes;
    ''' 0 expected, or 1 of 2 jobs, fails. CapturePatterns applies the same test inline to its
    ''' seeds.
    ''' </summary>
    Private Function MappingComplete(s As ThreadSpec) As Boolean
        Return s.Supported AndAlso s.ExpectedCount > 0 AndAlso s.Jobs.Count = s.ExpectedCount
    End Function

    ''' <summary>
    ''' Rebuilds jobs for a hole whose reference was lost, using the native start point and
    ''' direction against the feature's current cylinder runs. It returns an empty list unless the
    ''' spec is flagged, internal, and has a known offset within 0.00003 cm of zero.
    ''' </summary>
    Private Function RecoverLostHoleJobs(s As ThreadSpec,
                                         featureRuns As List(Of CylinderRun),
                                         bodyRuns As List(Of CylinderRun),
                                         nativePoint As Inventor.Point,
                                         number As Integer) As List(Of ThreadJob)
        Dim jobs As New List(Of ThreadJob)()
        If Not s.RecoverLostHole OrElse Not s.Internal OrElse Not s.OffsetKnown _
            OrElse Math.Abs(s.NativeOffset) > 0.00003 Then Return jobs
        For Each run In featureRuns
            ' Runs need a fitting diameter and an axis within |dot| ≥ 0.999999 of the native
            ' direction, so both parallel and antiparallel runs pass.
            If Not DiameterFits(s, run.Radius, False) _
                OrElse Math.Abs(run.Axis.DotProduct(s.NativeAxis)) < 0.999999 Then Continue For
            ' The length of (point − base) × axis is the point's distance from the run's axis
            ' line, provided Axis is unit length.
            Dim runDistance = run.Base.VectorTo(nativePoint).CrossProduct(run.Axis).Length
            ' The point is kept if it lies on the axis or on the cylinder wall. With radius 0.4, a
            ' distance of 0.40001 passes, while 0.2 is skipped.
            If runDistance > 0.00003 _
                AndAlso Math.Abs(runDistance - run.Radius) > 0.00003 Then Continue For
            ' The native point is projected onto the run axis, and both run ends are measured from
            ' that projection along the native direction.
            Dim axisPoint = PointAlong(run.Base, run.Axis,
                run.Base.VectorTo(nativePoint).DotProduct(run.Axis))
            Dim lowPoint = PointAlong(run.Base, run.Axis, run.Low)
            Dim highPoint = PointAlong(run.Base, run.Axis, run.High)
            Dim lowDistance = axisPoint.VectorTo(lowPoint).DotProduct(s.NativeAxis)
            Dim highDistance = axisPoint.VectorTo(highPoint).DotProduct(s.NativeAxis)
            ' Both ends must lie strictly ahead of the native point. A run whose ends measure −0.5
            ' and +1.0 is skipped.
            If Math.Min(lowDistance, highDistance) <= 0.00003 Then Continue For
            ' The start is the nearer end. Distances of 0.2 and 1.0 start the job at the 0.2 end.
            Dim start = If(lowDistance < highDistance, lowPoint, highPoint)
            Dim recovered = JobForRun(s, run, start, s.NativeAxis, number, False)
            ' Jobs that FaceMatchesJob cannot find among the body runs are dropped.
            If recovered Is Nothing OrElse Not FaceMatchesJob(bodyRuns, recovered) Then Continue For
            recovered.Assignment =
                "Verlorenen Bezug wiederhergestellt; Start auf aktueller Feature-Fläche; native Richtung erhalten"
            ' For a partial thread cut short by the current face, the note records the shortfall.
            ' For example, NativeDepth 1.2 and length 0.9 give a limit of 12 to 9 mm, formatted
            ' through Fmt.
            If Not s.NativeFull AndAlso recovered.Length < s.NativeDepth - 0.00003 Then _
                recovered.Assignment &= "; Tiefe " & Fmt(s.NativeDepth * 10.0) &
                    " auf " & Fmt(recovered.Length * 10.0) & " mm begrenzt"
            jobs.Add(recovered)
        Next
        Return jobs
    End Function

    ''' <summary>
    ''' Lists the same four types that PatternParents and PatternInstances dispatch on. A type added
    ''' here but not there would throw in those methods.
    ''' </summary>
    Private Function IsPatternFeature(f As PartFeature) As Boolean
        Return TypeOf f Is CircularPatternFeature OrElse
               TypeOf f Is RectangularPatternFeature OrElse
               TypeOf f Is SketchDrivenPatternFeature OrElse
               TypeOf f Is MirrorFeature
    End Function

    Private Function PatternParents(f As PartFeature) As ObjectCollection
        If TypeOf f Is CircularPatternFeature Then
            Return CType(f, CircularPatternFeature).Definition.ParentFeatures
        ElseIf TypeOf f Is RectangularPatternFeature Then
            Return CType(f, RectangularPatternFeature).Definition.ParentFeatures
        ElseIf TypeOf f Is SketchDrivenPatternFeature Then
            Return CType(f, SketchDrivenPatternFeature).Definition.ParentFeatures
        ElseIf TypeOf f Is MirrorFeature Then
            Return CType(f, MirrorFeature).Definition.ParentFeatures
        End If
        ' This InvalidOperationException is caught in CapturePatterns and becomes a blocked row.
        Throw New InvalidOperationException("Unknown pattern type.")
    End Function

    ''' <summary>
    ''' The returned collection is indexed from 1, and CapturePatterns reads it from element 2
    ''' onward.
    ''' </summary>
    Private Function PatternInstances(f As PartFeature) As FeaturePatternElements
        If TypeOf f Is CircularPatternFeature Then
            Return CType(f, CircularPatternFeature).PatternElements
        ElseIf TypeOf f Is RectangularPatternFeature Then
            Return CType(f, RectangularPatternFeature).PatternElements
        ElseIf TypeOf f Is SketchDrivenPatternFeature Then
            Return CType(f, SketchDrivenPatternFeature).PatternElements
        ElseIf TypeOf f Is MirrorFeature Then
            Return CType(f, MirrorFeature).PatternElements
        End If
        Throw New InvalidOperationException("Unknown pattern type.")
    End Function

    ''' <summary>
    ''' Adds a row with only names and the message. It has no jobs and no thread size, so it cannot
    ''' be cut.
    ''' </summary>
    Private Sub PatternIssue(result As List(Of ThreadSpec),
                             f As PartFeature,
                             message As String,
                             log As Text.StringBuilder)
        Dim blocked As New ThreadSpec() With {
            .Name = f.Name,
            .SourceFeatureName = f.Name,
            .ErrorText = message
        }
        result.Add(blocked)
        log.AppendLine("ANORDNUNG " & f.Name & " | BLOCKIERT | " & message)
    End Sub

    ''' <summary>
    ''' Names a copy "Pattern / Seed / Stelle 3.2" for element 3, job 2. Thread size, hand and depth
    ''' come from the seed, and ExpectedCount is 1 because each copy is one location. Axis, base
    ''' points and jobs are left for the caller.
    ''' </summary>
    Private Function PatternSpec(f As PartFeature,
                                 seed As ThreadSpec,
                                 elementNumber As Integer,
                                 jobNumber As Integer) As ThreadSpec
        Return New ThreadSpec() With {
            .Name = f.Name & " / " & seed.Name & " / Stelle " &
                elementNumber.ToString() & "." & jobNumber.ToString(),
            .SourceFeatureName = f.Name,
            .Designation = seed.Designation,
            .DiameterMM = seed.DiameterMM,
            .PitchMM = seed.PitchMM,
            .Internal = seed.Internal,
            .RightHand = seed.RightHand,
            .NativeFull = seed.NativeFull,
            .NativeDepth = seed.NativeDepth,
            .Supported = seed.Supported,
            .ExpectedCount = 1
        }
    End Function

    ''' <summary>
    ''' Compares two jobs within tolerances: 0.00003 cm for position and length, 0.00001 mm for
    ''' diameter, 0.000001 for pitch. The axes must point the same way (dot &gt; 0.999999), so the
    ''' same cylinder cut from opposite ends counts as different.
    ''' </summary>
    Private Function SameCapturedJob(a As ThreadJob, b As ThreadJob) As Boolean
        Return a.Internal = b.Internal AndAlso
               a.RightHand = b.RightHand AndAlso
               Math.Abs(a.DiameterMM - b.DiameterMM) < 0.00001 AndAlso
               Math.Abs(a.Pitch - b.Pitch) < 0.000001 AndAlso
               a.Origin.DistanceTo(b.Origin) < 0.00003 AndAlso
               a.Axis.DotProduct(b.Axis) > 0.999999 AndAlso
               Math.Abs(a.Length - b.Length) < 0.00003
    End Function

    ''' <summary>
    ''' For each active pattern, copies every fully mapped seed job into each further element.
    ''' Unclear cases become rows with ErrorText, and locations already captured elsewhere are
    ''' skipped.
    ''' </summary>
    Private Sub CapturePatterns(cd As PartComponentDefinition,
                                result As List(Of ThreadSpec),
                                bodyRuns As List(Of CylinderRun),
                                log As Text.StringBuilder)
        For Each f As PartFeature In cd.Features
            If Not IsPatternFeature(f) OrElse f.Suppressed OrElse
               f.HealthStatus = HealthStatusEnum.kBeyondStopNodeHealth Then Continue For
            Dim parents As ObjectCollection = Nothing
            Dim seeds As New List(Of ThreadSpec)()
            Dim bodyParent As Boolean = False
            Try
                parents = PatternParents(f)
                Need(parents IsNot Nothing AndAlso parents.Count > 0,
                     "Could not read the source features.")
                ' Body parents only set a flag. For a feature parent, every row in result with
                ' that source name becomes a seed, including rows added earlier in this loop for
                ' another pattern, whose SourceFeatureName is that pattern's name.
                For Each o As Object In parents
                    If TypeOf o Is SurfaceBody Then
                        bodyParent = True
                    ElseIf TypeOf o Is PartFeature Then
                        Dim parentName = CType(o, PartFeature).Name
                        log.AppendLine("ANORDNUNGSURSPRUNG " & f.Name & " | " & parentName)
                        For Each seed In result
                            If seed.SourceFeatureName = parentName Then seeds.Add(seed)
                        Next
                    End If
                Next
                ' This check runs after the whole parent loop, so a mix of body and feature
                ' parents is also blocked.
                Need(Not bodyParent,
                     "Body pattern: thread inheritance is ambiguous. Map the thread locations manually.")
                ' A pattern whose parents held no captured threads adds no row.
                If seeds.Count = 0 Then
                    log.AppendLine("ANORDNUNG " & f.Name &
                        " | keine erfassten Gewinde in Ursprungsfeatures; keine Gewindezeile")
                    Continue For
                End If
                ' The mirror check comes after the seed check, so only mirrors that copy threads
                ' produce a blocked row.
                Need(Not TypeOf f Is MirrorFeature,
                     "Mirrored thread: handedness was not automatically confirmed. " &
                     "Deselect this row and add the locations manually.")

                Dim elements = PatternInstances(f)
                Need(elements IsNot Nothing AndAlso elements.Count > 0,
                     "Could not read the pattern elements.")
                ' Element 1 is not copied; copies start at element 2.
                For number As Integer = 2 To elements.Count
                    Dim element = elements(number)
                    If element.Suppressed Then
                        log.AppendLine("ANORDNUNG " & f.Name &
                            " | Stelle " & number.ToString() & " unterdrückt; übersprungen")
                        Continue For
                    End If
                    Dim elementRuns As List(Of CylinderRun) = Nothing
                    Try
                        elementRuns = CylinderRuns(element.Faces, log,
                            f.Name & " / Stelle " & number.ToString())
                    Catch itemError As Exception
                        ' If reading the element faces fails, the list stays empty, and matching
                        ' below falls through to the body runs.
                        elementRuns = New List(Of CylinderRun)()
                        log.AppendLine("ANORDNUNGSFLÄCHEN " & f.Name & " | " &
                            itemError.Message &
                            "; transformierte Zuordnung am aktuellen Körper versuchen")
                    End Try

                    For Each seed In seeds
                        ' A seed that is not fully mapped yields one blocked row per element with
                        ' ExpectedCount at least 1, so the location stays visible for manual
                        ' mapping.
                        If Not seed.Supported OrElse seed.ExpectedCount <= 0 OrElse
                           seed.Jobs.Count <> seed.ExpectedCount Then
                            Dim blocked = PatternSpec(f, seed, number, 1)
                            blocked.ExpectedCount = Math.Max(1, seed.ExpectedCount)
                            blocked.ErrorText = "Ursprungsgewinde " & seed.Name &
                                " nicht vollständig zugeordnet. Diese Kopie über Fläche zuordnen oder abwählen."
                            result.Add(blocked)
                            Continue For
                        End If
                        For jobNumber As Integer = 0 To seed.Jobs.Count - 1
                            Dim added = PatternSpec(f, seed, number, jobNumber + 1)
                            Try
                                Dim sourceJob = seed.Jobs(jobNumber)
                                Dim transform = element.Transform
                                ' A determinant near 1 rejects reflections (−1) and scaling (a
                                ' uniform 2× scale gives 8).
                                Need(transform IsNot Nothing AndAlso
                                     Math.Abs(transform.Determinant - 1.0) < 0.000001,
                                     "The transformation is not a pure rotation/translation.")
                                ' Copies are transformed so the seed job's own origin and axis
                                ' stay unchanged.
                                Dim origin = sourceJob.Origin.Copy()
                                Dim axis = sourceJob.Axis.Copy()
                                origin.TransformBy(transform)
                                axis.TransformBy(transform)
                                ' A unit seed axis must stay unit after the transform. Normalize
                                ' then removes rounding error.
                                Need(Math.Abs(axis.Length - 1.0) < 0.000001,
                                     "The transformation changes the thread dimensions.")
                                axis.Normalize()
                                ' With NativeFull false and NativeDepth set to the seed job's
                                ' length, the probe limits matching to that length.
                                Dim probe = PatternSpec(f, seed, number, jobNumber + 1)
                                probe.NativeFull = False
                                probe.NativeDepth = sourceJob.Length
                                ' The element's own faces are tried first and the body runs only
                                ' when none match. Exactly one match is accepted; 0 or 2 raise an
                                ' error.
                                Dim matches = MatchingJobs(probe, elementRuns, origin, axis,
                                    1, False, sourceJob.LinkedOversize)
                                If matches.Count = 0 Then
                                    matches = MatchingJobs(probe, bodyRuns, origin, axis,
                                        1, False, sourceJob.LinkedOversize)
                                End If
                                Need(matches.Count = 1,
                                     "The transformed thread start has " & matches.Count.ToString() &
                                     " matching current cylinder regions.")
                                Dim recovered = matches(0)
                                Need(FaceMatchesJob(bodyRuns, recovered),
                                     "The pattern location is missing from the current body.")
                                Dim duplicate As Boolean = False
                                ' Scans every job in result, including copies added earlier. A
                                ' duplicate skips result.Add, so it gets no row.
                                For Each source In result
                                    For Each existing In source.Jobs
                                        If SameCapturedJob(existing, recovered) Then duplicate = True
                                    Next
                                Next
                                If duplicate Then
                                    log.AppendLine("ANORDNUNG " & added.Name &
                                        " | identische Gewindestelle bereits erfasst; kein zweiter Schnitt")
                                    Continue For
                                End If
                                recovered.Assignment = "Anordnung aus " & seed.Name &
                                    "; transformierter aktueller Start; einzeln auswählbar"
                                If recovered.Length < sourceJob.Length - 0.00003 Then _
                                    recovered.Assignment &= "; auf aktuelle Fläche begrenzt"
                                added.NativeAxis = axis
                                added.BasePoints.Add(origin)
                                added.NativeDepth = sourceJob.Length
                                added.Jobs.Add(recovered)
                                log.AppendLine("ANORDNUNGSZUORDNUNG " & added.Name &
                                    " | " & PointText(recovered.Origin) &
                                    " | Richtung=" & VectorText(recovered.Axis) &
                                    " | Länge=" & Fmt(recovered.Length * 10.0) & " mm")
                            Catch ex As Exception
                                ' A failure here is kept per location: the row is still added,
                                ' with this error and no job.
                                added.ErrorText = "Anordnungsstelle nicht eindeutig: " &
                                    ex.Message & " Fläche zuordnen oder abwählen."
                                log.AppendLine("ANORDNUNGSFEHLER " & added.Name &
                                    " | " & ex.ToString())
                            End Try
                            result.Add(added)
                        Next
                    Next
                Next
            Catch ex As Exception
                ' Rows already added for earlier elements stay in result, and one more blocked row
                ' is added for the whole pattern.
                PatternIssue(result, f,
                    "Anordnung nicht vollständig erfassbar: " & ex.Message, log)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the parameter's value in Inventor's internal units. A missing parameter gives 0,
    ''' which later steps treat as a length still to be confirmed.
    ''' </summary>
    Private Function ParameterValue(p As Parameter, propertyName As String, featureName As String,
                                    log As Text.StringBuilder) As Double
        If p Is Nothing Then
            log.AppendLine("METADATEN " & featureName & ": " & propertyName & " liefert Nothing; Länge muss bei der Zuordnung bestätigt werden.")
            Return 0.0
        End If
        Return CDbl(p.Value)
    End Function

    ''' <summary>
    ''' The base points and the direction are read independently, so failing to read one does not
    ''' prevent reading the other. Both failures are only logged.
    ''' </summary>
    Private Sub CapturePointsAndAxis(s As ThreadSpec, log As Text.StringBuilder)
        Try
            AddPointCollection(s, s.RawInfo.ThreadBasePoints, log, "ThreadBasePoints")
        Catch ex As Exception
            log.AppendLine("METADATEN " & s.Name & ": ThreadBasePoints nicht lesbar: " & ex.Message)
        End Try
        Try
            Dim direction As Object = s.RawInfo.ThreadDirection
            If direction IsNot Nothing Then
                ' Works on a copy so Normalize does not change the vector held by the thread info.
                s.NativeAxis = CType(direction, Vector).Copy()
                Need(s.NativeAxis.Length > 0.000000001, s.Name & ": thread direction is a zero vector.")
                s.NativeAxis.Normalize()
            Else
                log.AppendLine("METADATEN " & s.Name & ": ThreadDirection liefert Nothing; manuelle Richtung erforderlich.")
            End If
        Catch ex As Exception
            ' If the zero-length check fails after the assignment, this reset discards the zero
            ' vector, so callers only ever see a unit axis or Nothing.
            s.NativeAxis = Nothing
            log.AppendLine("METADATEN " & s.Name & ": ThreadDirection nicht lesbar: " & ex.Message)
        End Try
    End Sub

End Module
