/*
 * Tests for the payment and access report. The first test checks that only plain version strings
 * reach its header. Each later test drives service calls against the test server and reads the
 * steps back through the helpers below. Each call adds two step lines, its outcome and then a
 * result line. Only the latest eight lines are kept, a new support reference restarts the report,
 * and sign-out clears it.
 */
using System.Text.RegularExpressions;
using PrintThread.Licensing;

namespace PrintThread.Tests;

// BillingDiagnostics is static and shared: these run in one collection with the service tests.
[Collection(nameof(BillingDiagnostics))]
public class BillingDiagnosticsTests : LicensingTestBase
{
    /// <summary>
    /// A failed validate or activate call as it looks once Steps strips the timing. A failed call
    /// is always followed by Unavailable.
    /// </summary>
    private const string Failed = "check_access | HTTP 500 | ms";
    private const string Unavailable = "result | unavailable";

    /// <summary>
    /// StringSplitOptions.None keeps empty lines, so fixed indexes such as report[2] and report[6]
    /// stay valid.
    /// </summary>
    private static string[] Report(string app = "1", string inventor = "1") =>
        BillingDiagnostics.BuildReport(app, inventor).Split([Environment.NewLine], StringSplitOptions.None);

    /// <summary>
    /// Single throws unless exactly one line starts with this header name.
    /// </summary>
    private static string Header(string name) => Report().Single(line => line.StartsWith(name + ": ")).Substring(name.Length + 2);

    /// <summary>The recent steps without their time of day and duration.</summary>
    private static string[] Steps() =>
        Report().SkipWhile(line => line != "Recent steps (UTC):").Skip(1).Select(line => Regex.Replace(line.Substring(15), @" \d+ ms", " ms")).ToArray();

    /// <summary>
    /// The rows show that "2025.1.3-rc.2" is accepted as a version. A five-part number, a bare
    /// "1234567", "v30", "1.0 beta" and an empty string are all shown as unavailable.
    /// </summary>
    [Theory]
    [InlineData("2.1.0", "30.1.0.134", "App: 2.1.0 | Inventor: 30.1.0.134")]
    [InlineData("2025.1.3-rc.2", "1.2.3.4.5", "App: 2025.1.3-rc.2 | Inventor: unavailable")]
    [InlineData("1234567", "v30", "App: unavailable | Inventor: unavailable")]
    [InlineData("1.0 beta", "", "App: unavailable | Inventor: unavailable")]
    public void The_report_shows_only_plain_versions(string app, string inventor, string line)
    {
        var report = Report(app, inventor);

        Assert.EndsWith("payment and access report v1", report[0]);
        Assert.Equal(line, report[2]);
        Assert.Equal("Recent steps (UTC):", report[6]);
    }

    [Theory]
    [InlineData("send-code", "send_code")]
    [InlineData("sign-in", "sign_in")]
    [InlineData("trial", "start_trial")]
    [InlineData("checkout", "checkout yearly")]
    [InlineData("reset", "reset_checkout")]
    [InlineData("portal", "manage_subscription")]
    [InlineData("activate", "check_access")]
    [InlineData("validate", "check_access")]
    [InlineData("signout", "sign_out")]
    public async Task Each_path_is_recorded_as_its_step(string call, string step)
    {
        Store.Saved = Device();
        await Run(call, 500);

        // The checkout call is recorded as "checkout yearly", so Run's checkout uses the yearly
        // plan.
        Assert.Equal([$"{step} | HTTP 500 | ms", Unavailable], Steps().TakeLast(2));
    }

    [Fact]
    public async Task The_report_keeps_the_latest_eight_steps()
    {
        Store.Saved = Device();
        await Run("trial", 500);
        for (var i = 0; i < 4; i++)
        {
            await Run("validate", 500);
        }

        // Five calls give ten lines. The trial's two lines fall out, leaving four validate pairs.
        Assert.Equal([Failed, Unavailable, Failed, Unavailable, Failed, Unavailable, Failed, Unavailable], Steps());
    }

    [Fact]
    public async Task A_new_support_reference_starts_a_new_report()
    {
        string first = Guid.NewGuid().ToString("N"), second = Guid.NewGuid().ToString("N"), checkout = Guid.NewGuid().ToString("N");
        Store.Saved = Device();
        using var service = Service();

        // The reference is sent in upper case but reported in lower case, and the request id
        // appears both as "ref" on the checkout step and as the last checkout request.
        Server.On("v1/checkout", 500, support: first.ToUpperInvariant(), request: checkout);
        await service.StartCheckoutAsync(SubscriptionPlan.Yearly);
        // The malformed reference does not replace the first one, and this request id is not
        // recorded.
        Server.On("v1/license/validate", 500, support: "not-a-reference", request: Guid.NewGuid().ToString("D"));
        await service.ValidateAsync();
        Assert.Equal((first, checkout), (Header("Support reference"), Header("Last checkout request")));
        Assert.Equal(["checkout yearly | HTTP 500 | ms | ref " + checkout, Unavailable, Failed, Unavailable], Steps().TakeLast(4));

        // A different valid reference discards the earlier steps and the checkout request, leaving
        // only this call's two lines.
        Server.On("v1/license/validate", 500, support: second);
        await service.ValidateAsync();
        Assert.Equal((second, "unavailable"), (Header("Support reference"), Header("Last checkout request")));
        Assert.Equal([Failed, Unavailable], Steps());
    }

    [Fact]
    public async Task Sign_out_clears_the_report()
    {
        Store.Saved = Device();
        Server.On("v1/checkout", 500, support: Guid.NewGuid().ToString("N"), request: Guid.NewGuid().ToString("N"));
        using var service = Service();
        await service.StartCheckoutAsync(SubscriptionPlan.Monthly);

        Server.On("v1/license/deactivate", 200);
        await service.DeactivateAsync();

        Assert.Equal(("unavailable", "unavailable"), (Header("Support reference"), Header("Last checkout request")));
        // A successful sign-out leaves only its own result line.
        Assert.Equal(["result | signed_out"], Steps());
    }
}
