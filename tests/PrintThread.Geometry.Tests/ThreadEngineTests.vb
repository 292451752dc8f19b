Public NotInheritable Class ThreadEngineTests
    Implements IClassFixture(Of EngineFixture)

    ''' <summary>
    ''' Looked up beside the test assembly, so the file must be copied to the build output.
    ''' </summary>
    Private Shared ReadOnly Bolt As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Bolt.ipt")
    ' A rod along z, 25 mm long with an M8 thread at its top, whose foot lies 20 km up: its STL
    ' corners in single precision are 2 mm apart there.
    Private Const FarRod = "{""Bodies"": [{""Volume"": 1.2566370614359, ""RangeBox"": {""MinPoint"": {""X"": -0.4, ""Y"": -0.4, ""Z"": 2000000}, ""MaxPoint"": {""X"": 0.4, ""Y"": 0.4, ""Z"": 2000002.5}}, " &
        """Faces"": [{""SurfaceType"": ""kCylinderSurface"", ""BasePoint"": {""X"": 0, ""Y"": 0, ""Z"": 2000000}, ""Axis"": {""X"": 0, ""Y"": 0, ""Z"": 1}, ""Radius"": 0.4, ""Low"": 0, ""High"": 2.5}]}], " &
        """Features"": [{""Kind"": ""Thread"", ""Name"": ""Thread1"", ""ThreadDepth"": {""Value"": 2}, ""ThreadOffset"": {""Value"": 0}, ""ThreadedFaces"": [1], ""StartEdges"": [{""Face"": 1, ""Edge"": 2}], " &
        """ThreadInfo"": {""ThreadDesignation"": ""M8x1.25"", ""ThreadType"": ""ISO Metric profile"", ""Pitch"": 1.25, ""Metric"": true, ""RightHanded"": true, " &
        """ThreadBasePoints"": [{""X"": 0, ""Y"": 0, ""Z"": 2000002.5}], ""ThreadDirection"": {""X"": 0, ""Y"": 0, ""Z"": -1}}}]}"
    ' A rod along z, 25 mm long, and an M8 thread 20 mm down from its top.
    Private Const Rod = "{""Bodies"": [{""Volume"": 1.2566370614359, ""RangeBox"": {""MinPoint"": {""X"": -0.4, ""Y"": -0.4, ""Z"": 0}, ""MaxPoint"": {""X"": 0.4, ""Y"": 0.4, ""Z"": 2.5}}, " &
        """Faces"": [{""SurfaceType"": ""kCylinderSurface"", ""BasePoint"": {""X"": 0, ""Y"": 0, ""Z"": 0}, ""Axis"": {""X"": 0, ""Y"": 0, ""Z"": 1}, ""Radius"": 0.4, ""Low"": 0, ""High"": 2.5}]}], ""Features"": ["
    ''' <summary>
    ''' Feature object spliced into Rod, whose Features array is left open: "]}" closes it. Two
    ''' copies joined by ", " put two threads on the same face, which the setup reports as a
    ''' conflict.
    ''' </summary>
    Private Const M8Thread = "{""Kind"": ""Thread"", ""Name"": ""Thread"", ""ThreadDepth"": {""Value"": 2}, ""ThreadOffset"": {""Value"": 0}, ""ThreadedFaces"": [1], ""StartEdges"": [{""Face"": 1, ""Edge"": 2}], " &
        """ThreadInfo"": {""ThreadDesignation"": ""M8x1.25"", ""ThreadType"": ""ISO Metric profile"", ""Pitch"": 1.25, ""Metric"": true, ""RightHanded"": true, " &
        """ThreadBasePoints"": [{""X"": 0, ""Y"": 0, ""Z"": 2.5}], ""ThreadDirection"": {""X"": 0, ""Y"": 0, ""Z"": -1}}}"
    Private ReadOnly kit As EngineFixture

    Public Sub New(fixture As EngineFixture)
        kit = fixture
    End Sub

    <Fact>
    Public Sub The_bolt_becomes_an_IPT_with_the_marker_and_an_STL_verified_in_millimetres()
        Dim app = EngineFixture.StartInventor(Bolt)

        ' A paid account; "Create print copy" is clicked in the setup, then "Close" on the result
        ' window.
        Dim run = kit.CreatePrintCopy(app, True, "Create print copy", "Close")

        ' The newline checks that a control's text ends right after "selected", not merely that it
        ' contains the phrase.
        Assert.Contains("1 threads selected" & Environment.NewLine, run.Shown)
        Assert.Contains("1 selected thread locations ready; 0 features deselected. Output: IPT + STL (high resolution / mm).", run.Shown)
        Assert.Contains("Internal +0.15 mm · External −0.15 mm", run.Shown)
        Assert.Contains("1 thread locations created · IPT + STL", run.Shown)
        ' Saved sorts by ordinal, so the IPT comes before the STL here.
        Assert.Equal({"Bolt_3D_Threads.ipt", "Bolt_3D_Threads_mm.stl"}, Saved(run.Root))
        Dim folder = Assert.Single(Directory.GetDirectories(run.Root))
        ' The part name is followed by digit groups of eight, six and three.
        Assert.Matches("^Bolt_\d{8}_\d{6}_\d{3}$", Path.GetFileName(folder))
        Dim copy = DirectCast(app.Documents.Open(Path.Combine(folder, "Bolt_3D_Threads.ipt")), PartDocument)
        Assert.True(copy.AttributeSets.NameIsUsed("LA_3D_THREAD_CONVERTED"))
        Dim box = copy.ComponentDefinition.SurfaceBodies(1).PreciseRangeBox
        Dim bounds = {box.MinPoint.X, box.MinPoint.Y, box.MinPoint.Z, box.MaxPoint.X, box.MaxPoint.Y, box.MaxPoint.Z}
        Dim extents = StlExtents(Path.Combine(folder, "Bolt_3D_Threads_mm.stl"))
        ' The body box is in the same units as the rod JSON, where 2.5 means 25 mm. Times 10 it
        ' must match the STL's millimetre extents to 4 decimals, e.g. a max z of 2.5 against 25.
        For i = 0 To 5
            Assert.Equal(bounds(i) * 10, extents(i), 4)
        Next
    End Sub

    <Fact>
    Public Sub A_thread_unticked_with_one_click_is_left_out_of_the_print_copy()
        Dim app = EngineFixture.StartInventor(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plate.ipt"))

        ' "Hole2" clicks the Generate box of the grid row whose feature is Hole2, unticking it
        ' before the copy is created.
        Dim run = kit.CreatePrintCopy(app, True, "Hole2", "Create print copy", "Close")

        Assert.Contains("2 threads selected" & Environment.NewLine, run.Shown)
        Assert.Contains("2 thread locations created · IPT + STL", run.Shown)
        ' Reads the single saved IPT as text and requires that DRARETRA_3 is absent from it.
        Assert.DoesNotContain("DRARETRA_3", File.ReadAllText(Directory.GetFiles(run.Root, "*.ipt", SearchOption.AllDirectories).Single()))
    End Sub

    <Theory>
    <InlineData(Nothing, 30, "Open an IPT first.")>
    <InlineData("{}", 29, "This rule requires Inventor 2026.")>
    <InlineData("{""AttributeSets"": [{""Name"": ""LA_3D_THREAD_CONVERTED""}]}", 30, "This print copy has already been converted. Start from the original.")>
    <InlineData("{""Bodies"": [{""Volume"": 1}, {""Volume"": 1}]}", 30, "Exactly one solid body is required.")>
    Public Sub A_refused_part_is_named_in_the_cancelled_result_and_nothing_is_saved(part As String, inventorMajor As Integer, message As String)
        ' A null part opens no document. Otherwise the JSON is written to a new Part.ipt.
        Dim app = EngineFixture.StartInventor(If(part Is Nothing, Nothing, Written(part)))
        ' Set after start-up, so only the version check sees 29.
        app.SoftwareVersion.Major = inventorMajor

        Dim run = kit.CreatePrintCopy(app, True, "Create print copy", "Close")

        Assert.Contains("3D Print Thread – Generation cancelled", run.Shown)
        Assert.Contains(message, run.Shown)
        Assert.Empty(Saved(run.Root))
    End Sub

    ''' <summary>
    ''' Rod &amp; "]}" closes the Features array empty, so the part has no thread.
    ''' </summary>
    <Theory>
    <InlineData(Rod & "]}", "No thread detected. Add a thread.", "Select at least one thread or add a manual thread.", "Check details", "3D Print Thread – Check details")>
    <InlineData(Rod & M8Thread & ", " & M8Thread & "]}", "2 conflicting threads · Please check", "Gewindebereiche überschneiden sich", "Show conflict", "Current row 1")>
    Public Sub A_selection_that_cannot_be_generated_is_named_in_the_setup_and_cannot_be_created(part As String, description As String, report As String, notice As String, noticeShows As String)
        ' The notice's button is pressed twice: a second conflict is the next row.
        Dim run = kit.CreatePrintCopy(EngineFixture.StartInventor(Written(part)), True, notice, notice, "Close", "Close", "Cancel")

        ' The report and notice texts must show up, yet nothing may be generated or cancelled.
        Assert.Contains(description & Environment.NewLine, run.Shown)
        Assert.Contains(report, run.Shown)
        Assert.Contains(noticeShows & Environment.NewLine, run.Shown)
        Assert.DoesNotContain("Generation cancelled", run.Shown)
        Assert.Empty(Saved(run.Root))
    End Sub

    <Fact>
    Public Sub A_folder_chosen_in_the_setup_receives_the_copy_and_is_remembered()
        ' Created under kit.Root, so the fixture's Dispose deletes it.
        Dim chosen = Directory.CreateDirectory(Path.Combine(kit.Root, Path.GetRandomFileName())).FullName

        ' "Choose folder" opens a folder browser. The fixture selects the rooted answer in its
        ' tree, then clicks "OK".
        Dim run = kit.CreatePrintCopy(EngineFixture.StartInventor(Bolt), True, "Choose folder", chosen, "OK", "Create print copy", "Close")

        ' The choice is stored in the user settings, beyond this run.
        Assert.Equal(chosen, UserSettingsService.GetOutputRoot())
        Assert.Empty(Saved(run.Root))
        Assert.Equal({"Bolt_3D_Threads.ipt", "Bolt_3D_Threads_mm.stl"}, Saved(chosen))
    End Sub

    <Fact>
    Public Sub Generation_is_blocked_before_any_dialog_while_the_account_is_unpaid()
        Dim run = kit.CreatePrintCopy(EngineFixture.StartInventor(Bolt), False, "Create print copy", "Close")

        Assert.StartsWith("Generation blocked", run.Shown)
        ' No folder may be created either, not just no files, so nothing was started.
        Assert.Empty(Directory.GetFileSystemEntries(run.Root))
    End Sub

    <Fact>
    Public Sub A_cancelled_setup_saves_nothing_and_returns_to_the_source()
        Dim app = EngineFixture.StartInventor(Bolt)

        Dim run = kit.CreatePrintCopy(app, True, "Cancel")

        Assert.Contains("Create print copy", run.Shown)
        ' The source is the only open document and is active again, so no copy is left open.
        Assert.Same(Assert.Single(app.Documents), app.ActiveDocument)
        Assert.Equal(Bolt, app.ActiveDocument.FullFileName)
        Assert.Empty(Saved(run.Root))
    End Sub

    <Theory>
    <InlineData(True, "Thread 1/1: Thread1 #1", "An empty part template is required for the thread tool.")>
    <InlineData(False, "Export STL and verify millimetres", "STL dimensions do not match the IPT body in millimetres.", "Part_3D_Threads.ipt")>
    Public Sub A_failure_half_way_names_its_step_and_leaves_no_temporary_STL(bodyInTemplate As Boolean, stepName As String, message As String, ParamArray kept As String())
        ' The rod lies 20 km up. There, single-precision STL corners are 2 mm apart, so the
        ' millimetre check fails unless an earlier step fails first.
        Dim app = EngineFixture.StartInventor(Written(FarRod))
        ' The default template, which the thread tool starts from, holding a body.
        Dim template = app.FileManager.GetTemplateFile(DocumentTypeEnum.kPartDocumentObject)
        ' A body in the default template makes the thread tool fail at the first thread, before
        ' any export.
        If bodyInTemplate Then
            Directory.CreateDirectory(Path.GetDirectoryName(template))
            File.WriteAllText(template, "{""Bodies"": [{""Volume"": 1}]}")
        End If

        ' Declared outside Try so its results can be checked after the template is removed.
        Dim run As (Shown As String, Root As String)
        Try
            run = kit.CreatePrintCopy(app, True, "Create print copy", "Close")
        Finally
            ' The template file is shared by every test, so it is deleted even when the run
            ' throws.
            If bodyInTemplate Then File.Delete(template)
        End Try

        ' vbCrLf ends the step line, so the whole step name must match.
        Assert.Contains("Step: " & stepName & vbCrLf, run.Shown)
        Assert.Contains(message, run.Shown)
        ' kept is empty in the template case. In the export case the IPT stays but the temporary
        ' STL is gone.
        Assert.Equal(kept, Saved(run.Root))
    End Sub

    ''' <summary>Part.ipt with the text, in a new folder.</summary>
    Private Function Written(json As String) As String
        ' A new folder per call lets every part be named Part.ipt without clashes.
        Dim part = Path.Combine(Directory.CreateDirectory(Path.Combine(kit.Root, Path.GetRandomFileName())).FullName, "Part.ipt")
        File.WriteAllText(part, json)
        Return part
    End Function

    ''' <summary>The names of the files below the output root, in order.</summary>
    Private Shared Function Saved(root As String) As String()
        ' An ordinal sort keeps the order independent of the current culture.
        Return Directory.GetFiles(root, "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>Minimum then maximum x, y, z over the vertices of a binary STL.</summary>
    Private Shared Function StlExtents(path As String) As Double()
        ' Starting from the opposite extremes lets the first vertex set every minimum and maximum.
        Dim extents = {Double.MaxValue, Double.MaxValue, Double.MaxValue, Double.MinValue, Double.MinValue, Double.MinValue}
        Using reader As New BinaryReader(File.OpenRead(path))
            ' Skips the 80-byte header.
            reader.ReadBytes(80)
            ' The triangle count is a UInt32; a Long loop variable holds any value of it.
            For triangle As Long = 1 To reader.ReadUInt32()
                reader.ReadBytes(12)
                ' Nine singles: three corners of x, y, z. corner Mod 3 picks the axis, e.g. corner
                ' 5 updates z at indices 2 and 5.
                For corner = 0 To 8
                    Dim value As Double = reader.ReadSingle()
                    extents(corner Mod 3) = Math.Min(extents(corner Mod 3), value)
                    extents(3 + corner Mod 3) = Math.Max(extents(3 + corner Mod 3), value)
                Next
                ' Skips each triangle's 2-byte attribute field; a triangle thus takes 12 + 36 + 2
                ' = 50 bytes.
                reader.ReadUInt16()
            Next
            ' The file must end exactly after the triangles: 84 + 50 × count bytes, e.g. 184 for
            ' two triangles.
            Assert.Equal(reader.BaseStream.Length, reader.BaseStream.Position)
        End Using
        Return extents
    End Function
End Class
