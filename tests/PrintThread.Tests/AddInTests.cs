using System.Text;
using Inventor;
using PrintThread.AddIn;

namespace PrintThread.Tests;

/// <summary>A fresh folder under the temp path for each test, deleted afterwards.</summary>
public abstract class TempFolderTest : IDisposable
{
    /// <summary>
    /// A field initialiser, so it runs for every test-class instance. xUnit makes one instance per
    /// test case, which gives each theory row a fresh folder.
    /// </summary>
    protected readonly string Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;

    protected string In(string name) => Path.Combine(Folder, name);

    /// <summary>
    /// xUnit calls Dispose after each test. Deleting recursively removes whatever files the test
    /// wrote.
    /// </summary>
    public void Dispose() => Directory.Delete(Folder, true);
}

public sealed class AddInTests : TempFolderTest
{
    [Fact]
    public void Activate_registers_both_buttons_and_Deactivate_releases_them()
    {
        var inventor = new Inventor.Application();
        var panels = inventor.UserInterfaceManager.Ribbons["Part"].RibbonTabs["id_TabTools"].RibbonPanels;
        var definitions = inventor.CommandManager.ControlDefinitions;
        var addIn = new AddInServer();

        addIn.Activate(new ApplicationAddInSite(inventor), true);
        string[] buttons = ["Create print copy", "Subscription"];
        // The definitions must be listed in creation order, with "Create print copy" first, and
        // the panel's controls must follow the same order.
        Assert.Equal(buttons, definitions.Cast<ButtonDefinition>().Select(button => button.DisplayName));
        Assert.Equal(buttons, panels["PrintThread.Panel"].CommandControls.Cast<CommandControl>().Select(control => control.ControlDefinition.DisplayName));

        addIn.Deactivate();
        // Deactivate must leave both the definitions and the Tools tab's panels empty.
        Assert.Empty(definitions);
        Assert.Empty(panels);
    }

    /// <summary>
    /// The rows show that the heading follows the IPT and CanOpenSlicer follows the STL.
    /// OutputFolder is the STL's folder when the STL exists, otherwise the IPT's, and otherwise
    /// empty.
    /// </summary>
    [Theory]
    [InlineData(false, false, "No print copy created", "No output", null)]
    [InlineData(true, false, "Print copy created - STL failed", "IPT", "ipt")]
    [InlineData(false, true, "No print copy created", "STL", "stl")]
    [InlineData(true, true, "Print copy created", "IPT + STL", "stl")]
    public void The_output_result_follows_the_files_that_exist(bool ipt, bool stl, string heading, string label, string? folder)
    {
        // The two files sit in separate subfolders, so OutputFolder shows which file it was taken
        // from.
        string iptPath = Path.Combine(Directory.CreateDirectory(In("ipt")).FullName, "copy.ipt");
        string stlPath = Path.Combine(Directory.CreateDirectory(In("stl")).FullName, "copy.stl");
        if (ipt) File.WriteAllText(iptPath, "");
        if (stl) File.WriteAllText(stlPath, "");

        var result = OutputResult.FromPaths(iptPath, stlPath, 3);

        Assert.Equal((heading, label, stl), (result.Heading, result.OutputLabel, result.CanOpenSlicer));
        Assert.Equal(folder is null ? "" : In(folder), result.OutputFolder);
    }

    /// <summary>
    /// Each row leaves one argument valid and makes the other blank or non-existent. The failure
    /// message names the argument that is wrong.
    /// </summary>
    [Theory]
    [InlineData(" ", "part.stl", "Choose an installed slicer application first.")]
    [InlineData("missing", "part.stl", "Choose an installed slicer application first.")]
    [InlineData("slicer", " ", "The current STL file is unavailable. Create a new print copy first.")]
    [InlineData("slicer", "missing.stl", "The current STL file is unavailable. Create a new print copy first.")]
    public void The_slicer_start_needs_an_existing_slicer_and_STL(string slicer, string stl, string message)
    {
        File.WriteAllText(In("slicer"), "");
        File.WriteAllText(In("part.stl"), "");

        // Blank names are passed unchanged, so the blank check sees them. Every other name is
        // rooted in the test folder.
        string Given(string name) => name.Trim().Length == 0 ? name : In(name);

        var error = Assert.Throws<InvalidOperationException>(() => SlicerLauncher.BuildStartInfo(Given(slicer), Given(stl)));

        Assert.Equal(message, error.Message);
    }

    [Fact]
    public void The_slicer_starts_directly_with_the_STL_as_its_argument()
    {
        File.WriteAllText(In("slicer"), "");
        File.WriteAllText(In("my part.stl"), "");

        var info = SlicerLauncher.BuildStartInfo(In("slicer"), In("my part.stl"));

        // The STL path is quoted, so "my part.stl" stays one argument. UseShellExecute false means
        // the slicer file is started itself, not through a file association.
        Assert.Equal((In("slicer"), $"\"{In("my part.stl")}\"", false), (info.FileName, info.Arguments, info.UseShellExecute));
    }

