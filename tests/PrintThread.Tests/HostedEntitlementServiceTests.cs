/*
 * Drives HostedEntitlementService through a scripted HTTP handler and an in-memory credential
 * store. It asserts each call's result code, the exact requests sent and what ends up saved. Every
 * test seeds Store.Saved, scripts the paths it needs on Server, then builds a fresh service
 * through the base class. Sandbox tests pass commercial: false and expect the sandbox base address
 * and activation-id bodies. The Calls table maps a short name to a path and an invocation, so one
 * theory row can name both what to answer and what to run.
 */
using PrintThread.Licensing;

namespace PrintThread.Tests;

// Commercial calls write to the shared BillingDiagnostics: never in parallel with its tests.
[Collection(nameof(BillingDiagnostics))]
public class HostedEntitlementServiceTests : LicensingTestBase
{
    /// <summary>
    /// Successful sign-in and checkout answers built from the base class's activation id, device
    /// token and checkout URL, so results can be compared against Device().
    /// </summary>
    private const string SignedIn = $$"""{"activationId":"{{Id}}","deviceToken":"{{Token}}"}""";
    private const string Checkout = $$"""{"checkoutUrl":"{{CheckoutUrl}}","activationId":"{{Id}}","deviceToken":"{{Token}}"}""";

    [Fact]
    public async Task Sign_in_sends_the_code_for_the_latest_challenge_and_saves_the_device()
    {
        Server.On("v1/account/sign-in", 200, SignedIn);
        using var service = Service();

        // The padded address from the Calls entry is trimmed: the first recorded body carries it
        // without spaces.
        Assert.Equal("code_sent", (await Calls["send-code"].Run(service)).Code);
        // The code is trimmed too, and the sign-in body pairs it with the challenge id from the
        // send-code answer that the base class scripts.
        Assert.Equal("signed_in", (await service.SignInAsync(" 12345678 ")).Code);
        // A successful sign-in spends the challenge. Repeating the code answers code_needed and,
        // as the two-entry Sent list shows, sends nothing.
        Assert.Equal("code_needed", (await service.SignInAsync("12345678")).Code);
        // A successful sign-in stores a credential equal to Device(): activated, commercial and
        // with no checkout URL.
        Assert.Equal(Device(), Store.Saved);
        Assert.Equal(
            [
                new SentRequest(Api + "v1/account/send-code", null, """{"email":"a@b.example"}"""),
                new SentRequest(Api + "v1/account/sign-in", null, """{"challengeId":"0123456789abcdef0123456789abcdef0123456789ABCDEF","code":"12345678"}""")
            ],
            Server.Sent);
    }

    /// <summary>
    /// With an activated commercial credential stored, every device call sends the saved token as
    /// bearer. Only checkout has a body beyond {}, and it carries the plan as lowercase text.
    /// </summary>
    [Theory]
    [InlineData("trial", """{"allowed":true,"validUntilUtc":"2999-01-01T00:00:00Z","code":"trialing"}""", "verified", "{}")]
    [InlineData("activate", Access, "verified", "{}")]
    [InlineData("validate", Access, "verified", "{}")]
    [InlineData("checkout", """{"url":"https://checkout.stripe.com/c/pay/cs_1"}""", "provider_page", """{"plan":"yearly"}""")]
    [InlineData("portal", """{"url":"https://billing.stripe.com/p/session/1"}""", "provider_page", "{}")]
    [InlineData("reset", "{}", "checkout_reset", "{}")]
    [InlineData("signout", "{}", "signed_out", "{}")]
    public async Task Device_calls_send_the_bearer_and_read_the_answer(string call, string answer, string code, string body)
    {
        Store.Saved = Device();
        var (result, licensed) = await Run(call, 200, answer);

        Assert.Equal(code, result.Code);
        Assert.Equal([new SentRequest(Api + Calls[call].Path, Token, body)], Server.Sent);
        // Only a verified result turns IsLicensed on; trial and activate count as verified here
        // alongside validate.
        Assert.Equal(code == "verified", licensed);
        // Commercial sign-out clears the stored credential; every other successful call leaves one
        // saved.
        Assert.Equal(call != "signout", Store.Saved is not null);
        // Checked both ways: provider pages carry the URL from the answer, and no other result
        // carries a checkout URL.
        Assert.Equal(code == "provider_page", result.CheckoutUrl is not null && answer.Contains(result.CheckoutUrl.AbsoluteUri));
    }

