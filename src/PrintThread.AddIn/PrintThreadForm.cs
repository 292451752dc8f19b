/*
 * A Windows Forms dialog that drives subscription licensing through an IEntitlementService. Every
 * button routes its service call through RunAsync, which disables the controls, awaits the call
 * with the form's lifetime token and shows the result message. When closeOnGrant is set and the
 * service then reports a license, RunAsync closes the dialog. A commercial
 * HostedEntitlementService adds email-code sign-in, trial, billing portal and checkout reset
 * controls, and hides plan and checkout until an access check reports an expired trial or
 * subscription. Results that carry a checkout URL are opened in the default browser, and disposing
 * the form cancels pending work and disposes the service once.
 */
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using PrintThread.Licensing;

namespace PrintThread.AddIn;

/// <summary>
/// Licensing window for Stripe subscriptions. It offers email code sign-in, a free trial, checkout,
/// the billing portal, access checks and device sign-out, all run as asynchronous requests.
/// </summary>
public sealed class PrintThreadForm : Form
{
    /// <summary>
    /// SignalRed colours failure messages and Ink colours success messages in the status label.
    /// </summary>
    private static readonly Color Paper = Color.FromArgb(240, 237, 229);
    private static readonly Color Ink = Color.FromArgb(26, 26, 24);
    private static readonly Color SignalRed = Color.FromArgb(192, 40, 32);
    private readonly IEntitlementService licensing;
    /// <summary>
    /// Cancelled in Dispose; RunAsync passes its token to every operation and returns null instead
    /// of throwing once it is cancelled.
    /// </summary>
    private readonly CancellationTokenSource lifetime = new();
    private readonly bool closeOnGrant;
    /// <summary>
    /// True only when the service is a HostedEntitlementService reporting IsCommercial; it selects
    /// texts, window sizes, the extra account controls and the purchase gating.
    /// </summary>
    private readonly bool commercial;
    /// <summary>
    /// The checkout handler maps index 0 to Monthly and any other index to Yearly, so item order
    /// matters.
    /// </summary>
    private readonly ComboBox plan = new() { DropDownStyle = ComboBoxStyle.DropDownList, Width = 210 };
    private readonly Button checkout = new() { Text = "Open Stripe TEST checkout", AutoSize = true };
    private readonly Button activate = new() { Text = "Activate after checkout", AutoSize = true };
    private readonly Button check = new() { Text = "Check access", AutoSize = true };
    private readonly Button deactivate = new() { Text = "Deactivate this device", AutoSize = true };
    private readonly Label status = new()
    {
        AutoSize = true,
        MaximumSize = new Size(510, 0),
        Margin = new Padding(0, 12, 0, 0)
    };
    /// <summary>
    /// Holds the commercial-only controls that SetControls toggles; it stays empty in test mode.
    /// </summary>
    private readonly List<Control> accountControls = [];
    /// <summary>
    /// Starts false, so in commercial mode plan and checkout stay hidden until an access check
    /// reports an expired trial or subscription.
    /// </summary>
    private bool purchaseEligible;

    /// <summary>
    /// Keeps Dispose from cancelling and releasing resources a second time.
    /// </summary>
    private bool resourcesDisposed;

    /// <summary>Gets whether a license was granted and the window closed because of it.</summary>
    public bool LicenseGranted { get; private set; }

