/*
 * Checks the user settings service against real files on disk. Loading falls back to a default
 * output root under the documents folder and an empty slicer path, and trims the stored values.
 * Saving overwrites in place. Folder picks apply only when accepted, and the write probe rejects
 * blank or unwritable folders with fixed messages.
 */
using PrintThread.AddIn;

namespace PrintThread.Tests;

public sealed class UserSettingsServiceTests : TempFolderTest
{
    private const string Documents = "/home/user/Documents";
    /// <summary>
    /// Expected output root whenever the stored one is missing, damaged or blank.
    /// </summary>
    private static readonly string DefaultRoot = Path.Combine(Documents, "Inventor_3D_Druck");

    /// <summary>
    /// The blank OutputRoot case also drops its slicer path, so a stored file is kept or discarded
    /// as a whole.
    /// </summary>
    [Theory]
    [InlineData(null, null, "")]
    [InlineData("{ damaged", null, "")]
    [InlineData("null", null, "")]
    [InlineData("""{"OutputRoot":" ","SlicerExecutable":"/opt/slicer"}""", null, "")]
    [InlineData("""{"OutputRoot":"  /prints  ","SlicerExecutable":" /opt/slicer "}""", "/prints", "/opt/slicer")]
    [InlineData("""{"OutputRoot":"/prints"}""", "/prints", "")]
    public void Load_trims_the_stored_settings_and_falls_back_to_defaults(string? json, string? root, string slicer)
    {
        // A null json writes no file, which covers the missing-file case.
        if (json is not null) File.WriteAllText(In("settings.json"), json);

        Assert.Equal(new PrintThreadUserSettings(root ?? DefaultRoot, slicer), UserSettingsService.Load(In("settings.json"), Documents));
    }

    [Fact]
    public void Save_replaces_the_settings_that_Load_reads_back()
    {
        string path = Path.Combine(In("new"), "settings.json");
        // This first save must create the absent folder, and the second must overwrite its file.
        UserSettingsService.Save(path, new("/old", ""));
        var settings = new PrintThreadUserSettings("/prints", "/opt/slicer");

        UserSettingsService.Save(path, settings);

        Assert.Equal(settings, UserSettingsService.Load(path, Documents));
        // Only the settings file may remain, so saving leaves no temporary or backup file beside
        // it.
        Assert.Equal([path], Directory.GetFiles(In("new")));
    }

    [Theory]
    [InlineData(" /picked ", true, "/picked")]
    [InlineData("/picked", false, "/current")]
    [InlineData(" ", true, "/current")]
    [InlineData(null, true, "/current")]
    public void A_folder_choice_counts_only_when_accepted_and_not_blank(string? selected, bool accepted, string expected)
    {
        Assert.Equal(expected, UserSettingsService.ResolveFolderSelection("/current", selected, accepted));
    }

    [Fact]
    public void The_write_probe_creates_the_output_folder_and_leaves_nothing_in_it()
    {
        UserSettingsService.EnsureWritableOutputRoot(In("out/prints"));

        // The probe must remove the file it wrote.
        Assert.Empty(Directory.GetFileSystemEntries(In("out/prints")));
    }

    [Theory]
    [InlineData(" ", "Choose an output folder.")]
    [InlineData("/proc", "The selected output folder is not available or writable. Choose another folder.")]
    public void The_write_probe_refuses_a_blank_or_unwritable_folder(string folder, string message)
    {
        // On Linux, files cannot be created under /proc, so that case relies on a Linux test host.
        Assert.Equal(message, Assert.Throws<IOException>(() => UserSettingsService.EnsureWritableOutputRoot(folder)).Message);
    }
}
