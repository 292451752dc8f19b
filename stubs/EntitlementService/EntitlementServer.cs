// Stand-in for the licence/subscription service that HostedEntitlementService calls: its email
// sign-in, Stripe billing and licence checks, in commercial and Stripe TEST (sandbox) mode. It
// answers unpaid: the sign-in code goes to its console (in place of the email), no trial is
// granted, checkout is never paid, activate and validate refuse. Only a test's own in-process
// MarkPaid call makes an account paid.
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;

namespace PrintThread.Stubs;

public sealed class EntitlementServer : IDisposable
{
    private sealed record Device(string ActivationId, string Account, bool Sandbox);
    private sealed record Challenge(string Email, string Code);

    private readonly HttpListener listener = new();
    private readonly TextWriter mail;
    private readonly object sync = new();
    private readonly Dictionary<string, Challenge> challenges = [];
    private readonly Dictionary<string, Device> devices = [];
    private readonly HashSet<string> paid = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>Listens on 127.0.0.1 at the port (0 takes a free one); sign-in codes go to mail.</summary>
    public EntitlementServer(int port = 0, TextWriter? mail = null)
    {
        if (port == 0)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
        }

        this.mail = mail ?? Console.Out;
        BaseAddress = new Uri($"http://127.0.0.1:{port}/");
        listener.Prefixes.Add(BaseAddress.AbsoluteUri);
        listener.Start();
        _ = ListenAsync();
    }

    public Uri BaseAddress { get; }

    /// <summary>Marks an account paid: an email that signed in, or a sandbox activation id.</summary>
    public void MarkPaid(string account)
    {
        lock (sync) paid.Add(account.Trim());
    }

    public void Dispose() => listener.Close();

    public static void Main(string[] args)
    {
        using var server = new EntitlementServer(args.Length > 0 ? int.Parse(args[0]) : 5080);
        Console.WriteLine($"Entitlement service stand-in listening on {server.BaseAddress} (unpaid)");
        Thread.Sleep(Timeout.Infinite);
    }

    private async Task ListenAsync()
    {
        while (true)
        {
            HttpListenerContext context;
            try
            {
                context = await listener.GetContextAsync().ConfigureAwait(false);
            }
            catch (Exception) when (!listener.IsListening)
            {
                return;
            }

            Answer(context);
        }
    }

    private void Answer(HttpListenerContext context)
    {
        var request = context.Request;
        var bearer = request.Headers["Authorization"] is { } header && header.StartsWith("Bearer ", StringComparison.Ordinal)
            ? header.Substring(7) : null;
        (int Status, object? Body) reply = (405, null);
        if (request.HttpMethod == "POST")
        {
            try
            {
                using var reader = new StreamReader(request.InputStream, Encoding.UTF8);
                using var body = JsonDocument.Parse(reader.ReadToEnd());
                lock (sync) reply = Route(request.Url.AbsolutePath, bearer, body.RootElement);
            }
            catch (JsonException)
            {
                reply = (400, null);
            }
        }

        using var response = context.Response;
        response.StatusCode = reply.Status;
        // Under Mono, a kept-alive HttpListener connection now and then answers garbled: one request per connection.
        response.KeepAlive = false;
        response.Headers["X-PrintThread-Request"] = Guid.NewGuid().ToString("N");
        var bytes = reply.Body is null ? [] : JsonSerializer.SerializeToUtf8Bytes(reply.Body);
        response.ContentType = "application/json";
        response.ContentLength64 = bytes.Length;
        response.OutputStream.Write(bytes, 0, bytes.Length);
    }

    private (int, object?) Route(string path, string? bearer, JsonElement body)
    {
        switch (path)
        {
            case "/v1/account/send-code":
                return SendCode(Text(body, "email").Trim());
            case "/v1/account/sign-in":
                return SignIn(Text(body, "challengeId"), Text(body, "code"));
            case "/v1/checkout" when bearer is null:
                // Stripe TEST mode: checkout without a device creates the sandbox device.
                var sandbox = NewDevice(null);
                return (200, new { checkoutUrl = CheckoutUrl(), activationId = sandbox.ActivationId, deviceToken = sandbox.Token });
        }

        if (bearer is null || !devices.TryGetValue(bearer, out var device))
        {
            return (401, null);
        }

        var isPaid = paid.Contains(device.Account);
        switch (path)
        {
            case "/v1/account/trial":
                return Problem(isPaid ? "subscription_exists" : "trial_expired");
            case "/v1/checkout":
                return (200, new { url = CheckoutUrl() });
            case "/v1/checkout/reset":
                return (200, new { });
            case "/v1/billing/portal":
                // The portal link is a random id built here with no call to Stripe, so unlike a
                // real Stripe billing portal session it opens no working page.
                return isPaid ? (200, new { url = "https://billing.stripe.com/p/session/test_" + Hex(12) }) : Problem("no_paid_subscription");
            case "/v1/license/activate" or "/v1/license/validate":
                if (device.Sandbox && Text(body, "activationId") != device.ActivationId)
                {
                    return (401, null);
                }

                return isPaid
                    ? (200, new { allowed = true, validUntilUtc = DateTimeOffset.UtcNow.AddDays(30), code = "active" })
                    : device.Sandbox ? (401, null) : Problem("trial_expired");
            case "/v1/license/deactivate":
                // A Stripe TEST device stays, so that its activation can be activated again.
                if (!device.Sandbox)
                {
                    devices.Remove(bearer);
                }

                return (200, new { });
            default:
                return (404, null);
        }
    }

    private (int, object?) SendCode(string email)
    {
        var at = email.IndexOf('@');
        if (at < 1 || at == email.Length - 1)
        {
            return (400, null);
        }

        var challengeId = Hex(24);
        var code = RandomNumberGenerator.GetInt32(100_000_000).ToString("D8");
        challenges[challengeId] = new Challenge(email, code);
        mail.WriteLine($"Sign-in code for {email}: {code}");
        mail.Flush();
        return (200, new { challengeId });
    }

    private (int, object?) SignIn(string challengeId, string code)
    {
        if (!challenges.TryGetValue(challengeId, out var challenge) || challenge.Code != code)
        {
            return (401, null);
        }

        // A code signs in once.
        challenges.Remove(challengeId);
        var device = NewDevice(challenge.Email);
        return (200, new { activationId = device.ActivationId, deviceToken = device.Token });
    }

    private (string ActivationId, string Token) NewDevice(string? email)
    {
        var activationId = "act_" + Hex(16);
        var token = Convert.ToBase64String(Bytes(32)).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        devices[token] = new Device(activationId, email ?? activationId, email is null);
        return (activationId, token);
    }

    private static (int, object?) Problem(string code) => (403, new { code });

    /// <summary>
    /// The checkout link is a random cs_test_ id made up here with no call to Stripe, so unlike a
    /// session Stripe creates it leads to no payment page and no payment can complete through it.
    /// </summary>
    private static string CheckoutUrl() => "https://checkout.stripe.com/c/pay/cs_test_" + Hex(16);

    private static string Text(JsonElement body, string name) =>
        body.ValueKind == JsonValueKind.Object && body.TryGetProperty(name, out var value) && value.ValueKind == JsonValueKind.String
            ? value.GetString()! : "";

    private static string Hex(int bytes) => string.Concat(Bytes(bytes).Select(b => b.ToString("x2")));

    private static byte[] Bytes(int count)
    {
        var bytes = new byte[count];
        using var random = RandomNumberGenerator.Create();
        random.GetBytes(bytes);
        return bytes;
    }
}
