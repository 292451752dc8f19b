using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using PrintThread.Licensing;

namespace PrintThread.AddIn
{
    internal sealed class RibbonIcon : AxHost
    {
        /// <summary>
        /// AxHost is subclassed only to reach its protected picture conversion; the empty class id
        /// is never used to host a control.
        /// </summary>
        private RibbonIcon() : base(string.Empty) { }

        public static object Load(int size)
        {
            using Stream iconStream = typeof(RibbonIcon).Assembly.GetManifestResourceStream("PrintThread.Printer.png")
                ?? throw new InvalidOperationException("The 3D Print Thread ribbon icon is missing.");
            using var source = Image.FromStream(iconStream);
            // The icon is redrawn at the requested size, for example 16 or 32 pixels, regardless
            // of the source image size.
            using var bitmap = new Bitmap(size, size);
            using (var graphics = Graphics.FromImage(bitmap))
            {
                graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                graphics.DrawImage(source, new Rectangle(0, 0, size, size));
            }

            // Converts the bitmap to the IPictureDisp form that COM ribbon buttons take.
            return GetIPictureDispFromPicture(bitmap);
        }
    }

    public static class SlicerLauncher
    {
        /// <summary>
        /// Build startup information for a slicer application and a specific STL file.
        /// </summary>
        public static ProcessStartInfo BuildStartInfo(string executable, string stlPath)
        {
            // Both checks run before launch so the user gets a specific message instead of a
            // generic start failure.
            if (string.IsNullOrWhiteSpace(executable) || !File.Exists(executable))
                throw new InvalidOperationException("Choose an installed slicer application first.");
            if (string.IsNullOrWhiteSpace(stlPath) || !File.Exists(stlPath))
                throw new InvalidOperationException("The current STL file is unavailable. Create a new print copy first.");

            // Passing an STL path as an argument lets the app open that file
            return new ProcessStartInfo(executable.Trim()) { UseShellExecute = false, ArgumentList = { stlPath } };
        }

        /// <summary>
        /// Start the slicer with the current STL file.
        /// </summary>
        public static void Open(string executable, string stlPath)
        {
            var info = BuildStartInfo(executable, stlPath);
            // Process.Start can return null without throwing, and that case is reported as a
            // failure here. Disposing releases the handle only; the slicer keeps running.
            using var process = Process.Start(info);
            if (process is null)
                throw new InvalidOperationException("The slicer could not be started.");
        }
    }

    public static class ThreadExtentPolicy
    {
        /// <summary>
        /// Extension needs all three conditions and no linked oversize; any one false keeps the
        /// captured length.
        /// </summary>
        public static bool ShouldExtend(bool extensionRequested, bool nativeFullDepth,
            bool manualMapping, bool linkedOversize) =>
            extensionRequested && nativeFullDepth && manualMapping && !linkedOversize;

        /// <summary>
        /// For example, with captured 8.0 and contiguous 12.0, it returns 12.0 only when
        /// ShouldExtend is true, otherwise 8.0.
        /// </summary>
        public static double ResolveLength(double capturedLength, double contiguousLength,
            bool extensionRequested, bool nativeFullDepth, bool manualMapping, bool linkedOversize) =>
            ShouldExtend(extensionRequested, nativeFullDepth, manualMapping, linkedOversize)
                ? contiguousLength
                : capturedLength;
    }

    public sealed record PrintThreadUserSettings(string OutputRoot, string SlicerExecutable);

    /// <summary>
    /// settings.json in LocalAppData (e.g. "C:\Users\&lt;Name&gt;\AppData\Local\3D Print Thread\settings.json")
    /// </summary>
    public static class UserSettingsService
    {
        public static string SettingsPath => Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "3D Print Thread", "settings.json");