    /// <summary>
    /// Rows cover the status mapping: 401 is sign_in_required, 429 is rate_limited, and 500 and 302
    /// are unavailable. Codes sent with 403 or 409 pass through by name, and an unrecognised one
    /// falls back to inactive. Other rows cover unreadable or refusing 200 bodies and format checks
    /// on challenge ids, codes, activation ids, device tokens and redirect addresses.
    /// </summary>
    [Theory]
    [InlineData("validate", 401, "", "sign_in_required")]
    [InlineData("validate", 429, "", "rate_limited")]
    [InlineData("validate", 500, "", "unavailable")]
    [InlineData("validate", 302, "", "unavailable")]
    [InlineData("trial", 403, """{"code":"trial_available"}""", "trial_available")]
    [InlineData("checkout", 403, """{"code":"trial_required"}""", "trial_required")]
    [InlineData("checkout", 403, """{"code":"trial_in_progress"}""", "trial_in_progress")]
    [InlineData("validate", 403, """{"code":"trial_expired"}""", "trial_expired")]
    [InlineData("checkout", 403, """{"code":"checkout_open"}""", "checkout_open")]
    [InlineData("checkout", 403, """{"code":"checkout_preparing"}""", "checkout_preparing")]
    [InlineData("checkout", 403, """{"code":"checkout_recovery_required"}""", "checkout_recovery_required")]
    [InlineData("validate", 403, """{"code":"account_changed"}""", "account_changed")]
    [InlineData("validate", 403, """{"code":"payment_pending"}""", "payment_pending")]
    [InlineData("checkout", 403, """{"code":"subscription_exists"}""", "subscription_exists")]
    [InlineData("validate", 403, """{"code":"subscription_expired"}""", "subscription_expired")]
    [InlineData("validate", 403, """{"code":"payment_inactive"}""", "payment_inactive")]
    [InlineData("portal", 403, """{"code":"no_paid_subscription"}""", "no_paid_subscription")]
    [InlineData("validate", 403, """{"code":"unknown"}""", "inactive")]
    [InlineData("checkout", 409, """{"code":"checkout_open"}""", "checkout_open")]
    [InlineData("validate", 200, "not json", "invalid_response")]
    [InlineData("validate", 200, """{"allowed":false,"validUntilUtc":"2999-01-01T00:00:00Z"}""", "inactive")]
    [InlineData("validate", 200, """{"allowed":true,"validUntilUtc":"2000-01-01T00:00:00Z"}""", "inactive")]
    [InlineData("send-code", 400, "", "invalid_email")]
    [InlineData("send-code", 200, """{"challengeId":"0123456789abcdef0123456789abcdef0123456789abcde"}""", "invalid_response")]
    [InlineData("send-code", 200, """{"challengeId":"0123456789abcdef0123456789abcdef0123456789abcdeg"}""", "invalid_response")]
    [InlineData("sign-in", 401, "", "invalid_code")]
    [InlineData("short-code", 200, SignedIn, "invalid_code")]
    [InlineData("sign-in", 200, """{"activationId":"act_0123456789ABCDEF0123456789abcdef","deviceToken":"device-token_0123456789ABCDEFabcdef"}""", "invalid_response")]
    [InlineData("sign-in", 200, """{"activationId":"act_0123456789abcdef0123456789abcdef","deviceToken":"device token_0123456789ABCDEFabcdef"}""", "invalid_response")]
    [InlineData("checkout", 200, """{"url":"http://checkout.stripe.com/c/pay/cs_1"}""", "invalid_redirect")]
    [InlineData("portal", 200, """{"url":"https://checkout.stripe.com/c/pay/cs_1"}""", "invalid_redirect")]
    public async Task Commercial_failures_map_to_their_codes(string call, int status, string answer, string code)
    {
        // The stored token differs from the one in any answer, so the closing assertion shows that
        // no failure saves over or clears the credential.
        Store.Saved = Device() with { DeviceToken = Token + "-old" };
        var (result, licensed) = await Run(call, status, answer);

        Assert.Equal((false, code), (result.Success, result.Code));
        Assert.False(licensed);
        Assert.Equal(Token + "-old", Store.Saved?.DeviceToken);
    }

    [Fact]
    public async Task A_request_that_outlasts_the_timeout_answers_timeout()
    {
        Store.Saved = Device();
        // Hang makes the handler wait until the client's 100 ms timeout cancels it, and the
        // service reports that as timeout.
        Server.Hang("v1/license/validate");
        using var service = Service(timeoutMs: 100);

        Assert.Equal("timeout", (await service.ValidateAsync()).Code);
    }

