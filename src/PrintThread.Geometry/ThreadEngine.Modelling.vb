' Turns a ThreadJob into real thread geometry in an Inventor part and checks the result, working
' in Inventor's internal centimetres and logging in millimetres. ModelThread runs the steps in
' order: it places a hidden work plane, optionally fills the bore with AddCoreFill, cuts a
' full-revolve relief ring, then cuts with a helical tool. BuildThreadTool makes that tool in a
' throwaway part using Polygon and HelixHand, and hands it back as a transient body. Each step is
' checked with Need and VerifyCut, which throw on the first failed check. ExportAndVerifySTL
' writes a binary STL and compares its extents with the body's bounding box.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Module ThreadEngine
    ''' <summary>
    ''' Adds solid material to the ring between MinorRadius and OriginalRadius over the thread
    ''' length. The thread cut then has full material at the minor diameter. The main body must be
    ''' the only body on entry, because the checks index SurfaceBodies(1) and expect a count of 2
    ''' after insertion.
    ''' </summary>
    Private Sub AddCoreFill(app As Inventor.Application, doc As Inventor.PartDocument,
                            j As ThreadJob, index As Integer, log As StringBuilder)
        Dim cd As Inventor.PartComponentDefinition = doc.ComponentDefinition
        ' The volume and box are taken before any change, so the added volume and an unchanged
        ' outer extent can be checked after the join.
        Dim beforeVolume As Double = cd.SurfaceBodies(1).Volume(0.000001)
        Dim beforeBox As Inventor.Box = cd.SurfaceBodies(1).PreciseRangeBox

        ' Build an independent solid tool first, then join it.
        Dim fillBody As Inventor.SurfaceBody = BuildCoreFill(app, doc, j, log)
        Dim target As Inventor.SurfaceBody = cd.SurfaceBodies(1)
        Dim toolCollection As Inventor.ObjectCollection =
            app.TransientObjects.CreateObjectCollection()
        toolCollection.Add(fillBody)

        Dim toolDefinition As Inventor.NonParametricBaseFeatureDefinition =
            cd.Features.NonParametricBaseFeatures.CreateDefinition()
        toolDefinition.BRepEntities = toolCollection
        toolDefinition.OutputType =
            Inventor.BaseFeatureOutputTypeEnum.kSolidOutputType
        ' A non-associative base feature holds the transient body as a separate solid in the part,
        ' so a CombineFeature can use it as a tool.
        toolDefinition.IsAssociative = False
        Dim toolFeature As Inventor.NonParametricBaseFeature =
            cd.Features.NonParametricBaseFeatures.AddByDefinition(toolDefinition)
        toolFeature.Name = "DRARETRA_" & index.ToString() & "_Kernaufbauwerkzeug"
        Need(doc.Update2(False), "The bore build-up tool could not be inserted.")
        ' Two bodies must exist here: the original target and the new tool. If the tool had merged
        ' or failed, the join below would have nothing valid to combine.
        Need(cd.SurfaceBodies.Count = 2 AndAlso
             toolFeature.IsSolid AndAlso toolFeature.SurfaceBodies.Count = 1,
             "The bore build-up tool is not a separate solid body.")

        Dim joinCollection As Inventor.ObjectCollection =
            app.TransientObjects.CreateObjectCollection()
        joinCollection.Add(toolFeature.SurfaceBodies(1))
        ' The last argument, False, does not keep the tool body, so the join should leave exactly
        ' one body, which the next checks demand.
        Dim join As Inventor.CombineFeature = cd.Features.CombineFeatures.Add(
            target, joinCollection,
            Inventor.PartFeatureOperationEnum.kJoinOperation, False)
        join.Name = "DRARETRA_" & index.ToString() & "_Kernbohrung_Vollprofil"
        Need(doc.Update2(False), "The bore build-up could not be joined.")
        Need(join.HealthStatus = Inventor.HealthStatusEnum.kUpToDateHealth,
             "Bore build-up reports an error.")
        Need(cd.SurfaceBodies.Count = 1 AndAlso
             cd.SurfaceBodies(1).IsSolid,
             "The bore build-up did not produce a connected single solid.")

        Dim afterVolume As Double = cd.SurfaceBodies(1).Volume(0.000001)
        ' The upper bound is the volume of the nominal ring. For example, OriginalRadius 0.5,
        ' MinorRadius 0.42 and Length 1.0 give π·(0.25−0.1764)·1.0 ≈ 0.2312 cm³. The bound allows
        ' 0.1% plus 1e-7 cm³ for volume rounding.
        Dim allowed As Double = Math.PI *
            (j.OriginalRadius * j.OriginalRadius -
             j.MinorRadius * j.MinorRadius) * j.Length
        Need(afterVolume > beforeVolume AndAlso
             afterVolume - beforeVolume <= allowed * 1.001 + 0.0000001,
             "The bore build-up volume is outside the permitted ring region.")
        CheckSameBox(beforeBox, cd.SurfaceBodies(1).PreciseRangeBox)
        CheckPersistentBody(cd.SurfaceBodies(1), log, "Kernaufbau Vollprofil")
        ' Lengths are multiplied by 10 and volumes by 1000 to go from cm and cm³ to mm and mm³.
        ' MinorRadius·20 is the diameter in mm.
        log.AppendLine("KERNERGÄNZUNG " & j.Name &
                       " | Radial=" & Fmt((j.OriginalRadius - j.MinorRadius) * 10.0) &
                       " mm | Zugefügt=" & Fmt((afterVolume - beforeVolume) * 1000.0) &
                       " mm³ | Neuer Kern-Ø=" & Fmt(j.MinorRadius * 20.0) & " mm")
    End Sub

    ''' <summary>
    ''' Builds one thread on the part's single body. The order is: hidden reference plane, optional
    ''' core fill, radial relief cut, then the bounded helical cut. Every stage is verified before
    ''' the next one runs.
    ''' </summary>
    Private Sub ModelThread(app As Inventor.Application, doc As Inventor.PartDocument,
                            j As ThreadJob, index As Integer, log As StringBuilder)
        Dim cd As Inventor.PartComponentDefinition = doc.ComponentDefinition
        ' A short thread is only logged here. The length check that can stop the run comes later,
        ' through ThreadLengthFits.
        If j.Length < 2.0 * j.Pitch Then
            log.AppendLine("KURZES GEWINDE " & j.Name &
                           " | Steigungen=" & Fmt(j.Length / j.Pitch) &
                           " | axial begrenzt")
        End If
        Dim g As Inventor.TransientGeometry = app.TransientGeometry
        ' The seed is X unless the axis lies close to X (|X| ≥ 0.8), in which case Y is used. This
        ' keeps the cross product well away from zero length.
        Dim seed As Inventor.Vector =
            If(Math.Abs(j.Axis.X) < 0.8,
               g.CreateVector(1.0, 0.0, 0.0),
               g.CreateVector(0.0, 1.0, 0.0))
        Dim radial As Inventor.Vector = j.Axis.CrossProduct(seed)
        radial.Normalize()
        Dim plane As Inventor.WorkPlane =
            cd.WorkPlanes.AddFixed(j.Origin, radial.AsUnitVector(),
                                   j.Axis.AsUnitVector(), False)
        plane.Visible = False

        If j.NeedsCoreFill Then AddCoreFill(app, doc, j, index, log)

        ' For an internal thread the relief ring runs from OriginalRadius out to MinorRadius,
        ' enlarging the bore. For an external thread it runs from MajorRadius out to
        ' OriginalRadius, turning the stock down to the major diameter. If r1 ≤ r0 there is
        ' nothing to remove.
        Dim r0 As Double = If(j.Internal, j.OriginalRadius, j.MajorRadius)
        Dim r1 As Double = If(j.Internal, j.MinorRadius, j.OriginalRadius)

        ' The stock relief is cut as a full revolve before the bounded thread tool
        ' is applied.
        Dim reliefSketch As Inventor.PlanarSketch = Nothing
        Dim reliefAxis As Inventor.SketchLine = Nothing
        ' The 1e-6 cm threshold skips rings too thin to cut, where VerifyCut would fail because
        ' nearly no material was removed.
        If r1 - r0 > 0.000001 Then
            Dim bodyBefore As Double = cd.SurfaceBodies(1).Volume(0.000001)
            ' The relief profile is revolved through the full 360 degrees and cuts
            ' the ring between r0 and r1 without radial overlap.
            Dim reliefCoords(,) As Double = {
                {r0, 0.0}, {r1, 0.0}, {r1, j.Length}, {r0, j.Length}}
            Dim reliefProfile As Inventor.Profile =
                Polygon(app, cd, plane, j, radial, reliefCoords,
                        reliefSketch, reliefAxis)
            Dim relief As Inventor.RevolveFeature = cd.Features.RevolveFeatures.AddFull(
                reliefProfile, reliefAxis,
                Inventor.PartFeatureOperationEnum.kCutOperation)
            relief.Name = "DRARETRA_" & index.ToString() & "_Durchmesserspiel"
            VerifyCut(doc, bodyBefore, log)
            Dim removed As Double = bodyBefore - cd.SurfaceBodies(1).Volume(0.000001)
            ' Removal must stay within the volume of the ring between r0 and r1, with the same
            ' 0.1% plus 1e-7 cm³ margin used for the core fill.
            Dim ringVolume As Double =
                Math.PI * (r1 * r1 - r0 * r0) * j.Length
            Need(removed <= ringVolume * 1.001 + 0.0000001,
                 j.Name & ": stock removal exceeds the bounded ring region.")
            log.AppendLine("ROHMASSABTRAG " & j.Name &
                           " | Ist=" & Fmt(removed * 1000.0) &
                           " mm³ | Grenze=" & Fmt(ringVolume * 1000.0) & " mm³")
            reliefSketch.Visible = False
        End If

        ' Crest regions that are nominally aligned must not be treated as touching within
        ' the Boolean tolerance.
        Dim radiusGap As Double = Math.Min(0.002, j.Pitch * 0.02)
        Dim coords(,) As Double
        Dim shift As Double
        If j.Internal Then
            Dim relief As Double = j.Pitch / 16.0
            Dim rootR As Double = j.MinorRadius - radiusGap
            ' Each flank climbs axially by its radial depth divided by √3, so it leans 30° from
            ' the radial direction, giving a 60° profile. A flat of width 2·relief (pitch/8) is
            ' kept at MajorRadius. For example, pitch 0.15, Major 0.5 and Minor 0.42 give rootR
            ' 0.418, relief 0.009375 and shift ≈ 0.0567, so the profile is about 0.113 cm tall.
            shift = relief + (j.MajorRadius - rootR) / Math.Sqrt(3.0)
            coords = New Double(,) {
                {rootR, 0.0}, {j.MajorRadius, shift - relief},
                {j.MajorRadius, shift + relief}, {rootR, 2.0 * shift}}
        Else
            ' For an external thread the wide base lies outside MajorRadius, and the narrow flat
            ' of width 2·relief (pitch/6) lies at MinorRadius.
            Dim relief As Double = j.Pitch / 12.0
            Dim rootR As Double = j.MajorRadius + radiusGap
            shift = relief + (rootR - j.MinorRadius) / Math.Sqrt(3.0)
            coords = New Double(,) {
                {j.MinorRadius, shift - relief}, {rootR, 0.0},
                {rootR, 2.0 * shift}, {j.MinorRadius, shift + relief}}
        End If
        Need(ThreadLengthFits(j.Length, j.Pitch),
             "The thread must be at least one pitch long.")
        ' Subtracting shift + pitch centres the profile one pitch below the thread start. Together
        ' with a coil height of Length + 2·pitch, the helix then runs past both ends before it is
        ' trimmed to 0…Length.
        For i As Integer = 0 To coords.GetLength(0) - 1
            coords(i, 1) -= shift + j.Pitch
        Next

        Dim cutTool As Inventor.SurfaceBody = BuildThreadTool(
            app, j, radial, coords, j.Length + 2.0 * j.Pitch, log)
        Dim targetBody As Inventor.SurfaceBody = cd.SurfaceBodies(1)
        Dim bodyBeforeCut As Double = targetBody.Volume(0.000001)
        ' The body count is recorded so the insertion can be shown to add exactly one separate
        ' solid.
        Dim bodyCountBefore As Integer = cd.SurfaceBodies.Count
        Dim toolCollection As Inventor.ObjectCollection =
            app.TransientObjects.CreateObjectCollection()
        toolCollection.Add(cutTool)

        ' Insert the tool as its own base feature solid body.
        Dim toolDefinition As Inventor.NonParametricBaseFeatureDefinition =
            cd.Features.NonParametricBaseFeatures.CreateDefinition()
        toolDefinition.BRepEntities = toolCollection
        toolDefinition.OutputType =
            Inventor.BaseFeatureOutputTypeEnum.kSolidOutputType
        toolDefinition.IsAssociative = False
        Dim toolFeature As Inventor.NonParametricBaseFeature =
            cd.Features.NonParametricBaseFeatures.AddByDefinition(toolDefinition)
        toolFeature.Name = "DRARETRA_" & index.ToString() & "_Gewindewerkzeug"
        Need(doc.Update2(False),
             "The bounded thread tool could not be inserted.")
        log.AppendLine("WERKZEUGIMPORT " & j.Name &
                       " | Körper vorher=" & bodyCountBefore.ToString() &
                       " | nachher=" & cd.SurfaceBodies.Count.ToString() &
                       " | Feature.IsSolid=" & toolFeature.IsSolid.ToString() &
                       " | Feature-Körper=" &
                       toolFeature.SurfaceBodies.Count.ToString())
        Need(toolFeature.IsSolid AndAlso
             cd.SurfaceBodies.Count = bodyCountBefore + 1,
             "The thread tool was not inserted as a separate solid. See TOOL IMPORT details.")
        Need(toolFeature.SurfaceBodies.Count = 1 AndAlso
             toolFeature.SurfaceBodies(1).IsSolid,
             "The inserted thread tool is invalid.")

        Dim cutCollection As Inventor.ObjectCollection =
            app.TransientObjects.CreateObjectCollection()
        cutCollection.Add(toolFeature.SurfaceBodies(1))
        Dim cut As Inventor.CombineFeature = cd.Features.CombineFeatures.Add(
            targetBody, cutCollection,
            Inventor.PartFeatureOperationEnum.kCutOperation, False)
        cut.Name = "DRARETRA_" & index.ToString() & "_Gewinde"
        VerifyCut(doc, bodyBeforeCut, log)
        ' The envelope is the annulus between the tool's root and crest radii over the thread
        ' length. The root radius is clamped at 0 so a tiny minor radius cannot give a negative
        ' radius.
        Dim rootToolRadius As Double = Math.Max(0.0, j.MinorRadius - radiusGap)
        Dim crestToolRadius As Double = j.MajorRadius + radiusGap
        Dim toolVolume As Double =
            Math.PI * (crestToolRadius * crestToolRadius -
                       rootToolRadius * rootToolRadius) * j.Length
        Dim removedByCut As Double =
            bodyBeforeCut - cd.SurfaceBodies(1).Volume(0.000001)
        log.AppendLine("ABTRAGSGRENZE " & j.Name & " | Ist=" &
                       Fmt(removedByCut * 1000.0) & " mm³ | Hülle=" &
                       Fmt(toolVolume * 1000.0) & " mm³")
        ' The removed volume is checked against the envelope before the health check. Either
        ' failure throws.
        Need(removedByCut <= toolVolume * 1.001 + 0.0000001,
             j.Name & ": cut removal exceeds the bounded tool envelope. " &
             "Generation is being rolled back.")
        Need(cut.HealthStatus = Inventor.HealthStatusEnum.kUpToDateHealth,
             "The bounded thread cut reports an error.")
    End Sub

    ''' <summary>
    ''' Builds the helical cutting body in an invisible temporary part and returns a transient copy
    ''' of it. The returned body is bounded axially to 0…Length from j.Origin. Any failure is
    ''' rethrown with the thread name and the stage string set so far, and the temporary document is
    ''' always closed.
    ''' </summary>
    Private Function BuildThreadTool(app As Inventor.Application,
                                     j As ThreadJob,
                                     radial As Inventor.Vector,
                                     coords(,) As Double,
                                     height As Double,
                                     log As StringBuilder) As Inventor.SurfaceBody
        Dim doc As Inventor.PartDocument = Nothing
        Dim stage As String = "Werkzeugdokument öffnen"
        Try
            Dim template As String = app.FileManager.GetTemplateFile(
                Inventor.DocumentTypeEnum.kPartDocumentObject,
                Inventor.SystemOfMeasureEnum.kDefaultSystemOfMeasure,
                Inventor.DraftingStandardEnum.kDefault_DraftingStandard)
            ' The third argument, False, creates the document invisibly. The template must contain
            ' no bodies, so that SurfaceBodies(1) is the coil alone.
            doc = CType(app.Documents.Add(
                Inventor.DocumentTypeEnum.kPartDocumentObject, template, False),
                Inventor.PartDocument)

            Dim cd As Inventor.PartComponentDefinition = doc.ComponentDefinition
            Need(cd.SurfaceBodies.Count = 0,
                 "An empty part template is required for the thread tool.")
            Dim plane As Inventor.WorkPlane =
                cd.WorkPlanes.AddFixed(j.Origin, radial.AsUnitVector(),
                                       j.Axis.AsUnitVector(), False)
            plane.Visible = False
            Dim profileSketch As Inventor.PlanarSketch = Nothing
            Dim profileAxis As Inventor.SketchLine = Nothing
            stage = "Verlängerte Spirale erzeugen"
            Dim profile As Inventor.Profile =
                Polygon(app, cd, plane, j, radial, coords,
                        profileSketch, profileAxis)
            ' The direction flag starts as Not RightHand. The resulting handedness is then
            ' measured rather than assumed, and the coil is rebuilt with the flag reversed if the
            ' measurement disagrees.
            Dim coil As Inventor.CoilFeature =
                cd.Features.CoilFeatures.AddByPitchAndHeight(
                    profile, profileAxis, j.Pitch, height,
                    Inventor.PartFeatureOperationEnum.kJoinOperation, False,
                    Not j.RightHand, 0.0F, False, , , False)
            Need(doc.Update2(False),
                 "The extended helical tool could not be calculated.")
            Need(coil.HealthStatus = Inventor.HealthStatusEnum.kUpToDateHealth,
                 "The helical tool reports an error.")

            Dim wantedHand As Integer = If(j.RightHand, 1, -1)
            Dim actualHand As Integer = HelixHand(coil, j)
            If actualHand <> wantedHand Then
                ' A result of 0 means no edge gave a consistent measurement. Rebuilding would not
                ' help then, so the method stops instead.
                Need(actualHand <> 0,
                     "The helical tool handedness could not be verified geometrically.")
                coil.Delete(True, True, True)
                Need(doc.Update2(False), "Could not roll back the helical tool.")
                ' The coil is deleted together with its consumed sketch, so a new profile and axis
                ' are sketched before the second attempt.
                profile = Polygon(app, cd, plane, j, radial, coords,
                                  profileSketch, profileAxis)
                coil = cd.Features.CoilFeatures.AddByPitchAndHeight(
                    profile, profileAxis, j.Pitch, height,
                    Inventor.PartFeatureOperationEnum.kJoinOperation, False,
                    j.RightHand, 0.0F, False, , , False)
                Need(doc.Update2(False), "The second helical-tool attempt failed.")
                Need(coil.HealthStatus = Inventor.HealthStatusEnum.kUpToDateHealth,
                     "The second helical-tool attempt reports an error.")
                Need(HelixHand(coil, j) = wantedHand,
                     "Thread handedness is incorrect after the second tool attempt.")
            End If
            Need(cd.SurfaceBodies.Count = 1 AndAlso
                 cd.SurfaceBodies(1).IsSolid,
                 "The helical tool is not a single solid body.")

            stage = "Spiralenwerkzeug auf Gewindebereich beschneiden"
            ' The copy is a transient body, so it stays valid after the temporary document is
            ' closed in Finally.
            Dim helix As Inventor.SurfaceBody =
                app.TransientBRep.Copy(cd.SurfaceBodies(1))
            CheckBasicBody(helix, "Verlängertes Spiralenwerkzeug")

            ' The trimming cylinder's radius is larger than every profile radius by one pitch, so
            ' the intersection cuts only axially, at the two end planes.
            Dim toolRadius As Double = Math.Max(j.OriginalRadius,
                                               j.MajorRadius) + j.Pitch
            Dim pointB As Inventor.Point = PointAlong(j.Origin, j.Axis, j.Length)
            Dim truncator As Inventor.SurfaceBody =
                app.TransientBRep.CreateSolidCylinderCone(
                    j.Origin, pointB, toolRadius, toolRadius, toolRadius)
            app.TransientBRep.DoBoolean(
                helix, truncator, Inventor.BooleanTypeEnum.kBooleanTypeIntersect)
            CheckBasicBody(helix, "Axial begrenztes Spiralenwerkzeug")
            log.AppendLine("RANDMODUS " & j.Name &
                           " | Spirale beidseitig um eine Steigung verlängert " &
                           "und auf 0 bis " & Fmt(j.Length * 10.0) &
                           " mm beschnitten; Drehrichtung geprüft.")
            Return helix
        Catch ex As Exception
            Throw New InvalidOperationException(
                j.Name & " | " & stage & ": " & ex.Message, ex)
        Finally
            If doc IsNot Nothing Then
                Try
                    ' Close(True) skips saving. A failure to close is only logged, so it does not
                    ' hide the original exception or the result.
                    doc.Close(True)
                Catch closeEx As Exception
                    log.AppendLine("Werkzeugdokument konnte nicht geschlossen werden: " &
                                   closeEx.Message)
                End Try
            End If
        End Try
    End Function

    ''' Creates a closed R/Z profile segment in the cross-section plane.
    Private Function Polygon(app As Inventor.Application,
                             cd As Inventor.PartComponentDefinition,
                             plane As Inventor.WorkPlane,
                             j As ThreadJob,
                             radial As Inventor.Vector,
                             coords(,) As Double,
                             ByRef sk As Inventor.PlanarSketch,
                             ByRef axisLine As Inventor.SketchLine) As Inventor.Profile
        sk = cd.Sketches.Add(plane, False)
        Dim pts As New List(Of Inventor.Point2d)
        Dim g As Inventor.TransientGeometry = app.TransientGeometry
        For i As Integer = 0 To coords.GetLength(0) - 1
            Dim r As Double = coords(i, 0)
            Dim z As Double = coords(i, 1)
            Dim p As Inventor.Point = g.CreatePoint(
                j.Origin.X + radial.X * r + j.Axis.X * z,
                j.Origin.Y + radial.Y * r + j.Axis.Y * z,
                j.Origin.Z + radial.Z * r + j.Axis.Z * z)
            pts.Add(sk.ModelToSketchSpace(p))
        Next
        Dim first As Inventor.SketchLine = sk.SketchLines.AddByTwoPoints(pts(0), pts(1))
        Dim current As Inventor.SketchLine = first
        For i As Integer = 2 To pts.Count - 1
            ' Each line starts at the previous line's end sketch point instead of a new point, so
            ' the profile edges stay connected.
            current = sk.SketchLines.AddByTwoPoints(current.EndSketchPoint, pts(i))
        Next
        sk.SketchLines.AddByTwoPoints(current.EndSketchPoint, first.StartSketchPoint)
        Dim tip As Inventor.Point = j.Origin.Copy()
        tip.TranslateBy(j.Axis)
        axisLine = sk.SketchLines.AddByTwoPoints(
            sk.ModelToSketchSpace(j.Origin), sk.ModelToSketchSpace(tip))
        axisLine.Construction = True
        Return sk.Profiles.AddForSolid(True)
    End Function

    ''' <summary>
    ''' Confirms a cut left one solid and removed material. It requires the new volume to be below
    ''' before − max(1e-10, before·1e-9). For example, before = 10 cm³ requires a drop of more than
    ''' 1e-8 cm³.
    ''' </summary>
    Private Sub VerifyCut(doc As Inventor.PartDocument, before As Double, log As StringBuilder)
        Need(doc.Update2(False), "Geometry could not be updated.")
        Dim cd As Inventor.PartComponentDefinition = doc.ComponentDefinition
        Need(cd.SurfaceBodies.Count = 1 AndAlso cd.SurfaceBodies(1).IsSolid,
             "The cut split the solid body.")
        Dim after As Double = cd.SurfaceBodies(1).Volume(0.000001)
        Need(after > 0 AndAlso after < before - Math.Max(0.0000000001, before * 0.000000001),
             "The cut removed no material.")
        CheckPersistentBody(cd.SurfaceBodies(1), log, "Gewindeschnitt")
    End Sub

    ''' <summary>
    ''' Measures the coil's handedness from its edges. It returns 1 or −1 when one edge gives three
    ''' agreeing samples, and 0 otherwise. At each sample the radial offset from the axis gives the
    ''' axial rate ax2 and the angular rate aphi = ((r × r′)·axis)/|r|². Their ratio gives the
    ''' pitch.
    ''' </summary>
    Private Function HelixHand(coil As Inventor.CoilFeature, j As ThreadJob) As Integer
        Dim seen As New HashSet(Of Integer)
        For Each face As Inventor.Face In coil.Faces
            For Each e As Inventor.Edge In face.Edges
                ' Straight and circular edges cannot be helical, and an edge shared by two faces
                ' is evaluated only once.
                If seen.Contains(e.TransientKey) OrElse
                   e.GeometryType = Inventor.CurveTypeEnum.kLineSegmentCurve OrElse
                   e.GeometryType = Inventor.CurveTypeEnum.kCircleCurve Then Continue For
                seen.Add(e.TransientKey)
                Try
                    Dim ev As Inventor.CurveEvaluator = e.Evaluator
                    Dim p0 As Double = 0.0, p1 As Double = 0.0
                    ev.GetParamExtents(p0, p1)
                    ' The samples are taken at 20%, 50% and 80% of the parameter range, which
                    ' keeps them away from the edge's end points.
                    Dim params() As Double = {p0 + 0.2 * (p1 - p0), p0 + 0.5 * (p1 - p0), p0 + 0.8 * (p1 - p0)}
                    Dim points() As Double = {}
                    Dim derivs() As Double = {}
                    ev.GetPointAtParam(params, points)
                    ev.GetFirstDerivatives(params, derivs)
                    Dim sign As Integer = 0, n As Integer = 0
                    For i As Integer = 0 To 2
                        Dim x As Double = points(3 * i) - j.Origin.X
                        Dim y As Double = points(3 * i + 1) - j.Origin.Y
                        Dim z As Double = points(3 * i + 2) - j.Origin.Z
                        Dim ax As Double = x * j.Axis.X + y * j.Axis.Y + z * j.Axis.Z
                        x -= ax * j.Axis.X : y -= ax * j.Axis.Y : z -= ax * j.Axis.Z
                        Dim d2 As Double = x * x + y * y + z * z
                        If d2 <= 0.00000001 Then Continue For
                        Dim radius As Double = Math.Sqrt(d2)
                        ' Samples outside Minor − 0.003 … Major + 0.003 are not on the thread
                        ' flanks and are skipped.
                        If radius < j.MinorRadius - 0.003 OrElse
                           radius > j.MajorRadius + 0.003 Then Continue For
                        Dim dx As Double = derivs(3 * i)
                        Dim dy As Double = derivs(3 * i + 1)
                        Dim dz As Double = derivs(3 * i + 2)
                        Dim ax2 As Double = dx * j.Axis.X + dy * j.Axis.Y + dz * j.Axis.Z
                        Dim aphi As Double = ((y * dz - z * dy) * j.Axis.X +
                                              (z * dx - x * dz) * j.Axis.Y +
                                              (x * dy - y * dx) * j.Axis.Z) / d2
                        If Math.Abs(ax2) < 0.000000001 OrElse
                           Math.Abs(aphi) < 0.000000001 Then Continue For
                        Dim measuredPitch As Double =
                            Math.Abs(2.0 * Math.PI * ax2 / aphi)
                        ' An edge counts only if its measured pitch lies within 2% of j.Pitch. For
                        ' example, ax2 = 0.15 and aphi = 2π give 0.15.
                        If Math.Abs(measuredPitch - j.Pitch) > j.Pitch * 0.02 Then Continue For
                        ' A positive product means the edge advances along the axis while turning
                        ' positively about it, giving +1. One disagreeing sign makes the whole
                        ' result 0.
                        Dim itemSign As Integer = Math.Sign(ax2 * aphi)
                        If sign <> 0 AndAlso itemSign <> sign Then Return 0
                        sign = itemSign
                        n += 1
                    Next
                    If n = 3 Then Return sign
                Catch
                End Try
            Next
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Exports the part as a binary STL and checks that its extents agree with the body's bounding
    ''' box. The box is converted from cm to mm, so the export is expected to be in millimetres.
    ''' </summary>
    Private Sub ExportAndVerifySTL(app As Inventor.Application,
                                   doc As Inventor.PartDocument,
                                   path As String,
                                   log As StringBuilder)
        Dim translator = CType(app.ApplicationAddIns.ItemById(
            "{533E9A98-FC3B-11D4-8E7E-0010B541CD80}"), Inventor.TranslatorAddIn)
        If Not translator.Activated Then translator.Activate()
        Dim context As Inventor.TranslationContext =
            app.TransientObjects.CreateTranslationContext()
        context.Type = Inventor.IOMechanismEnum.kFileBrowseIOMechanism
        Dim options As Inventor.NameValueMap = app.TransientObjects.CreateNameValueMap()
        Need(translator.HasSaveCopyAsOptions(doc, context, options),
             "The STL exporter is unavailable.")
        options.Value("Resolution") = 0
        options.Value("ExportUnits") = 5
        options.Value("OutputFileType") = 0
        options.Value("ExportFileStructure") = 0
        options.Value("ExportColor") = False
        Dim medium As Inventor.DataMedium = app.TransientObjects.CreateDataMedium()
        medium.FileName = path
        translator.SaveCopyAs(doc, context, options, medium)
        Need(File.Exists(path), "The STL file is missing.")

        Dim minV(2) As Double
        Dim maxV(2) As Double
        For i As Integer = 0 To 2
            minV(i) = Double.PositiveInfinity
            maxV(i) = Double.NegativeInfinity
        Next
        Dim count As UInteger
        Dim bodyBox As Inventor.Box
        Dim bodyDimensions() As Double
        Using reader As New BinaryReader(File.OpenRead(path))
            ' A binary STL has an 80-byte header and a 32-bit triangle count, then 50 bytes per
            ' triangle. Requiring the exact length 84 + 50·count rejects text or truncated files.
            Need(reader.BaseStream.Length > 84, "The STL file is empty.")
            reader.ReadBytes(80)
            count = reader.ReadUInt32()
            Need(count > 0 AndAlso
                 reader.BaseStream.Length = 84 + 50L * count,
                 "The binary STL format or triangle count is invalid.")
            ' Each triangle has 12 bytes of normal, which are skipped, then nine single-precision
            ' vertex coordinates, then a 2-byte attribute count.
            For triangle As Long = 1 To count
                reader.ReadBytes(12)
                For vertex As Integer = 1 To 3
                    For axis As Integer = 0 To 2
                        Dim value As Double = reader.ReadSingle()
                        Need(Not Double.IsNaN(value) AndAlso
                             Not Double.IsInfinity(value),
                             "The STL contains invalid coordinates.")
                        minV(axis) = Math.Min(minV(axis), value)
                        maxV(axis) = Math.Max(maxV(axis), value)
                    Next
                Next
                reader.ReadUInt16()
            Next
        End Using
        bodyBox = doc.ComponentDefinition.SurfaceBodies(1).PreciseRangeBox
        bodyDimensions = {
            (bodyBox.MaxPoint.X - bodyBox.MinPoint.X) * 10.0,
            (bodyBox.MaxPoint.Y - bodyBox.MinPoint.Y) * 10.0,
            (bodyBox.MaxPoint.Z - bodyBox.MinPoint.Z) * 10.0}
        For axis As Integer = 0 To 2
            Dim stlExtent As Double = maxV(axis) - minV(axis)
            ' The tolerance is max(0.1 mm, 1%). For example, a 25 mm extent may differ by 0.25 mm,
            ' and a 5 mm extent by 0.1 mm. A zero body extent also fails the check.
            Need(bodyDimensions(axis) > 0.0 AndAlso
                 Math.Abs(stlExtent - bodyDimensions(axis)) <=
                 Math.Max(0.1, bodyDimensions(axis) * 0.01),
                 "STL dimensions do not match the IPT body in millimetres.")
        Next
        log.AppendLine("STL bestätigt: " & count.ToString() &
                       " Dreiecke; Körperabmessungen in mm geprüft. " &
                       "Dies ist keine vollständige Netz-/Passungsprüfung.")
    End Sub

    ''' <summary>
    ''' Every check in this module goes through this helper, so a failed condition throws
    ''' InvalidOperationException with the given message.
    ''' </summary>
    Private Sub Need(condition As Boolean, message As String)
        If Not condition Then Throw New InvalidOperationException(message)
    End Sub

    Private Function ParseNumber(text As String) As Double
        ' Commas become dots before invariant parsing, so "12,5" and "12.5" both give 12.5.
        Return Double.Parse(text.Replace(",", "."), CultureInfo.InvariantCulture)
    End Function

    Private Function Fmt(number As Double) As String
        ' Prints up to six decimals with no trailing zeros, so 1.5 gives "1.5" and 2 gives "2",
        ' whatever the current culture is.
        Return number.ToString("0.######", CultureInfo.InvariantCulture)
    End Function
End Module
