/*
 * Issues, checks and signs out device licenses against a hosted HTTP service, in one of two modes
 * fixed at construction by the options' Commercial flag. In commercial mode an emailed challenge
 * and code yield a device credential, which later trial, checkout, billing-portal, access and
 * sign-out calls send as a bearer token. In test mode a checkout creates the credential, and an
 * explicit activate step marks it activated. Both modes persist credentials through the injected
 * store and run requests through RunAsync, which serializes them on one semaphore, clears
 * IsLicensed first and turns exceptions into failed LicenseResult values. PostAsync sends every
 * request and, in commercial mode, records timing and outcome diagnostics.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Text.Json;

namespace PrintThread.Licensing;

public sealed class HostedEntitlementService : IEntitlementService, IDisposable
{
    /// <summary>
    /// JSON response shapes read through ReadFromJsonAsync; a body that does not match throws
    /// JsonException, which RunAsync reports as invalid_response.
    /// </summary>
    private record SignInChallenge(string ChallengeId);
    private record SignedInDevice(string ActivationId, string DeviceToken);
    private record ProviderPage(string Url);
    private record ProblemCode(string Code);
    private record CheckoutResponse(string CheckoutUrl, string ActivationId, string DeviceToken);
    private record AccessDecision(bool Allowed, DateTimeOffset? ValidUntilUtc, string Code);
    /// <summary>
    /// Held only in memory between RequestSignInCodeAsync and a successful SignInAsync, so a new
    /// service instance needs a fresh code.
    /// </summary>
    private string? challengeId;

    /// <summary>
    /// Commercial mode only: posts the trimmed email, then keeps the returned challenge id for
    /// SignInAsync.
    /// </summary>
    public Task<LicenseResult> RequestSignInCodeAsync(string email, CancellationToken cancellationToken = default) =>
        RunAsync(async ct =>
        {
            if (!IsCommercial)
            {
                return AccountModeRequired();
            }

            if (string.IsNullOrWhiteSpace(email))
            {
                return Fail("email_required", "Enter your email address.");
            }

            using var response = await PostAsync(
                "v1/account/send-code",
                new { email = email.Trim() },
                null,
                ct).ConfigureAwait(false);
            // A 400 is treated as a rejected address before the general failure mapping, which
            // would otherwise report it as unavailable.
            if (response.StatusCode == HttpStatusCode.BadRequest)
            {
                return Fail("invalid_email", "Enter a valid email address.");
            }

            if (!response.IsSuccessStatusCode)
            {
                return await CommercialFailure(response, ct).ConfigureAwait(false);
            }

            var challenge = await response.Content.ReadFromJsonAsync<SignInChallenge>(ct).ConfigureAwait(false);
            // The challenge must be exactly 48 ASCII hex characters of either case; a missing,
            // shorter or non-hex value leaves any earlier challenge in place.
            if (challenge?.ChallengeId is not { Length: 48 } id || !id.All(char.IsAsciiHexDigit))
            {
                return Fail("invalid_response", "The license service returned an invalid sign-in challenge.");
            }

            // Each successful request replaces the previous challenge, so only the latest emailed
            // code can be used.
            challengeId = id;
            return new LicenseResult(
                true,
                "code_sent",
                "Check your email and enter the eight-digit code.");
        }, cancellationToken);

    /// <summary>
    /// Exchanges the latest challenge plus the emailed code for a device credential and saves it as
    /// already activated.
    /// </summary>
    public Task<LicenseResult> SignInAsync(string code, CancellationToken cancellationToken = default) =>
        RunAsync(async ct =>
        {
            if (!IsCommercial)
            {
                return AccountModeRequired();
            }

            // Without a prior successful send-code call there is nothing to pair the code with, so
            // no request is made.
            if (challengeId is null)
            {
                return Fail("code_needed", "Select Send code first.");
            }

            // Surrounding whitespace is dropped, so " 12345678 " passes, while "1234 5678" fails
            // the eight-digit check.
            var normalizedCode = code.Trim();
            if (normalizedCode.Length != 8 || !normalizedCode.All(char.IsAsciiDigit))
            {
                return Fail("invalid_code", "Enter the eight-digit code from your email.");
            }

            using var response = await PostAsync(
                "v1/account/sign-in",
                new { challengeId, code = normalizedCode },
                null,
                ct).ConfigureAwait(false);
            // 401 means the server rejected the code; the challenge is kept, so another code can
            // be tried against it.
            if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                return Fail("invalid_code", "The code is incorrect, expired or already used. Request a new code if needed.");
            }

            if (!response.IsSuccessStatusCode)
            {
                return await CommercialFailure(response, ct).ConfigureAwait(false);
            }

            var device = await response.Content.ReadFromJsonAsync<SignedInDevice>(ct).ConfigureAwait(false);
            if (device is null || !IsCredential(device.ActivationId, device.DeviceToken))
            {
                return Fail("invalid_response", "The license service returned invalid device data.");
            }

            // The credential records this service's base address so MatchesServer can reject it if
            // the configured address later changes; Monthly is stored as the plan for commercial
            // sign-ins.
            store.Save(new HostedCredential(
                device.ActivationId,
                device.DeviceToken,
                SubscriptionPlan.Monthly,
                apiBase.AbsoluteUri,
                true,
                null));
            // Cleared only after the credential is saved, so a failed save keeps the challenge
            // usable.
            challengeId = null;
            return new LicenseResult(
                true,
                "signed_in",
                "Signed in. Select Start free trial, or Check access if you already have a trial or subscription.");
        }, cancellationToken);

    /// <summary>
    /// Uses the same access-decision handling as activate and validate, so a started trial also
    /// sets IsLicensed.
    /// </summary>
    public Task<LicenseResult> StartTrialAsync(CancellationToken cancellationToken = default) =>
        CheckCommercialAccessAsync("v1/account/trial", cancellationToken);

    /// <summary>
    /// The returned page address must be an https URL on billing.stripe.com, or the result is
    /// invalid_redirect.
    /// </summary>
    public Task<LicenseResult> OpenBillingPortalAsync(CancellationToken cancellationToken = default) =>
        OpenProviderPage(
            "v1/billing/portal",
            new { },
            "billing.stripe.com",
            "Open Stripe to manage your subscription.",
            cancellationToken);

    /// <summary>
    /// Asks the service to drop any open checkout for this device; any 2xx counts as success.
    /// </summary>
    public Task<LicenseResult> ResetCheckoutAsync(CancellationToken cancellationToken = default) =>
        WithCommercialDevice(async (credential, ct) =>
        {
            using var response = await PostAsync(
                "v1/checkout/reset",
                new { },
                credential.DeviceToken,
                ct).ConfigureAwait(false);
            return response.IsSuccessStatusCode
                ? new LicenseResult(true, "checkout_reset", "No Checkout is open.")
                : await CommercialFailure(response, ct).ConfigureAwait(false);
        }, cancellationToken);

    /// <summary>
    /// An undefined enum value fails at once without entering RunAsync, so it neither takes the
    /// gate nor clears IsLicensed nor is recorded by Observe.
    /// </summary>
    private Task<LicenseResult> StartCommercialCheckoutAsync(
        SubscriptionPlan plan,
        CancellationToken cancellationToken) =>
        !Enum.IsDefined(plan)
            ? Task.FromResult(Fail("invalid_plan", "Select a subscription plan."))
            : OpenProviderPage(
                "v1/checkout",
                new { plan = plan == SubscriptionPlan.Monthly ? "monthly" : "yearly" },
                "checkout.stripe.com",
                "Finish payment in Stripe, then select Check access.",
                cancellationToken,
                plan);

    /// <summary>
    /// Posts with the device token and returns the provider URL only if TryCheckoutUrl accepts it
    /// for the expected host; diagnosticPlan is passed only to the diagnostics.
    /// </summary>
    private Task<LicenseResult> OpenProviderPage(
        string path,
        object body,
        string host,
        string message,
        CancellationToken cancellationToken,
        SubscriptionPlan? diagnosticPlan = null) =>
        WithCommercialDevice(async (credential, ct) =>
        {
            using var response = await PostAsync(
                path,
                body,
                credential.DeviceToken,
                ct,
                diagnosticPlan).ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                return await CommercialFailure(response, ct).ConfigureAwait(false);
            }

            var page = await response.Content.ReadFromJsonAsync<ProviderPage>(ct).ConfigureAwait(false);
            return TryCheckoutUrl(page?.Url, out var url, host)
                ? new LicenseResult(true, "provider_page", message, url)
                : Fail("invalid_redirect", "Stripe returned an unexpected address.");
        }, cancellationToken);

    /// <summary>
    /// Shared by trial, activate and validate in commercial mode; path picks the endpoint, and the
    /// JSON decision is judged on the client.
    /// </summary>
    private Task<LicenseResult> CheckCommercialAccessAsync(string path, CancellationToken cancellationToken) =>
        WithCommercialDevice(async (credential, ct) =>
        {
            using var response = await PostAsync(path, new { }, credential.DeviceToken, ct).ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                return await CommercialFailure(response, ct).ConfigureAwait(false);
            }

            var decision = await response.Content.ReadFromJsonAsync<AccessDecision>(ct).ConfigureAwait(false);
            // Access needs Allowed true and a ValidUntilUtc later than now; a missing expiry or
            // one equal to the current instant counts as inactive.
            if (decision is not { Allowed: true, ValidUntilUtc: { } until } || until <= DateTimeOffset.UtcNow)
            {
                return Fail("inactive", "Your account has no current license access.");
            }

            // RunAsync set IsLicensed to false before this operation, and only this line and its
            // test-mode counterpart set it back to true.
            IsLicensed = true;
            // These three status codes are recorded in addition to the "verified" code that
            // Observe records for the returned result.
            if (decision.Code is "active" or "trialing" or "canceling")
            {
                BillingDiagnostics.Outcome(decision.Code);
            }
            return new LicenseResult(
                true,
                "verified",
                decision.Code == "trialing"
                    ? $"Free trial active through {until.LocalDateTime:g}."
                    : "Subscription access verified.");
        }, cancellationToken);

    /// <summary>
    /// Deactivates the device on the server, then deletes the local credential.
    /// </summary>
    private Task<LicenseResult> SignOutCommercialAsync(CancellationToken cancellationToken) =>
        WithCommercialDevice(async (credential, ct) =>
        {
            using var response = await PostAsync(
                "v1/license/deactivate",
                new { },
                credential.DeviceToken,
                ct).ConfigureAwait(false);
            // 401 is accepted as well, so a token the server no longer recognises can still be
            // cleared locally.
            if (!response.IsSuccessStatusCode && response.StatusCode != HttpStatusCode.Unauthorized)
            {
                return await CommercialFailure(response, ct).ConfigureAwait(false);
            }

            store.Clear();
            return new LicenseResult(
                true,
                "signed_out",
                "Signed out of this device. Sign in again to recover your access.");
        }, cancellationToken);

    /// <summary>
    /// Common gate for device calls in commercial mode: checks the mode, loads the credential and
    /// checks it belongs to the configured server before running the operation inside RunAsync.
    /// </summary>
    private Task<LicenseResult> WithCommercialDevice(
        Func<HostedCredential, CancellationToken, Task<LicenseResult>> operation,
        CancellationToken cancellationToken) =>
        RunAsync(async ct =>
        {
            if (!IsCommercial)
            {
                return AccountModeRequired();
            }

            var credential = store.Load();
            if (credential is null)
            {
                return Fail("sign_in_required", "Sign in with your email address.");
            }

            // A credential saved for a different base address, or with ids that fail IsCredential,
            // is not sent anywhere.
            return MatchesServer(credential)
                ? await operation(credential, ct).ConfigureAwait(false)
                : Fail("configuration_changed", "Sign in again for this license service.");
        }, cancellationToken);

    private static LicenseResult AccountModeRequired() =>
        Fail("account_disabled", "This build uses the previous test service.");

    /// <summary>
    /// Maps a non-success commercial response to a result; only 403 and 409 bodies are read for a
    /// problem code.
    /// </summary>
    private static async Task<LicenseResult> CommercialFailure(
        HttpResponseMessage response,
        CancellationToken ct)
    {
        if (response.StatusCode == HttpStatusCode.Unauthorized)
        {
            return Fail("sign_in_required", "Sign in again with your email address.");
        }

        if (response.StatusCode == HttpStatusCode.TooManyRequests)
        {
            return Fail("rate_limited", "Wait a minute before trying again.");
        }

        // Any other status, including redirects, which the owned client does not follow, becomes a
        // generic unavailable result.
        if (response.StatusCode is not HttpStatusCode.Forbidden and not HttpStatusCode.Conflict)
        {
            return Fail("unavailable", "The license service could not complete the request. Try again shortly.");
        }

        // A 403 or 409 body without a known code falls through to the inactive result at the end
        // of the switch.
        var problem = await response.Content.ReadFromJsonAsync<ProblemCode>(ct).ConfigureAwait(false);
        return problem?.Code switch
        {
            "trial_available" => Fail(
                "trial_available",
                "Select Start free trial to use 3D Print Thread for 30 days without a payment method."),
            "trial_required" => Fail(
                "trial_required",
                "Select Start free trial first. You can choose a paid plan after the trial ends."),
            "trial_in_progress" => Fail(
                "trial_in_progress",
                "Your free trial is still active. You can choose a paid plan after it ends."),
            "trial_expired" => Fail("trial_expired", "Your trial ended. Choose a subscription to continue."),
            "checkout_open" => Fail(
                "checkout_open",
                "Resume the original plan or cancel the open Checkout before changing plans."),
            "checkout_preparing" => Fail(
                "checkout_preparing",
                "An earlier Checkout could not be confirmed. Wait before starting another purchase, or open the support report."),
            "checkout_recovery_required" => Fail(
                "checkout_recovery_required",
                "An earlier Checkout needs review. Open the support report before starting another purchase."),
            "account_changed" => Fail("account_changed", "Your account status changed. Select Check access to refresh it."),
            "payment_pending" => Fail("payment_pending", "Stripe is confirming your payment. Check access again shortly."),
            "subscription_exists" => Fail("subscription_exists", "Use Check access or Manage subscription for your existing plan."),
            "subscription_expired" => Fail("subscription_expired", "Your subscription ended. Choose a plan to continue."),
            "payment_inactive" => Fail("payment_inactive", "Open Manage subscription to review your payment status."),
            "no_paid_subscription" => Fail("no_paid_subscription", "The billing portal is available after a paid subscription is confirmed."),
            _ => Fail("inactive", "Check your account status and try again.")
        };
    }

    /// <summary>
    /// Null when the configured address fails ReadApiBase; RunAsync then returns not_configured
    /// before any operation runs.
    /// </summary>
    private readonly Uri apiBase;
    private readonly IHostedCredentialStore store;
    private readonly HttpClient http;
    private readonly bool ownsHttp;
    /// <summary>
    /// Allows one operation at a time, so store reads and writes and the IsLicensed flag are not
    /// interleaved between concurrent calls.
    /// </summary>
    private readonly SemaphoreSlim gate = new(1, 1);

    /// <summary>
    /// Defaults waitForColdStart to true, which selects the longer timeout in commercial mode.
    /// </summary>
    public HostedEntitlementService(
        HostedLicenseOptions options,
        IHostedCredentialStore store,
        HttpClient? http = null) : this(options, store, true, http)
    {
    }

    public HostedEntitlementService(
        HostedLicenseOptions options,
        IHostedCredentialStore store,
        bool waitForColdStart,
        HttpClient? http = null)
    {
        apiBase = ReadApiBase(options);
        IsCommercial = options.Commercial;
        this.store = store;
        // Only a client this instance creates is disposed in Dispose; a passed-in client stays the
        // caller's.
        ownsHttp = http is null;
        // Redirects are not followed, so a 3xx reaches the status checks as a non-success response
        // instead of being sent on to another address.
        this.http = http ?? new HttpClient(new HttpClientHandler { AllowAutoRedirect = false })
        {
            // 90 seconds only when commercial and waitForColdStart are both true, otherwise 12; a
            // passed-in client keeps its own settings.
            Timeout = TimeSpan.FromSeconds(IsCommercial && waitForColdStart ? 90 : 12),
            MaxResponseContentBufferSize = 64 * 1024
        };
    }

    /// <summary>
    /// True only after the latest gated operation verified access; any later operation clears it
    /// when it starts.
    /// </summary>
    public bool IsLicensed { get; private set; }
    public bool IsCommercial { get; }

    /// <summary>
    /// Test mode creates a checkout and credential locally; commercial mode delegates to
    /// StartCommercialCheckoutAsync.
    /// </summary>
    public Task<LicenseResult> StartCheckoutAsync(
        SubscriptionPlan plan,
        CancellationToken cancellationToken = default)
    {
        if (!IsCommercial)
        {
            return RunAsync(async ct =>
            {
                if (!Enum.IsDefined(plan))
                {
                    return Fail("invalid_plan", "Select a subscription plan.");
                }

                var existing = store.Load();
                if (existing is not null)
                {
                    if (!MatchesServer(existing))
                    {
                        return WrongServer();
                    }

                    // An unfinished checkout for the same plan reuses its saved URL instead of
                    // creating a second one; a different plan or an activated credential falls
                    // through to existing_activation.
                    if (!existing.IsActivated && existing.Plan == plan
                        && TryCheckoutUrl(existing.CheckoutUrl, out var unfinishedUrl))
                    {
                        return CheckoutReady(unfinishedUrl!);
                    }

                    return Fail("existing_activation", "This profile already has a test checkout or activation. Use Activate after checkout or Check access.");
                }

                // Any defined plan other than Monthly is sent as "yearly".
                var planName = plan == SubscriptionPlan.Monthly ? "monthly" : "yearly";
                using var response = await PostAsync("v1/checkout", new { plan = planName }, null, ct).ConfigureAwait(false);
                // Test mode accepts exactly 200; any other status, even another 2xx, goes through
                // FailedRequest.
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    return FailedRequest(response.StatusCode);
                }

                var session = await response.Content.ReadFromJsonAsync<CheckoutResponse>(ct).ConfigureAwait(false);
                if (session is null || !IsCredential(session.ActivationId, session.DeviceToken)
                    || !TryCheckoutUrl(session.CheckoutUrl, out var checkoutUrl))
                {
                    return Fail("invalid_checkout", "The test service returned an invalid checkout.");
                }

                // Saved as not activated, with the checkout URL kept so a repeat request for the
                // same plan can return it.
                store.Save(new HostedCredential(
                    session.ActivationId,
                    session.DeviceToken,
                    plan,
                    apiBase.AbsoluteUri,
                    false,
                    checkoutUrl!.AbsoluteUri));
                return CheckoutReady(checkoutUrl);
            }, cancellationToken);
        }

        return StartCommercialCheckoutAsync(plan, cancellationToken);
    }

    /// <summary>
    /// Test mode activates the saved credential; commercial mode posts to the activate endpoint
    /// with the device token.
    /// </summary>
    public Task<LicenseResult> ActivateAsync(CancellationToken cancellationToken = default)
    {
        if (!IsCommercial)
        {
            return CheckAccessAsync(activate: true, cancellationToken);
        }

        return CheckCommercialAccessAsync("v1/license/activate", cancellationToken);
    }

    public Task<LicenseResult> ValidateAsync(CancellationToken cancellationToken = default)
    {
        if (!IsCommercial)
        {
            return CheckAccessAsync(activate: false, cancellationToken);
        }

        return CheckCommercialAccessAsync("v1/license/validate", cancellationToken);
    }

    /// <summary>
    /// Test mode keeps the credential and only clears IsActivated; commercial mode signs out and
    /// deletes the credential.
    /// </summary>
    public Task<LicenseResult> DeactivateAsync(CancellationToken cancellationToken = default)
    {
        if (!IsCommercial)
        {
            return RunAsync(async ct =>
            {
                var credential = store.Load();
                if (credential is null)
                {
                    return NeedsActivation();
                }

                if (!MatchesServer(credential))
                {
                    return WrongServer();
                }

                if (!credential.IsActivated)
                {
                    return Fail("not_activated", "There is no active test device to deactivate.");
                }

                using var response = await PostAsync(
                    "v1/license/deactivate",
                    new { activationId = credential.ActivationId },
                    credential.DeviceToken,
                    ct).ConfigureAwait(false);
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    return FailedRequest(response.StatusCode);
                }

                // The activation id and token remain, so ActivateAsync can later reactivate the
                // same subscription.
                store.Save(credential with { IsActivated = false });
                return new LicenseResult(true, "deactivated", "Test device deactivated. Its subscription can be reactivated in this profile.");
            }, cancellationToken);
        }

        return SignOutCommercialAsync(cancellationToken);
    }

    /// <summary>
    /// Test-mode access check: validate needs an activated credential, while activate accepts a
    /// credential from an unfinished checkout.
    /// </summary>
    private Task<LicenseResult> CheckAccessAsync(bool activate, CancellationToken cancellationToken) =>
        RunAsync(async ct =>
        {
            var credential = store.Load();
            if (credential is null)
            {
                return NeedsActivation();
            }

            if (!MatchesServer(credential))
            {
                return WrongServer();
            }

            if (!activate && !credential.IsActivated)
            {
                return NeedsActivation();
            }

            var path = activate ? "v1/license/activate" : "v1/license/validate";
            using var response = await PostAsync(path, new { activationId = credential.ActivationId }, credential.DeviceToken, ct).ConfigureAwait(false);
            if (response.StatusCode != HttpStatusCode.OK)
            {
                return FailedRequest(response.StatusCode);
            }

            var decision = await response.Content.ReadFromJsonAsync<AccessDecision>(ct).ConfigureAwait(false);
            if (decision is not { Allowed: true, ValidUntilUtc: { } until } || until <= DateTimeOffset.UtcNow)
            {
                return Fail("inactive", "The test subscription has no current access.");
            }

            // Only activation persists state: it marks the credential activated and drops the
            // checkout URL, so StartCheckoutAsync stops offering it.
            if (activate)
            {
                store.Save(credential with { IsActivated = true, CheckoutUrl = null });
            }

            IsLicensed = true;
            return new LicenseResult(true, "verified", "Stripe TEST access verified online.");
        }, cancellationToken);

    /// <summary>
    /// Wraps every gated operation: waits for the gate, runs the operation, and converts
    /// cancellation, HTTP, JSON and storage exceptions into failed results, each passed through
    /// Observe.
    /// </summary>
    private async Task<LicenseResult> RunAsync(
        Func<CancellationToken, Task<LicenseResult>> operation,
        CancellationToken ct)
    {
        try
        {
            await gate.WaitAsync(ct).ConfigureAwait(false);
        }
        catch (OperationCanceledException)
        {
            // The gate was not acquired here, so this path returns before the finally block that
            // releases it.
            return Observe(Fail("cancelled", "License request cancelled."));
        }

        try
        {
            // Cleared before every operation, including ones that never check access, such as
            // sign-in or opening the billing portal.
            IsLicensed = false;
            // Checked inside the gate so an unusable base address is reported as a normal failed
            // result instead of throwing.
            return apiBase is null
                ? Observe(Fail("not_configured", "The license service address is missing or invalid."))
                : Observe(await operation(ct).ConfigureAwait(false));
        }
        catch (OperationCanceledException)
        {
            return Observe(Fail("timeout", "The license check was cancelled or timed out."));
        }
        catch (HttpRequestException)
        {
            return Observe(Fail("unavailable", "The license service is unavailable. Try again shortly."));
        }
        catch (JsonException)
        {
            return Observe(Fail("invalid_response", "The entitlement service returned an invalid response."));
        }
        catch (Exception exception) when (exception is IOException or UnauthorizedAccessException or
            System.Security.Cryptography.CryptographicException or System.ComponentModel.Win32Exception)
        {
            return Observe(Fail("storage_error", "The protected device data could not be read or saved."));
        }
        finally
        {
            gate.Release();
        }
    }

    /// <summary>
    /// In commercial mode every result produced by RunAsync is recorded by its code before it is
    /// returned.
    /// </summary>
    private LicenseResult Observe(LicenseResult result)
    {
        if (IsCommercial)
        {
            BillingDiagnostics.Outcome(result.Code);
        }
        return result;
    }

    /// <summary>
    /// Posts body as JSON to path resolved against apiBase, with an optional bearer token; the
    /// caller owns and disposes the returned response.
    /// </summary>
    private async Task<HttpResponseMessage> PostAsync(
        string path,
        object body,
        string? token,
        CancellationToken ct,
        SubscriptionPlan? diagnosticPlan = null)
    {
        using var request = new HttpRequestMessage(HttpMethod.Post, new Uri(apiBase, path))
        {
            Content = JsonContent.Create(body)
        };
        if (token is not null)
        {
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
        }

        // Test mode sends without diagnostics; exceptions still reach RunAsync.
        if (!IsCommercial)
        {
            return await http.SendAsync(request, ct).ConfigureAwait(false);
        }

        // Elapsed time is measured from here, so the logged milliseconds include waiting for the
        // response headers.
        var started = Stopwatch.GetTimestamp();
        try
        {
            var response = await http.SendAsync(request, ct).ConfigureAwait(false);
            BillingDiagnostics.HttpResult(
                path,
                diagnosticPlan,
                (int)response.StatusCode,
                (long)Stopwatch.GetElapsedTime(started).TotalMilliseconds,
                Header("X-PrintThread-Request"),
                Header("X-PrintThread-Support"),
                null);
            return response;

            // Reads the first value of a response header, or null when the header is absent.
            string? Header(string name) =>
                response.Headers.TryGetValues(name, out var values) ? values.FirstOrDefault() : null;
        }
        catch (HttpRequestException exception)
        {
            BillingDiagnostics.HttpResult(
                path,
                diagnosticPlan,
                null,
                (long)Stopwatch.GetElapsedTime(started).TotalMilliseconds,
                null,
                null,
                exception.HttpRequestError.ToString());
            throw;
        }
        catch (OperationCanceledException)
        {
            BillingDiagnostics.HttpResult(
                path,
                diagnosticPlan,
                null,
                (long)Stopwatch.GetElapsedTime(started).TotalMilliseconds,
                null,
                null,
                ct.IsCancellationRequested ? "cancelled" : "timeout");
            throw;
        }
    }

    /// <summary>
    /// Credential must name exactly the current base address, compared case-sensitively, and hold
    /// well-formed ids.
    /// </summary>
    private bool MatchesServer(HostedCredential credential) =>
        string.Equals(credential.ApiBaseUrl, apiBase.AbsoluteUri, StringComparison.Ordinal) &&
        IsCredential(credential.ActivationId, credential.DeviceToken);

    /// <summary>
    /// Activation id: "act_" plus 32 lowercase hex digits, 36 characters in all. Token: 32 to 128
    /// ASCII letters, digits, '-' or '_'.
    /// </summary>
    private static bool IsCredential(string? id, string? token) =>
        id is { Length: 36 } && id.StartsWith("act_", StringComparison.Ordinal)
            && id.AsSpan(4).IndexOfAnyExcept("0123456789abcdef") < 0
            && token is { Length: >= 32 and <= 128 } && token.All(character =>
                char.IsAsciiLetterOrDigit(character) || character is '-' or '_');

    /// <summary>
    /// Returns a normalized absolute base address ending in "/", or null when the options do not
    /// give an acceptable one.
    /// </summary>
    private static Uri? ReadApiBase(HostedLicenseOptions options)
    {
        // User info, a fragment or a query string makes the address unusable, since relative
        // endpoint paths are resolved against it.
        if (!Uri.TryCreate(options.ApiBaseUrl, UriKind.Absolute, out var uri)
            || uri.UserInfo.Length != 0 || uri.Fragment.Length != 0 || uri.Query.Length != 0)
        {
            return null;
        }

        var loopback = options.AllowLoopbackHttp && uri.Scheme == Uri.UriSchemeHttp
            && IPAddress.TryParse(uri.DnsSafeHost.Trim('[', ']'), out var address)
            && IPAddress.IsLoopback(address);
        if (uri.Scheme != Uri.UriSchemeHttps && !loopback)
        {
            return null;
        }

        if (options.Commercial
            && (uri.AbsolutePath != "/" || (!loopback && (!uri.IsDefaultPort || uri.IsLoopback))))
        {
            return null;
        }

        return new Uri(uri.AbsoluteUri.TrimEnd('/') + "/");
    }

    /// <summary>
    /// Accepts only an https URL on the default port with no user info whose host equals host,
    /// ignoring case; uri is null when parsing fails.
    /// </summary>
    private static bool TryCheckoutUrl(
        string? value,
        out Uri? uri,
        string host = "checkout.stripe.com") =>
        Uri.TryCreate(value, UriKind.Absolute, out uri)
            && uri.Scheme == Uri.UriSchemeHttps
            && uri.IsDefaultPort
            && uri.UserInfo.Length == 0
            && string.Equals(uri.Host, host, StringComparison.OrdinalIgnoreCase);

    private static LicenseResult CheckoutReady(Uri url) =>
        new(true, "checkout_ready", "Complete Stripe TEST checkout, then select Activate after checkout.", url);

    private static LicenseResult NeedsActivation() =>
        Fail("not_activated", "Start Stripe TEST checkout or activate an existing subscription.");

    private static LicenseResult WrongServer() =>
        Fail("configuration_changed", "The saved test activation belongs to another entitlement service.");

    /// <summary>
    /// Test-mode status mapping: 401 means unconfirmed, 403 means no access, and any other status
    /// means unavailable.
    /// </summary>
    private static LicenseResult FailedRequest(HttpStatusCode status) => status switch
    {
        HttpStatusCode.Unauthorized => Fail("unconfirmed", "The test checkout or device is not confirmed yet."),
        HttpStatusCode.Forbidden => Fail("inactive", "The test subscription has no current access."),
        _ => Fail("unavailable", "The Stripe TEST entitlement service could not complete the request.")
    };

    private static LicenseResult Fail(string code, string message) => new(false, code, message);

    /// <summary>
    /// Disposes the HTTP client only when this instance created it.
    /// </summary>
    public void Dispose()
    {
        if (ownsHttp)
        {
            http.Dispose();
        }
    }
}
