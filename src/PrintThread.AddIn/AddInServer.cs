/*
 * Puts the add-in's two commands on Inventor's Part ribbon and routes each click to its handler.
 * Activate records Inventor's version, tries to load the icons, creates both button definitions
 * under one client id, hooks their OnExecute events and adds both buttons to a new panel on the
 * Tools tab. Every click goes through Run, which turns an exception into a warning box over
 * Inventor's main window. The print-copy click also has to pass the shared WorkflowGate.
 * Deactivate deletes the panel and the definitions and drops the references.
 */
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Windows.Forms;
using Inventor;
using PrintThread.Licensing;

namespace PrintThread.AddIn;

/// <summary>
/// The class Inventor loads (PrintThread.AddIn.addin): two ribbon buttons, "Create print copy" and
/// "Subscription", and the licensing service that both reach.
/// </summary>
[Guid("88EEFE30-3CBE-4C1D-93E0-BF9606F25071")]
public sealed class AddInServer : ApplicationAddInServer
{
    /// <summary>
    /// The class's Guid in braces: both button definitions and the panel are registered under it.
    /// </summary>
    private const string ClientId = "{88EEFE30-3CBE-4C1D-93E0-BF9606F25071}";
    /// <summary>
    /// One gate per add-in instance; it is held for the whole of a print-copy run.
    /// </summary>
    private readonly WorkflowGate gate = new();
    private Inventor.Application? inventor;
    private ButtonDefinition? createPrintCopy;
    private ButtonDefinition? subscription;
    private RibbonPanel? panel;

    /// <summary>Inventor's version for the payment and access report; empty before Activate.</summary>
    internal static string InventorVersion { get; private set; } = "";

    public void Activate(ApplicationAddInSite addInSiteObject, bool firstTime)
    {
        inventor = addInSiteObject.Application;
        // Static so the billing report can read it without a reference to the add-in.
        InventorVersion = inventor.SoftwareVersion.DisplayVersion;
        // The icons start as null, so if loading throws NotImplementedException the buttons are
        // still added, only without icons. Any other exception leaves Activate.
        object? smallIcon = null, largeIcon = null;
        try
        {
            smallIcon = RibbonIcon.Load(16);
            largeIcon = RibbonIcon.Load(32);
        }
        catch (NotImplementedException)
        {
            // Mono has no COM pictures: the buttons then come without icons.
        }

        var definitions = inventor.CommandManager.ControlDefinitions;
        // The print copy is registered as a shape-editing command and the subscription dialog as a
        // non-shape-editing one.
        createPrintCopy = definitions.AddButtonDefinition("Create print copy", "PrintThread.CreatePrintCopy",
            CommandTypesEnum.kShapeEditCmdType, ClientId, "Create an independent print copy with real 3D threads, as IPT and STL.",
            "Create print copy", smallIcon, largeIcon, ButtonDisplayEnum.kAlwaysDisplayText);
        subscription = definitions.AddButtonDefinition("Subscription", "PrintThread.Subscription",
            CommandTypesEnum.kNonShapeEditCmdType, ClientId, "Sign in, start a trial or manage your subscription.",
            "Subscription", smallIcon, largeIcon, ButtonDisplayEnum.kAlwaysDisplayText);
        createPrintCopy.OnExecute += _ => CreatePrintCopy();
        // The owner handle is read from the field when the button is clicked, not when Activate
        // runs.
        subscription.OnExecute += _ => Run(() => LicenseManagementService.Show(inventor.MainFrameHWND));
        // Only the Part ribbon gets the panel, so the buttons appear only while a part is being
        // edited. The tests look the panel up by its id "PrintThread.Panel".
        panel = inventor.UserInterfaceManager.Ribbons["Part"].RibbonTabs["id_TabTools"].RibbonPanels.Add(
            "3D Print Thread", "PrintThread.Panel", ClientId);
        // True asks for the large icon.
        panel.CommandControls.AddButton(createPrintCopy, true);
        panel.CommandControls.AddButton(subscription, true);
    }

    public void Deactivate()
    {
        // The panel, which holds controls for both definitions, is deleted before them. The null
        // checks make Deactivate do nothing when Activate never ran.
        panel?.Delete();
        createPrintCopy?.Delete();
        subscription?.Delete();
        panel = null;
        createPrintCopy = subscription = null;
        inventor = null;
    }

    public void ExecuteCommand(int commandID)
    {
    }

    public object? Automation => null;

    /// <summary>
    /// The entitlement service over licensing.json beside this assembly and the protected device
    /// data of the current user.
    /// </summary>
    public static IEntitlementService CreateLicensing(bool waitForColdStart)
    {
        string settings = Path.Combine(Path.GetDirectoryName(typeof(AddInServer).Assembly.Location)!, "licensing.json");
        // JSON that is the literal null deserialises to null and becomes this exception. Malformed
        // JSON throws from the deserializer instead, and a missing file throws from ReadAllText.
        var options = JsonSerializer.Deserialize<HostedLicenseOptions>(File.ReadAllText(settings))
            ?? throw new InvalidOperationException("licensing.json is empty.");
        return new HostedEntitlementService(options, new ProtectedCredentialStore(ProtectedCredentialStore.DefaultPath), waitForColdStart);
    }

    /// <summary>One print-copy run at a time; a click while one runs is ignored.</summary>
    private void CreatePrintCopy()
    {
        // False means a run is already underway, and the click returns at once with no message.
        if (!gate.TryBegin()) return;
        try
        {
            Run(() => NativeThreadCommand.Execute(inventor!));
        }
        finally
        {
            // This is in finally so the gate reopens however the run ends, even if the warning box
            // itself throws.
            gate.End();
        }
    }

    private void Run(Action command)
    {
        try
        {
            command();
        }
        catch (Exception exception)
        {
            // The exception is not rethrown, so Inventor's OnExecute event never sees it. Only its
            // message is shown.
            MessageBox.Show(new LicenseManagementService.Owner(new IntPtr(inventor!.MainFrameHWND)), exception.Message,
                "3D Print Thread", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }
}