    [Fact]
    public async Task IsLicensed_holds_only_after_a_successful_check()
    {
        Store.Saved = Device();
        using var service = Service();
        // A stored credential alone does not license. IsLicensed stays false until a check
        // verifies, and a later refusal turns it off again, so it follows the latest answer.
        Assert.False(service.IsLicensed);

        Server.On("v1/license/validate", 200, Access);
        await service.ValidateAsync();
        Assert.True(service.IsLicensed);

        Server.On("v1/license/validate", 403, """{"code":"trial_expired"}""");
        await service.ValidateAsync();
        Assert.False(service.IsLicensed);
    }

    /// <summary>
    /// Every row fails before any request. The causes are empty input, a code before send-code, an
    /// undefined plan, a missing or unactivated credential, a credential saved for another base
    /// address or with a malformed activation id, and account calls in sandbox mode.
    /// </summary>
    [Theory]
    [InlineData(true, "none", "blank-email", "email_required")]
    [InlineData(true, "none", "code-first", "code_needed")]
    [InlineData(true, "none", "odd-plan", "invalid_plan")]
    [InlineData(true, "none", "validate", "sign_in_required")]
    [InlineData(true, "elsewhere", "validate", "configuration_changed")]
    [InlineData(true, "bad-id", "checkout", "configuration_changed")]
    [InlineData(false, "none", "send-code", "account_disabled")]
    [InlineData(false, "none", "trial", "account_disabled")]
    [InlineData(false, "none", "validate", "not_activated")]
    [InlineData(false, "unactivated", "validate", "not_activated")]
    [InlineData(false, "unactivated", "signout", "not_activated")]
    [InlineData(false, "elsewhere", "activate", "configuration_changed")]
    [InlineData(false, "bad-id", "checkout", "configuration_changed")]
    public async Task Local_checks_and_credentials_of_another_address_send_nothing(bool commercial, string saved, string call, string code)
    {
        // The default arm is the bad-id case: a short activation id that fails the service's
        // format check.
        Store.Saved = saved switch
        {
            "none" => null,
            "unactivated" => Device(commercial) with { IsActivated = false },
            "elsewhere" => Device(commercial) with { ApiBaseUrl = "https://other.example/" },
            _ => Device(commercial) with { ActivationId = "act_1" }
        };
        using var service = Service(commercial);

        Assert.Equal(code, (await Calls[call].Run(service)).Code);
        Assert.Empty(Server.Sent);
    }

    /// <summary>
    /// Commercial addresses must be https on the default port with no path; the host is lowercased,
    /// a trailing slash is added and :443 is dropped. Plain http passes only with the loopback flag
    /// and a literal loopback IP, not a host name such as localhost. Sandbox addresses may carry a
    /// port and a path. User info, queries and relative addresses are refused in either mode.
    /// </summary>
    [Theory]
    [InlineData("https://licence.example", true, false, "https://licence.example/")]
    [InlineData("https://LICENCE.example:443/", true, false, "https://licence.example/")]
    [InlineData("http://licence.example/", true, true, null)]
    [InlineData("http://127.0.0.1:5080/", true, true, "http://127.0.0.1:5080/")]
    [InlineData("http://127.0.0.1:5080/", true, false, null)]
    [InlineData("http://[::1]:5080/", false, true, "http://[::1]:5080/")]
    [InlineData("http://localhost:5080/", true, true, null)]
    [InlineData("https://licence.example/api/", true, false, null)]
    [InlineData("https://licence.example:8443/", true, false, null)]
    [InlineData("https://127.0.0.1/", true, false, null)]
    [InlineData("https://sandbox.example:8443/api", false, false, "https://sandbox.example:8443/api/")]
    [InlineData("https://user@licence.example/", true, false, null)]
    [InlineData("https://licence.example/?key=1", false, false, null)]
    [InlineData("licence.example", false, true, null)]
    public async Task Base_address_rules(string url, bool commercial, bool loopback, string? expected)
    {
        Server.On("v1/checkout", 200, Checkout);
        using var service = Service(commercial, url, loopback);
        // Commercial mode probes with send-code, which the base class already scripts; sandbox
        // mode probes with checkout, which needs no credential.
        var result = await (commercial ? service.RequestSignInCodeAsync("a@b.example") : service.StartCheckoutAsync(SubscriptionPlan.Monthly));

        Assert.Equal(expected is null, result.Code == "not_configured");
        // An accepted address is used after normalisation, with the call's path appended.
        Assert.Equal(expected is null ? [] : [expected + (commercial ? "v1/account/send-code" : "v1/checkout")], Server.Sent.Select(sent => sent.Uri));
    }