    /// <summary>
    /// Only the first row, requested and full depth and mapped without oversize, extends to the
    /// longer 12.0. Any one condition failing keeps 8.0, and ShouldExtend must agree with the
    /// length chosen.
    /// </summary>
    [Theory]
    [InlineData(true, true, true, false, 12.0)]
    [InlineData(false, true, true, false, 8.0)]
    [InlineData(true, false, true, false, 8.0)]
    [InlineData(true, true, false, false, 8.0)]
    [InlineData(true, true, true, true, 8.0)]
    public void A_thread_extends_only_when_asked_full_depth_and_mapped_without_linked_oversize(bool requested, bool fullDepth, bool mapped, bool oversize, double length)
    {
        Assert.Equal(length == 12.0, ThreadExtentPolicy.ShouldExtend(requested, fullDepth, mapped, oversize));
        Assert.Equal(length, ThreadExtentPolicy.ResolveLength(8.0, 12.0, requested, fullDepth, mapped, oversize));
    }

    [Fact]
    public void One_of_many_concurrent_callers_holds_the_gate_until_it_ends()
    {
        var gate = new WorkflowGate();
        // The barrier releases all eight callers together, so their TryBegin calls overlap.
        // LongRunning gives each caller its own thread, so eight waiters cannot starve a small
        // thread pool.
        using var start = new Barrier(8);

        var callers = Enumerable.Range(0, 8).Select(_ => Task.Factory.StartNew(() => { start.SignalAndWait(); return gate.TryBegin(); }, TaskCreationOptions.LongRunning)).ToArray();
        var winners = callers.Count(caller => caller.Result);

        // Exactly one caller wins. The gate still reports running and refuses another TryBegin
        // until End.
        Assert.Equal((1, true, false), (winners, gate.IsRunning, gate.TryBegin()));
        gate.End();
        Assert.True(gate.TryBegin());
    }

    /// <summary>
    /// The second row drops lines containing token, password, secret, private key (even with two
    /// spaces), activation key, license or licence, in any case. The third row keeps "licensed" and
    /// "tokens". Rooted paths with a drive or UNC prefix become [REDACTED PATH], while "d:/x" and
    /// "a\b" stay.
    /// </summary>
    [Theory]
    [InlineData("ok\r\nLicense: X-1\r\nmore", "ok\nmore\n")]
    [InlineData("token=1\nPASSWORD x\nmy secret\nprivate  key\nActivation Key 9\nthe licence", "")]
    [InlineData("licensed parts\ntokens", "licensed parts\ntokens\n")]
    [InlineData("Saved C:\\Users\\x\\a.ipt ok\nshare \\\\server\\s\\b.stl\nkeep d:/x and a\\b", "Saved [REDACTED PATH]\nshare [REDACTED PATH]\nkeep d:/x and a\\b\n")]
    [InlineData(null, "\n")]
    public void Redact_drops_sensitive_lines_and_cuts_rooted_paths(string? raw, string redacted)
    {
        // Newlines are normalised so the expected strings hold on any platform. Passing raw! lets
        // the null row reach Redact.
        Assert.Equal(redacted, DiagnosticMailService.Redact(raw!).Replace(Environment.NewLine, "\n"));
    }

    [Fact]
    public void Prepare_saves_the_redacted_report_before_the_draft_names_it()
    {
        // The time carries a +01:00 offset. The file name and subject use the local 03:04:05, not
        // the UTC 02:04:05.
        var draft = DiagnosticMailService.Prepare("step 1\ntoken abc\nC:\\Users\\x", In("new"), new DateTimeOffset(2025, 1, 2, 3, 4, 5, TimeSpan.FromHours(1)));

        Assert.Equal(Path.Combine(In("new"), "PrintThread_Diagnostic_20250102_030405.txt"), draft.AttachmentPath);
        // The attachment is the redacted text in UTF-8 with no byte-order mark. The token line is
        // gone and the user path is cut.
        Assert.Equal(Encoding.UTF8.GetBytes(DiagnosticMailService.Redact("step 1\n[REDACTED PATH]")), File.ReadAllBytes(draft.AttachmentPath));
        Assert.Equal((DiagnosticMailService.Recipient, "3D Print Thread diagnostic 2025-01-02 03:04:05"), (draft.Recipient, draft.Subject));
        Assert.Contains("No CAD file or license data is attached.", draft.Body);
        // A blank folder is refused with ArgumentException.
        Assert.Throws<ArgumentException>(() => DiagnosticMailService.Prepare("x", " ", DateTimeOffset.Now));
    }
}