    /// <summary>Creates the licensing window; the window disposes the service when it is disposed.</summary>
    public PrintThreadForm(IEntitlementService licensing, bool closeOnGrant, string initialMessage)
    {
        this.licensing = licensing;
        this.closeOnGrant = closeOnGrant;
        var hosted = licensing as HostedEntitlementService;
        // Any other service type makes the cast yield null, which falls back to non-commercial
        // mode.
        commercial = hosted?.IsCommercial ?? false;
        Text = commercial ? "3D Print Thread - Subscription" : "3D Print Thread - Stripe TEST";
        StartPosition = FormStartPosition.CenterParent;
        // The commercial window is taller to make room for the email and code rows.
        ClientSize = new Size(580, commercial ? 485 : 290);
        MinimumSize = new Size(575, commercial ? 455 : 315);
        Font = new Font("Segoe UI", 10F);
        BackColor = Paper;
        ForeColor = Ink;

        var body = new FlowLayoutPanel
        {
            Dock = DockStyle.Fill,
            FlowDirection = FlowDirection.TopDown,
            WrapContents = false,
            Padding = new Padding(20),
            AutoScroll = true
        };
        var title = new Label { Text = "3D Print Thread", AutoSize = true, Font = new Font("Segoe UI", 19F, FontStyle.Bold) };
        var subtitle = new Label
        {
            Text = commercial
                ? "Sign in by email to start a free 30-day trial without a payment method. You can choose a paid plan after the trial ends."
                : "Stripe sandbox. Complete checkout and then activate the subscription on this device.",
            AutoSize = true,
            MaximumSize = new Size(510, 0),
            Margin = new Padding(0, 6, 0, 11)
        };
        plan.AccessibleName = "Subscription plan";
        plan.Items.AddRange(commercial
            ?
            [
                "Monthly · €4.90",
                "Yearly · €39.00"
            ]
            : ["Monthly", "Yearly"]);
        // Preselects the first item, so a checkout defaults to Monthly.
        plan.SelectedIndex = 0;

        var actions = new FlowLayoutPanel { AutoSize = true, WrapContents = true, MaximumSize = new Size(520, 0) };
        body.Controls.AddRange([title, subtitle]);
        // Account rows are added before plan and actions, so they appear above them in the
        // top-down flow.
        if (commercial && hosted is { } account)
            AddAccountControls(body, actions, account);
        else
            actions.Controls.AddRange([checkout, activate, check, deactivate]);
        status.Text = initialMessage;
        body.Controls.AddRange([plan, actions]);
        // Two rows: the body fills the remaining height and scrolls, while the status row
        // auto-sizes at the bottom so messages stay visible.
        var layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 2 };
        layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
        layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
        layout.RowStyles.Add(new RowStyle());
        var statusPanel = new FlowLayoutPanel
        {
            Dock = DockStyle.Fill,
            AutoSize = true,
            FlowDirection = FlowDirection.TopDown,
            WrapContents = false,
            Padding = new Padding(20, 0, 20, 14)
        };
        status.AccessibleName = "License status";
        statusPanel.Controls.Add(status);
        var privacy = new LinkLabel
        {
            Text = "Privacy: how sign-in and licensing data are used",
            AutoSize = true,
            AccessibleName = "Licensing privacy information",
            Margin = new Padding(0, 8, 0, 0)
        };
        // A failure to start the shell is shown in the status label instead of escaping the click
        // handler.
        privacy.LinkClicked += (_, _) =>
        {
            try
            {
                // The using releases only the Process handle and tolerates a null return; the
                // browser keeps running.
                using var process = Process.Start(new ProcessStartInfo("https://app-preview.example/privacy.html")
                {
                    UseShellExecute = true
                });
            }
            catch (Exception exception) when (exception is System.ComponentModel.Win32Exception or InvalidOperationException)
            {
                status.ForeColor = SignalRed;
                status.Text = "Open the Privacy link on the 3D Print Thread website to read the licensing privacy information.";
            }
        };
        statusPanel.Controls.Add(privacy);
        layout.Controls.Add(body, 0, 0);
        layout.Controls.Add(statusPanel, 0, 1);
        Controls.Add(layout);
        // Applies the initial purchase gating before any request; in test mode every control is
        // already visible.
        if (commercial)
            SetControls(true);
        // Starting checkout and opening its URL run as one RunAsync operation, so a browser launch
        // failure is shown like any failed result.
        checkout.Click += async (_, _) => await RunAsync(async ct => OpenBrowser(await licensing.StartCheckoutAsync(
            plan.SelectedIndex == 0 ? SubscriptionPlan.Monthly : SubscriptionPlan.Yearly, ct), ct));
        activate.Click += async (_, _) => await RunAsync(licensing.ActivateAsync);
        // checksAccess is true here, so this result can make purchase choices eligible.
        check.Click += async (_, _) => await RunAsync(licensing.ValidateAsync, true);
        deactivate.Click += async (_, _) => await RunAsync(licensing.DeactivateAsync);
    }

    private void AddAccountControls(
        FlowLayoutPanel body,
        FlowLayoutPanel actions,
        HostedEntitlementService account)
    {
        var email = new TextBox { Width = 250, MaxLength = 254, AccessibleName = "Email address" };
        var send = new Button { Text = "Send code", AutoSize = true };
        var code = new TextBox { Width = 106, MaxLength = 8, AccessibleName = "Eight-digit code", UseSystemPasswordChar = true };
        var signIn = new Button { Text = "Sign in", AutoSize = true };
        var trial = new Button { Text = "Start free trial", AutoSize = true };
        var manage = new Button { Text = "Manage subscription", AutoSize = true };
        var cancelCheckout = new Button { Text = "Cancel open Checkout", AutoSize = true };
        var support = new Button { Text = "Payment and access report", AutoSize = true };
        checkout.Text = "Open Stripe Checkout";
        deactivate.Text = "Sign out of this device";
        var emailLine = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
        var codeLine = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
        emailLine.Controls.AddRange([email, send]);
        codeLine.Controls.AddRange([code, signIn]);
        body.Controls.AddRange([
            new Label { Text = "Email address", AutoSize = true },
            emailLine,
            new Label { Text = "Sign-in code", AutoSize = true },
            codeLine]);
        actions.Controls.AddRange([trial, checkout, check, manage, cancelCheckout, deactivate, support]);
        // checkout, check and deactivate are toggled separately in SetControls, so they are not
        // listed here.
        accountControls.AddRange([email, code, send, signIn, trial, manage, cancelCheckout, support]);
        support.Click += (_, _) => BillingSupportDialog.Show(this);
        // Captured state shared by the handlers below; it blocks sign-in until a code has been
        // sent for the current email text.
        var codeRequested = false;
        email.TextChanged += (_, _) =>
        {
            // Editing the email invalidates any code sent for the previous address.
            codeRequested = false;
            code.Clear();
        };
        email.KeyDown += (_, keys) => SubmitOnEnter(keys, send);
        code.KeyDown += (_, keys) => SubmitOnEnter(keys, signIn);
        send.Click += async (_, _) =>
        {
            // Cleared before the request, so a failed or cancelled send leaves sign-in blocked.
            code.Clear();
            codeRequested = false;
            LicenseResult? codeRequest = await RunAsync(ct => account.RequestSignInCodeAsync(email.Text, ct));
            // A null result means the form closed or was cancelled; the IsDisposed check avoids
            // focusing a disposed control.
            if (codeRequest?.Success == true && !IsDisposed)
            {
                codeRequested = true;
                code.Focus();
            }
        };
        signIn.Click += async (_, _) =>
        {
            if (!codeRequested)
            {
                status.ForeColor = SignalRed;
                status.Text = "Send a code to this email address first.";
                email.Focus();
                return;
            }
            LicenseResult? login = await RunAsync(ct => account.SignInAsync(code.Text, ct));
            if (IsDisposed || login is null)
                return;
            if (login.Success)
            {
                // After a successful sign-in, another sign-in needs a fresh code.
                codeRequested = false;
                code.Clear();
                check.Focus();
            }
            else
            {
                code.Focus();
                code.SelectAll();
            }
        };
        // Starting a trial also counts as an access check for purchase eligibility.
        trial.Click += async (_, _) => await RunAsync(account.StartTrialAsync, true);
        manage.Click += async (_, _) => await RunAsync(async ct => OpenBrowser(await account.OpenBillingPortalAsync(ct), ct));
        cancelCheckout.Click += async (_, _) => await RunAsync(account.ResetCheckoutAsync);
    }

    private static void SubmitOnEnter(KeyEventArgs keys, Button action)
    {
        // Only a plain Enter submits; Shift+Enter or Ctrl+Enter is ignored.
        if (keys.KeyCode != Keys.Enter || keys.Modifiers != Keys.None)
            return;
        // Suppressing the key press keeps the Enter character out of the text box.
        keys.SuppressKeyPress = true;
        action.PerformClick();
    }

    private static LicenseResult OpenBrowser(LicenseResult result, CancellationToken ct)
    {
        // The result passes through unchanged unless it succeeded, carries a URL and the form is
        // not shutting down.
        if (result.Success && result.CheckoutUrl is { } url && !ct.IsCancellationRequested)
        {
            try
            {
                using var process = Process.Start(new ProcessStartInfo(url.AbsoluteUri) { UseShellExecute = true });
            }
            catch (Exception exception) when (exception is System.ComponentModel.Win32Exception or InvalidOperationException)
            {
                BillingDiagnostics.BrowserLaunchFailed();
                // The launch failure replaces the service result, so the caller sees a failure
                // with the browser_error code.
                return new LicenseResult(false, "browser_error", "Windows could not open the browser. Try again.");
            }
        }
        return result;
    }

    private async Task<LicenseResult?> RunAsync(
        Func<CancellationToken, Task<LicenseResult>> operation,
        bool checksAccess = false)
    {
        SetControls(false);
        status.Text = "Contacting the license service...";
        try
        {
            var result = await operation(lifetime.Token);
            // If the form closed during the await, no UI is touched and the caller gets null.
            if (IsDisposed || lifetime.IsCancellationRequested)
                return null;
            // Only in commercial mode, and only after access checks, failures and the code_sent,
            // signed_in or signed_out codes; a successful checkout start leaves it unchanged. For
            // example, a check returning trial_expired sets it true and the finally block shows
            // plan and checkout, while a later signed_out sets it false again.
            if (commercial && (checksAccess || !result.Success || result.Code is "code_sent" or "signed_in" or "signed_out"))
                purchaseEligible = checksAccess && result.Code is "trial_expired" or "subscription_expired";
            status.ForeColor = result.Success ? Ink : SignalRed;
            status.Text = result.Message;
            // The dialog closes on grant only when the operation succeeded and the service now
            // reports a license.
            if (closeOnGrant && result.Success && licensing.IsLicensed)
            {
                LicenseGranted = true;
                DialogResult = DialogResult.OK;
                Close();
            }
            return result;
        }
        catch (ObjectDisposedException) when (IsDisposed || lifetime.IsCancellationRequested)
        {
            return null;
        }
        catch (OperationCanceledException) when (IsDisposed || lifetime.IsCancellationRequested)
        {
            return null;
        }
        finally
        {
            // Re-enables the controls and reapplies purchase visibility after every outcome, but
            // not on a disposed form.
            if (!IsDisposed)
                SetControls(true);
        }
    }

    private void SetControls(bool enabled)
    {
        // Test mode always shows purchase choices; commercial mode shows them only when eligible.
        var purchaseChoices = !commercial || purchaseEligible;
        plan.Visible = checkout.Visible = purchaseChoices;
        plan.Enabled = checkout.Enabled = enabled && purchaseChoices;
        // activate is toggled even though commercial mode never adds it to the window.
        activate.Enabled = check.Enabled = deactivate.Enabled = enabled;
        foreach (var control in accountControls)
            control.Enabled = enabled;
    }

    /// <summary>Cancels async licensing work and releases the form-owned service and cancellation source once.</summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing && !resourcesDisposed)
        {
            resourcesDisposed = true;
            // Cancels before disposing the service, so pending operations observe cancellation and
            // RunAsync returns null.
            lifetime.Cancel();
            licensing.Dispose();
            lifetime.Dispose();
        }
        base.Dispose(disposing);
    }
}
