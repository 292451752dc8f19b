// Stand-in for the Autodesk Inventor program, doing its part for an add-in and no more: it creates
// the stand-in Application (stubs/Inventor), opens the part file named on its command line as the
// active document, loads the add-ins that the *.addin manifests beside it name, calls Activate,
// and shows one window whose buttons are the ribbon buttons the add-ins registered (a click fires
// OnExecute). Its handle is MainFrameHWND; closing it calls Deactivate. Not the real program.
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml.Linq;
using Inventor;
using Forms = System.Windows.Forms;

namespace PrintThread.Stubs;

internal static class InventorHost
{
    private static readonly List<string> AddInFolders = new();

    [STAThread]
    private static int Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.Error.WriteLine("Usage: InventorHost <part file>");
            return 2;
        }
        Forms.Application.EnableVisualStyles();
        var inventor = new Inventor.Application();
        inventor.Documents.Open(Path.GetFullPath(args[0]));
        Forms.Application.Run(new HostWindow(inventor, LoadAddIns(inventor.SoftwareVersion.Major)));
        return 0;
    }

    /// <summary>
    /// The add-ins that the manifests beside the program name (Assembly relative to this folder),
    /// those that load on start-up and support this version.
    /// </summary>
    private static List<(string Name, ApplicationAddInServer Server)> LoadAddIns(int version)
    {
        var folder = AppDomain.CurrentDomain.BaseDirectory;
        AppDomain.CurrentDomain.AssemblyResolve += Resolve;
        var result = new List<(string, ApplicationAddInServer)>();
        foreach (var manifest in Directory.GetFiles(folder, "*.addin"))
        {
            var root = XDocument.Load(manifest).Root!;
            string? Value(string name) => root.Element(name)?.Value.Trim();
            var name = Value("DisplayName") ?? Path.GetFileName(manifest);
            var supported = Value("SupportedSoftwareVersionEqualTo");
            // Only SupportedSoftwareVersionEqualTo is checked. Inventor manifests can also bound
            // the version with GreaterThan, LessThan and NotEqualTo elements, which this stub
            // ignores.
            if (Value("LoadOnStartUp") == "0" || (supported != null && supported != version.ToString()))
            {
                Console.Error.WriteLine($"{name}: not loaded (LoadOnStartUp {Value("LoadOnStartUp")}, version {supported}).");
                continue;
            }
            var assemblyPath = Path.GetFullPath(Path.Combine(folder, Value("Assembly") ?? ""));
            AddInFolders.Add(Path.GetDirectoryName(assemblyPath)!);
            var type = Assembly.LoadFrom(assemblyPath).GetType(Value("FullClassName") ?? "", throwOnError: true)!;
            result.Add((name, (ApplicationAddInServer)Activator.CreateInstance(type)!));
        }
        return result;
    }

    /// <summary>One copy of each assembly: the one loaded already, else the add-ins' folders.</summary>
    private static Assembly? Resolve(object? sender, ResolveEventArgs e)
    {
        var name = new AssemblyName(e.Name).Name;
        var loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name);
        if (loaded != null) return loaded;
        var path = AddInFolders.Select(f => Path.Combine(f, name + ".dll")).FirstOrDefault(System.IO.File.Exists);
        return path == null ? null : Assembly.LoadFrom(path);
    }
}

internal sealed class HostWindow : Form
{
    private readonly Inventor.Application inventor;
    private readonly List<(string Name, ApplicationAddInServer Server)> addIns;
    private readonly FlowLayoutPanel ribbon = new() { Dock = DockStyle.Top, AutoSize = true, Padding = new Padding(8) };
    private readonly TextBox model = new() { Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, TabStop = false, ScrollBars = ScrollBars.Both, WordWrap = false };
    private readonly ToolStripStatusLabel status = new() { Spring = true, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
    private readonly Forms.Timer refresh = new() { Interval = 500 };

    public HostWindow(Inventor.Application inventor, List<(string, ApplicationAddInServer)> addIns)
    {
        this.inventor = inventor;
        this.addIns = addIns;
        ClientSize = new System.Drawing.Size(900, 560);
        var statusStrip = new StatusStrip();
        statusStrip.Items.Add(status);
        Controls.AddRange(new Control[] { model, ribbon, statusStrip });
        refresh.Tick += (_, _) => ShowState();
    }

    protected override void OnHandleCreated(EventArgs e)
    {
        base.OnHandleCreated(e);
        inventor.MainFrameHWND = Handle.ToInt32();
    }

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);
        var site = new ApplicationAddInSite(inventor);
        foreach (var (name, server) in addIns)
        {
            try
            {
                // This stub always passes firstTime as true, whereas Inventor passes true only on
                // an add-in's first load, so that it builds its user interface once.
                server.Activate(site, true);
            }
            catch (Exception exception)
            {
                MessageBox.Show(this, $"{name} could not be loaded: {exception.Message}", "Add-in", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        var tips = new ToolTip();
        foreach (Ribbon r in inventor.UserInterfaceManager.Ribbons)
            foreach (RibbonTab tab in r.RibbonTabs)
                foreach (RibbonPanel panel in tab.RibbonPanels)
                {
                    ribbon.Controls.Add(new Label { Text = panel.DisplayName + ":", AutoSize = true, Margin = new Padding(3, 9, 3, 3) });
                    foreach (CommandControl control in panel.CommandControls)
                    {
                        var definition = control.ControlDefinition;
                        var button = new Button { Text = definition.DisplayName, AutoSize = true };
                        tips.SetToolTip(button, definition.DescriptionText);
                        button.Click += (_, _) => definition.Execute();
                        ribbon.Controls.Add(button);
                    }
                }
        ShowState();
        refresh.Start();
    }

    protected override void OnFormClosed(FormClosedEventArgs e)
    {
        refresh.Stop();
        foreach (var (_, server) in addIns) server.Deactivate();
        base.OnFormClosed(e);
    }

    /// <summary>Title, model summary and status bar from the active document.</summary>
    private void ShowState()
    {
        var document = inventor.ActiveDocument;
        Text = (document?.DisplayName ?? "(no document)") + " – Inventor stand-in";
        status.Text = inventor.StatusBarText;
        ribbon.Enabled = !inventor.UserInterfaceManager.UserInteractionDisabled;
        var text = new StringBuilder();
        text.AppendLine("Add-ins: " + (addIns.Count == 0 ? "none" : string.Join(", ", addIns.Select(a => a.Name))));
        if (document is PartDocument part)
        {
            text.AppendLine("Part: " + part.FullFileName);
            foreach (SurfaceBody body in part.ComponentDefinition.SurfaceBodies)
            {
                var box = body.PreciseRangeBox;
                text.AppendLine(FormattableString.Invariant(
                    $"Body: {body.Volume(0) * 1000:0.###} mm³, {body.Faces.Count} faces, box ({box.MinPoint.X * 10:0.###}, {box.MinPoint.Y * 10:0.###}, {box.MinPoint.Z * 10:0.###}) – ({box.MaxPoint.X * 10:0.###}, {box.MaxPoint.Y * 10:0.###}, {box.MaxPoint.Z * 10:0.###}) mm"));
            }
            foreach (PartFeature feature in part.ComponentDefinition.Features)
                text.AppendLine($"Feature: {feature.Name} ({feature.GetType().Name}{(feature.Suppressed ? ", suppressed" : "")}, {feature.HealthStatus})");
            foreach (AttributeSet set in part.AttributeSets) text.AppendLine("Attribute set: " + set.Name);
        }
        var summary = text.ToString();
        if (model.Text != summary) model.Text = summary;
    }
}