        public static string DefaultOutputRoot => DefaultOutputRootFor(
            Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments));

        public static string DefaultOutputRootFor(string documentsPath) => Path.Combine(documentsPath, "Inventor_3D_Druck");

        /// <summary>
        /// Load settings from path, fall back to defaults if file is missing or unreadable
        /// </summary>
        public static PrintThreadUserSettings Load(string path, string documentsPath)
        {
            var defaults = new PrintThreadUserSettings(DefaultOutputRootFor(documentsPath), string.Empty);
            try
            {
                if (!File.Exists(path)) return defaults;
                var loaded = JsonSerializer.Deserialize<PrintThreadUserSettings>(File.ReadAllText(path));
                // A file without a usable OutputRoot is treated as absent, so a stored slicer path
                // in that file is dropped too. A missing SlicerExecutable becomes empty rather
                // than null.
                return loaded is null || string.IsNullOrWhiteSpace(loaded.OutputRoot)
                    ? defaults
                    : loaded with { OutputRoot = loaded.OutputRoot.Trim(), SlicerExecutable = loaded.SlicerExecutable?.Trim() ?? string.Empty };
            }
            catch (Exception exception) when (exception is IOException or UnauthorizedAccessException or JsonException)
            {
                return defaults;
            }
        }

        /// <summary>
        /// Write settings via a temp file that then replaces the target
        /// </summary>
        public static void Save(string path, PrintThreadUserSettings settings)
        {
            var directory = Path.GetDirectoryName(path);
            if (string.IsNullOrWhiteSpace(directory)) throw new ArgumentException("A settings directory is required.", nameof(path));
            Directory.CreateDirectory(directory);
            var temporary = path + ".tmp";
            File.WriteAllText(temporary, JsonSerializer.Serialize(settings, new JsonSerializerOptions { WriteIndented = true }));
            // Moving with overwrite replaces the old file in one step, so a crash during the write
            // leaves the previous settings intact and only the .tmp file damaged.
            File.Move(temporary, path, overwrite: true);
        }

        /// <summary>
        /// Keep the current value if dialog was cancelled or path is empty
        /// </summary>
        public static string ResolveFolderSelection(string current, string? selected, bool accepted) =>
            accepted && !string.IsNullOrWhiteSpace(selected) ? selected.Trim() : current;

        /// <summary>
        /// Get output root from settings file, using Documents folder as fallback
        /// </summary>
        public static string GetOutputRoot() =>
            Load(SettingsPath, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)).OutputRoot;

        /// <summary>
        /// Persist output root to settings file
        /// </summary>
        public static void SetOutputRoot(string outputRoot)
        {
            // Reloads before saving so the other setting keeps its stored value; if the file is
            // unreadable, the defaults are what get written back.
            var current = Load(SettingsPath, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments));
            Save(SettingsPath, current with { OutputRoot = outputRoot.Trim() });
        }

        /// <summary>
        /// Get configured slicer executable path (empty if none set)
        /// </summary>
        public static string GetSlicerExecutable() =>
            Load(SettingsPath, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)).SlicerExecutable;

        /// <summary>
        /// Persist slicer executable path to settings file
        /// </summary>
        public static void SetSlicerExecutable(string executable)
        {
            var current = Load(SettingsPath, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments));
            Save(SettingsPath, current with { SlicerExecutable = executable.Trim() });
        }

        /// <summary>
        /// Verify the folder can be created and written to, throws IOException if not
        /// </summary>
        public static void EnsureWritableOutputRoot(string outputRoot)
        {
            if (string.IsNullOrWhiteSpace(outputRoot)) throw new IOException("Choose an output folder.");
            // A random name keeps the probe from colliding with existing files or with concurrent
            // checks.
            var probe = Path.Combine(outputRoot, $".printthread-write-{Guid.NewGuid():N}.tmp");
            try
            {
                Directory.CreateDirectory(outputRoot);
                using (File.Create(probe)) { }
            }
            catch (Exception exception) when (exception is IOException or UnauthorizedAccessException)
            {
                throw new IOException("The selected output folder is not available or writable. Choose another folder.", exception);
            }
            finally
            {
                // Cleanup failure is ignored so it cannot hide the original write error or turn a
                // success into a failure.
                try { if (File.Exists(probe)) File.Delete(probe); } catch { }
            }
        }
    }

    /// <summary>
    /// Prevents overlapping workflow runs using Interlocked compare-exchange
    /// </summary>
    public sealed class WorkflowGate
    {
        private int running;
        public bool IsRunning => Volatile.Read(ref running) != 0;
        /// <summary>
        /// Only one caller can swap 0 to 1, so exactly one concurrent TryBegin returns true until
        /// End resets the flag.
        /// </summary>
        public bool TryBegin() => Interlocked.CompareExchange(ref running, 1, 0) == 0;
        /// <summary>
        /// Resets unconditionally, so End must only be called by the caller whose TryBegin returned
        /// true, or it will release another run's claim.
        /// </summary>
        public void End() => Interlocked.Exchange(ref running, 0);
    }
}