    [Fact]
    public async Task Sandbox_checkout_is_resumed_activated_validated_and_deactivated()
    {
        // Scripts the whole sandbox flow; deactivate answers the default {} body.
        Server.On("v1/checkout", 200, Checkout).On("v1/license/activate", 200, Access)
            .On("v1/license/validate", 200, Access).On("v1/license/deactivate", 200);
        using var service = Service(commercial: false);

        var checkout = await service.StartCheckoutAsync(SubscriptionPlan.Monthly);
        Assert.Equal(("checkout_ready", CheckoutUrl), (checkout.Code, checkout.CheckoutUrl?.AbsoluteUri));
        // Checkout saves an unactivated credential holding the checkout URL before any payment is
        // confirmed.
        Assert.Equal(Device(false) with { IsActivated = false, CheckoutUrl = CheckoutUrl }, Store.Saved);
        // Repeating the same plan resumes the saved checkout without a second request; a different
        // plan is refused as existing_activation.
        Assert.Equal(checkout, await service.StartCheckoutAsync(SubscriptionPlan.Monthly));
        Assert.Equal("existing_activation", (await service.StartCheckoutAsync(SubscriptionPlan.Yearly)).Code);

        Assert.Equal("verified", (await service.ActivateAsync()).Code);
        // Activation marks the credential activated and drops its checkout URL.
        Assert.Equal(Device(false), Store.Saved);
        Assert.Equal("verified", (await service.ValidateAsync()).Code);
        Assert.True(service.IsLicensed);
        Assert.Equal("deactivated", (await service.DeactivateAsync()).Code);
        // Sandbox deactivation keeps the credential but leaves it unactivated, unlike commercial
        // sign-out, which clears it.
        Assert.Equal(Device(false) with { IsActivated = false }, Store.Saved);

        // Sandbox device calls send the activation id as their body alongside the bearer token.
        const string device = $$"""{"activationId":"{{Id}}"}""";
        Assert.Equal(
            [
                new SentRequest(Sandbox + "v1/checkout", null, """{"plan":"monthly"}"""),
                new SentRequest(Sandbox + "v1/license/activate", Token, device),
                new SentRequest(Sandbox + "v1/license/validate", Token, device),
                new SentRequest(Sandbox + "v1/license/deactivate", Token, device)
            ],
            Server.Sent);
    }

    /// <summary>
    /// Sandbox codes differ from commercial ones. A 401 on activate is unconfirmed and a bare 403
    /// is inactive. Checkout accepts only status 200, and it refuses a checkout URL on another host
    /// or a malformed activation id as invalid_checkout.
    /// </summary>
    [Theory]
    [InlineData("activate", 401, "", "unconfirmed")]
    [InlineData("validate", 403, "", "inactive")]
    [InlineData("signout", 500, "", "unavailable")]
    [InlineData("checkout", 201, Checkout, "unavailable")]
    [InlineData("checkout", 200, """{"checkoutUrl":"https://pay.example/cs_1","activationId":"act_0123456789abcdef0123456789abcdef","deviceToken":"device-token_0123456789ABCDEFabcdef"}""", "invalid_checkout")]
    [InlineData("checkout", 200, """{"checkoutUrl":"https://checkout.stripe.com/c/pay/cs_1","activationId":"act_1","deviceToken":"device-token_0123456789ABCDEFabcdef"}""", "invalid_checkout")]
    [InlineData("activate", 200, """{"allowed":false,"validUntilUtc":"2999-01-01T00:00:00Z"}""", "inactive")]
    [InlineData("validate", 200, "[", "invalid_response")]
    public async Task Sandbox_failures_map_to_their_codes(string call, int status, string answer, string code)
    {
        // Checkout starts with no credential and the other calls with an activated sandbox one;
        // either way the store must end as it began.
        var saved = Store.Saved = call == "checkout" ? null : Device(false);
        var (result, licensed) = await Run(call, status, answer, commercial: false);

        Assert.Equal((false, code), (result.Success, result.Code));
        Assert.False(licensed);
        Assert.Equal(saved, Store.Saved);
    }
}
