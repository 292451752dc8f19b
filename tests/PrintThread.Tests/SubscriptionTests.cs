/*
 * Exercises the generation gate and the Subscription window against a local EntitlementServer,
 * reading its sign-in codes back from the mail writer. The gate test signs in, expects refusal
 * until the server marks the address paid, and expects refusal again after sign-out. The window
 * tests show the form on this thread, set control text, click buttons, and pump messages until the
 * license status leaves the contacting text.
 */
using System.Text.RegularExpressions;
using System.Windows.Forms;
using PrintThread.AddIn;
using PrintThread.Licensing;
using PrintThread.Stubs;

namespace PrintThread.Tests;

/// <summary>
/// The licence gate and the Subscription window against the in-process entitlement stand-in, which
/// writes its sign-in codes to the test's mail writer. Commercial calls feed the shared
/// BillingDiagnostics, hence its collection.
/// </summary>
[Collection(nameof(BillingDiagnostics))]
public sealed class SubscriptionTests : IDisposable
{
    private const string Email = "buyer@shop.example";
    private const string Contacting = "Contacting the license service...";
    private readonly StringWriter mail = new();
    private readonly EntitlementServer server;

    public SubscriptionTests() => server = new EntitlementServer(0, mail);

    public void Dispose() => server.Dispose();

    /// <summary>
    /// Each service gets its own in-memory store, so no credential carries over between tests.
    /// </summary>
    private HostedEntitlementService Service(bool commercial) =>
        new(new HostedLicenseOptions(server.BaseAddress.AbsoluteUri, commercial, true), new MemoryStore());

    /// <summary>
    /// Takes the eight-digit run at the very end of the mail text, so with several mails the latest
    /// code wins.
    /// </summary>
    private string MailedCode() => Regex.Match(mail.ToString(), @"(\d{8})\s*$").Groups[1].Value;

    [Fact]
    public async Task Generation_is_allowed_only_while_the_signed_in_account_is_paid()
    {
        using var service = Service(true);
        await service.RequestSignInCodeAsync(Email);
        Assert.Equal("signed_in", (await service.SignInAsync(MailedCode())).Code);

        // Being signed in is not enough while the account is unpaid.
        Assert.Throws<InvalidOperationException>(() => GenerationLicenseGate.EnsureAllowed(service));
        server.MarkPaid(Email);
        // Passes after MarkPaid with no ValidateAsync call in between.
        GenerationLicenseGate.EnsureAllowed(service);
        Assert.Equal("signed_out", (await service.DeactivateAsync()).Code);
        Assert.Throws<InvalidOperationException>(() => GenerationLicenseGate.EnsureAllowed(service));
    }

    [Fact]
    public void The_subscription_window_signs_in_with_the_mailed_code_and_finds_no_current_access()
    {
        using var form = Open(true);
        Find<TextBox>(form, "Email address").Text = Email;
        Assert.Equal("Check your email and enter the eight-digit code.", Click(form, "Send code"));
        Find<TextBox>(form, "Eight-digit code").Text = MailedCode();
        Assert.StartsWith("Signed in.", Click(form, "Sign in"));

        // A newly signed-in account reports an ended trial and shows the checkout button.
        Assert.Equal("Your trial ended. Choose a subscription to continue.", Click(form, "Check access"));
        Assert.True(Find<Button>(form, "Open Stripe Checkout").Visible);
    }

    [Fact]
    public void The_Stripe_TEST_window_finds_an_unpaid_checkout_unconfirmed()
    {
        using var form = Open(false);
        // Mono starts no browser for the checkout address (Process.Start throws): either outcome is the form's own.
        Assert.Contains(Click(form, "Open Stripe TEST checkout"), new[] { "Complete Stripe TEST checkout, then select Activate after checkout.", "Windows could not open the browser. Try again." });
        Assert.Equal("The test checkout or device is not confirmed yet.", Click(form, "Activate after checkout"));
    }

    /// <summary>Shows the window over a new service, its async handlers resuming on this thread.</summary>
    private PrintThreadForm Open(bool commercial)
    {
        // Without this context, awaits in the form's handlers would not resume on this thread, and
        // the DoEvents loop in Click could not drive them.
        SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
        var form = new PrintThreadForm(Service(commercial), false, "Ready");
        form.Show();
        return form;
    }

    private static T Find<T>(Control parent, string name) where T : Control =>
        All(parent).OfType<T>().First(control => control.Text == name || control.AccessibleName == name);

    /// <summary>
    /// Walks depth-first, each control before its descendants; Find takes the first match by text
    /// or accessible name.
    /// </summary>
    private static IEnumerable<Control> All(Control parent) => parent.Controls.Cast<Control>().SelectMany(child => All(child).Prepend(child));

    /// <summary>Clicks the button and pumps messages until the status leaves "Contacting".</summary>
    private static string Click(Form form, string button)
    {
        var status = Find<Label>(form, "License status");
        var deadline = DateTime.UtcNow.AddSeconds(30);
        Find<Button>(form, button).PerformClick();
        // Gives up after 30 seconds and returns whatever status is then showing.
        while (status.Text == Contacting && DateTime.UtcNow < deadline)
        {
            Application.DoEvents();
            Thread.Sleep(10);
        }

        // One more pump lets any update queued with the final status settle.
        Application.DoEvents();
        return status.Text;
    }
}
