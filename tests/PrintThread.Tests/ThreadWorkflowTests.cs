/*
 * Tests ThreadWorkflow's validation order and call sequence in a temp folder holding empty
 * src.ipt, exists.ipt and exists.stl files. One fake serves as engine, copy gateway and working
 * copy and logs every call. Each validation row passes the earlier rules and breaks the next one.
 * Execution tests compare the log against the expected steps, including how far a refused run
 * gets.
 */
using PrintThread.Core;

namespace PrintThread.Tests;

public sealed class ThreadWorkflowTests : IDisposable
{
    /// <summary>
    /// A fresh folder for each test instance, deleted with its contents in Dispose.
    /// </summary>
    private readonly string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
    private readonly List<string> log = [];

    public ThreadWorkflowTests()
    {
        File.WriteAllText(In("src.ipt"), "");
        File.WriteAllText(In("exists.ipt"), "");
        File.WriteAllText(In("exists.stl"), "");
    }

    public void Dispose() => Directory.Delete(folder, true);

    private string In(string name) => Path.Combine(folder, name);

    /// <summary>
    /// A blank source and a null or empty STL path stay as given rather than being joined to the
    /// folder. A null selection becomes a null list, an empty one becomes no entries, and anything
    /// else becomes one entry. The side is cast unchecked, so 9 is an undefined ThreadSide.
    /// </summary>
    private ThreadRequest Request(string source = "src.ipt", string output = "out.ipt", string? stl = "out.stl", int side = 0, double clearance = 0.2, string? selection = "thread 1") =>
        new(source.Trim().Length == 0 ? source : In(source), In(output), stl is null || stl.Length == 0 ? stl : In(stl), (ThreadSide)side, clearance,
            selection is null ? null! : selection.Length == 0 ? [] : [selection]);

    /// <summary>
    /// Clearance accepts 0 to 2 inclusive and rejects NaN. The same-file check ignores case and
    /// runs before the source must exist. A null STL path skips export and passes, while an empty
    /// one is refused.
    /// </summary>
    [Theory]
    [InlineData(" ", "out.txt", "", 9, double.NaN, null, "Source and new IPT paths are required.")]
    [InlineData("src.ipt", "out.txt", "", 9, double.NaN, null, "Choose internal or external threads.")]
    [InlineData("src.ipt", "out.txt", "", 1, double.NaN, null, "Radial clearance must be between 0 and 2 mm.")]
    [InlineData("src.ipt", "out.txt", "", 1, -0.01, null, "Radial clearance must be between 0 and 2 mm.")]
    [InlineData("src.ipt", "out.txt", "", 1, 2.01, null, "Radial clearance must be between 0 and 2 mm.")]
    [InlineData("src.ipt", "out.txt", "", 1, 2, null, "Select at least one supported thread feature.")]
    [InlineData("src.ipt", "out.txt", "", 0, 0, "", "Select at least one supported thread feature.")]
    [InlineData("src.ipt", "out.txt", "", 0, 0, " ", "Select at least one supported thread feature.")]
    [InlineData("missing.ipt", "out.txt", "", 0, 0, "t", "Source and working copy must be IPT files.")]
    [InlineData("src.ipt", "SRC.IPT", "", 0, 0, "t", "The source cannot be the working copy.")]
    [InlineData("missing.ipt", "exists.ipt", "", 0, 0, "t", "Save the source IPT before continuing.")]
    [InlineData("src.ipt", "exists.ipt", "", 0, 0, "t", "The new IPT path already exists.")]
    [InlineData("src.ipt", "none/out.ipt", "", 0, 0, "t", "IPT output folder must exist.")]
    [InlineData("src.ipt", "out.ipt", "", 0, 0, "t", "STL export requires a new .stl path.")]
    [InlineData("src.ipt", "out.ipt", "out.txt", 0, 0, "t", "STL export requires a new .stl path.")]
    [InlineData("src.ipt", "out.ipt", "exists.stl", 0, 0, "t", "The STL path already exists.")]
    [InlineData("src.ipt", "out.ipt", "none/out.stl", 0, 0, "t", "STL output folder must exist.")]
    [InlineData("src.ipt", "out.ipt", null, 0, 0, "t", null)]
    public void Validate_applies_its_rules_in_order(string source, string output, string? stl, int side, double clearance, string? selection, string? message) =>
        Assert.Equal(message, Record.Exception(() => ThreadWorkflow.Validate(Request(source, output, stl, side, clearance, selection)))?.Message);

    [Fact]
    public void Execute_copies_checks_generates_saves_then_exports()
    {
        var parts = new RecordingParts(log);

        var result = new ThreadWorkflow(parts, parts).Execute(Request(), true);

        // Engine availability is read first, and the copy's FilePath is checked before generating;
        // dispose runs last.
        Assert.Equal(["engine", "copy src.ipt out.ipt", "path check", "generate", "save", "export out.stl", "dispose"], log);
        Assert.Equal(new ThreadResult(In("out.ipt"), In("out.stl")), result);
    }

    /// <summary>
    /// Unlicensed runs touch no part, and validation comes after the engine check. A copy that
    /// reports the source path is refused after the path check and is still disposed.
    /// </summary>
    [Theory]
    [InlineData(false, false, "", null, "Online license validation is required.", "")]
    [InlineData(true, false, "", null, "no engine", "engine")]
    [InlineData(true, true, "", null, "Source and new IPT paths are required.", "engine")]
    [InlineData(true, true, "src.ipt", "src.ipt", "Copy adapter returned an unexpected document; generation stopped.", "engine,copy src.ipt out.ipt,path check,dispose")]
    public void Execute_stops_at_the_first_refusal(bool licensed, bool available, string source, string? copyPath, string message, string steps)
    {
        // copyPath overrides the path the working copy reports.
        var parts = new RecordingParts(log, available, copyPath is null ? null : In(copyPath));

        Assert.Equal(message, Record.Exception(() => new ThreadWorkflow(parts, parts).Execute(Request(source), licensed))?.Message);
        Assert.Equal(steps, string.Join(",", log));
    }

    /// <summary>The caller's engine, copy gateway and working copy, noting each call.</summary>
    private sealed class RecordingParts(List<string> log, bool available = true, string? copyPath = null) : IThreadEngine, IPartCopyGateway, IWorkingCopy
    {
        /// <summary>
        /// Empty until CreateIndependentCopy runs.
        /// </summary>
        private string path = "";

        public bool IsAvailable
        {
            get
            {
                log.Add("engine");
                return available;
            }
        }

        public string AvailabilityMessage => "no engine";

        public string FilePath
        {
            get
            {
                log.Add("path check");
                return path;
            }
        }

        public IWorkingCopy CreateIndependentCopy(string sourceIpt, string newIptPath)
        {
            log.Add($"copy {Path.GetFileName(sourceIpt)} {Path.GetFileName(newIptPath)}");
            // Reports the override when one is set, so a test can fake a copy that points at
            // another document.
            path = copyPath ?? newIptPath;
            // Returns itself, so the copy's FilePath, Save, ExportStl and Dispose calls land in
            // the same log.
            return this;
        }

        public void Generate(IWorkingCopy workingCopy, ThreadRequest request) => log.Add("generate");
        public void Save() => log.Add("save");
        public void ExportStl(string newPath) => log.Add("export " + Path.GetFileName(newPath));
        public void Dispose() => log.Add("dispose");
    }
}
