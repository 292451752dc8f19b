/*
 * Stands in for the licence server and credential storage so the licence service can be tested end
 * to end in memory. ScriptedService answers inside HttpClient, MemoryStore holds the credential,
 * and LicensingTestBase wires both into a new HostedEntitlementService for each call. A test
 * scripts answers on Server, seeds or inspects Store.Saved, and runs calls by name. Every request
 * the service makes lands in Server.Sent for exact comparison.
 */
using System.Net;
using System.Text;
using PrintThread.Licensing;

namespace PrintThread.Tests;

/// <summary>
/// Bearer is the Authorization header's parameter, so it is null when no token was sent.
/// </summary>
public sealed record SentRequest(string Uri, string? Bearer, string Body);

/// <summary>
/// A test's own licence service behind HttpClient: a scripted answer per path (null hangs until
/// cancelled), and a record of every request.
/// </summary>
public sealed class ScriptedService : HttpMessageHandler
{
    /// <summary>
    /// Keyed by path relative to the base address; a null entry marks a path that hangs.
    /// </summary>
    private readonly Dictionary<string, (int Status, string Body, string? Support, string? Request)?> answers = [];
    public List<SentRequest> Sent { get; } = [];

    public ScriptedService On(string path, int status, string body = "{}", string? support = null, string? request = null)
    {
        // Scripting a path again replaces its previous answer, and returning this lets answers
        // chain.
        answers[path] = (status, body, support, request);
        return this;
    }

    public void Hang(string path) => answers[path] = null;

    protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken ct)
    {
        // The request is recorded before matching, so hung requests still appear in Sent; every
        // request must carry content.
        Sent.Add(new(request.RequestUri!.AbsoluteUri, request.Headers.Authorization?.Parameter, await request.Content!.ReadAsStringAsync()));
        // The request matches the one scripted path that its absolute path ends with after a
        // slash. Single throws if no path or several paths match, for example when a path is
        // unscripted.
        if (answers[answers.Keys.Single(path => request.RequestUri.AbsolutePath.EndsWith("/" + path))] is not { } answer)
        {
            // Waits until the client's timeout cancels ct, which throws, so the throw below is
            // never reached.
            await Task.Delay(Timeout.Infinite, ct);
            throw new InvalidOperationException();
        }

        var response = new HttpResponseMessage((HttpStatusCode)answer.Status) { Content = new StringContent(answer.Body, Encoding.UTF8, "application/json") };
        // Support and request values given to On come back as these response headers.
        response.Headers.TryAddWithoutValidation("X-PrintThread-Support", answer.Support);
        response.Headers.TryAddWithoutValidation("X-PrintThread-Request", answer.Request);
        return response;
    }
}

public sealed class MemoryStore : IHostedCredentialStore
{
    /// <summary>
    /// The public setter lets tests seed and inspect the credential directly.
    /// </summary>
    public HostedCredential? Saved { get; set; }
    public HostedCredential? Load() => Saved;
    public void Save(HostedCredential credential) => Saved = credential;
    public void Clear() => Saved = null;
}

/// <summary>A service over the scripted server and an in-memory store, and each call by name.</summary>
public abstract class LicensingTestBase
{
    protected const string Api = "https://licence.example/";
    protected const string Sandbox = "https://sandbox.example:8443/api/";
    protected const string Id = "act_0123456789abcdef0123456789abcdef";
    protected const string Token = "device-token_0123456789ABCDEFabcdef";
    protected const string Access = """{"allowed":true,"validUntilUtc":"2999-01-01T00:00:00Z","code":"active"}""";
    protected const string CheckoutUrl = "https://checkout.stripe.com/c/pay/cs_test_1";
    /// <summary>
    /// Each test instance gets its own server and store. Send-code is scripted in advance with a
    /// valid challenge id, so sign-in flows need only script sign-in.
    /// </summary>
    protected readonly ScriptedService Server = new ScriptedService()
        .On("v1/account/send-code", 200, """{"challengeId":"0123456789abcdef0123456789abcdef0123456789ABCDEF"}""");
    protected readonly MemoryStore Store = new();

    /// <summary>
    /// Local-only calls have an empty path and are run directly through Calls, never through Run.
    /// </summary>
    protected static readonly Dictionary<string, (string Path, Func<HostedEntitlementService, Task<LicenseResult>> Run)> Calls = new()
    {
        ["send-code"] = ("v1/account/send-code", s => s.RequestSignInCodeAsync(" a@b.example ")),
        ["sign-in"] = ("v1/account/sign-in", SignIn(" 12345678 ")),
        ["short-code"] = ("v1/account/sign-in", SignIn("1234567")),
        ["trial"] = ("v1/account/trial", s => s.StartTrialAsync()),
        ["checkout"] = ("v1/checkout", s => s.StartCheckoutAsync(SubscriptionPlan.Yearly)),
        ["reset"] = ("v1/checkout/reset", s => s.ResetCheckoutAsync()),
        ["portal"] = ("v1/billing/portal", s => s.OpenBillingPortalAsync()),
        ["activate"] = ("v1/license/activate", s => s.ActivateAsync()),
        ["validate"] = ("v1/license/validate", s => s.ValidateAsync()),
        ["signout"] = ("v1/license/deactivate", s => s.DeactivateAsync()),
        ["blank-email"] = ("", s => s.RequestSignInCodeAsync(" ")),
        ["code-first"] = ("", s => s.SignInAsync("12345678")),
        ["odd-plan"] = ("", s => s.StartCheckoutAsync((SubscriptionPlan)7))
    };

    /// <summary>
    /// Requests a code first so the service holds a challenge for the code under test.
    /// </summary>
    private static Func<HostedEntitlementService, Task<LicenseResult>> SignIn(string code) => async service =>
    {
        await service.RequestSignInCodeAsync("a@b.example");
        return await service.SignInAsync(code);
    };

    protected static string Base(bool commercial) => commercial ? Api : Sandbox;

    /// <summary>
    /// An activated credential with the shared id and token, the monthly plan and no checkout URL,
    /// at the chosen mode's base address.
    /// </summary>
    protected static HostedCredential Device(bool commercial = true) =>
        new(Id, Token, SubscriptionPlan.Monthly, Base(commercial), true, null);

    /// <summary>
    /// Each service gets a new HttpClient over the shared Server, so the requests of all services
    /// in a test land in one Sent list.
    /// </summary>
    protected HostedEntitlementService Service(bool commercial = true, string? api = null, bool loopback = false, int timeoutMs = 10_000) =>
        new(new HostedLicenseOptions(api ?? Base(commercial), commercial, loopback), Store, new HttpClient(Server) { Timeout = TimeSpan.FromMilliseconds(timeoutMs) });

    /// <summary>Answers the call's path with status and body, then runs the call on a new service.</summary>
    protected async Task<(LicenseResult Result, bool Licensed)> Run(string call, int status = 200, string body = "{}", bool commercial = true)
    {
        Server.On(Calls[call].Path, status, body);
        using var service = Service(commercial);
        // IsLicensed is read after the call, while the service is still alive.
        return (await Calls[call].Run(service), service.IsLicensed);
    }
}
