using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace PrintThread.Licensing;
/// <summary>
/// Bounded, no-secret support diagnostics that can be captured without changing app state.
/// </summary>
public static partial class BillingDiagnostics
{
    const int EventLimit = 8;
    static string? supportReference;
    static string? checkoutRequest;
    static readonly object Sync = new();
    static readonly Queue<string> Recent = new(EventLimit);
    /// <summary>
    /// Creates the no-account diagnostic report.
    /// The report is intentionally small and is rebuilt on every call.
    /// </summary>
    public static string BuildReport(string appVersion, string inventorBuild)
    {
        // The lock keeps the header references and the step list from one consistent moment.
        lock (Sync)
        {
            var lines = new List<string>
            {
                "3D Print Thread payment and access report v1",
                $"Created UTC: {DateTimeOffset.UtcNow:yyyy-MM-dd HH:mm:ss}",
                "App: " + SafeVersion(appVersion) + " | Inventor: " + SafeVersion(inventorBuild),
                $"Windows build: {Environment.OSVersion.Version.Build} | OS architecture: {RuntimeInformation.OSArchitecture} | .NET: {Environment.Version}",
                "Support reference: " + (supportReference ?? "unavailable"),
                "Last checkout request: " + (checkoutRequest ?? "unavailable"),
                "Recent steps (UTC):"
            };
            lines.AddRange(Recent);
            return string.Join(Environment.NewLine, lines);
        }
    }
    /// <summary>
    /// Records a safe status-only transport result. Bodies, headers, token values, and browser
    /// addresses are deliberately not accepted here.
    /// </summary>
    internal static void HttpResult(string path, SubscriptionPlan? plan, int? status, long milliseconds, string? request, string? support, string? transport)
    {
        var step = path switch
        {
            "v1/account/send-code" => "send_code",
            "v1/account/sign-in" => "sign_in",
            "v1/account/trial" => "start_trial",
            "v1/checkout" => "checkout",
            "v1/checkout/reset" => "reset_checkout",
            "v1/license/validate" or "v1/license/activate" => "check_access",
            "v1/license/deactivate" => "sign_out",
            "v1/billing/portal" => "manage_subscription",
            _ => null
        };
        // Paths not mapped above are ignored entirely, so their references never reset or update
        // state.
        if (step == null) return;
        request = SafeReference(request);
        support = SafeReference(support);
        lock (Sync)
        {
            // A support correlation id is the app's own valid ASCII hex and can safely survive
            // cancellations or verification retries. A different valid ID means the server issued
            // a fresh correlation ID, so an older diagnostic boundary cannot safely be mixed with it.
            if (support != null && supportReference != null && supportReference != support)
                Clear();
            if (support != null) supportReference = support;
            if (step == "checkout" && request != null) checkoutRequest = request;
            var billing = plan switch { SubscriptionPlan.Monthly => " monthly", SubscriptionPlan.Yearly => " yearly", _ => "" };
            // A known HTTP status takes priority over the transport text; with neither, the step
            // shows "no_response".
            var state = status is { } code ? $"HTTP {code}" : transport ?? "no_response";
            Add($"{step}{billing} | {state} | {milliseconds} ms" + (request == null ? "" : " | ref " + request));
        }
    }
    /// <summary>Records user journey codes only; each call site decides which outcomes are safe to retain.</summary>
    internal static void Outcome(string code)
    {
        lock (Sync)
        {
            // Sign-out clears first and is then recorded, so the report after sign-out holds just
            // that one step.
            if (code is "signed_out") Clear();
            // Codes outside this list are silently dropped, so a new outcome code must be added
            // here before it appears in reports.
            if (code is "code_sent" or "signed_in" or "canceling" or "cancelled" or "signed_out"
                or "verified" or "trialing" or "inactive" or "active" or "provider_page"
                or "invalid_email" or "trial_expired" or "checkout_open" or "storage_error"
                or "checkout_reset" or "email_required" or "trial_required" or "not_configured"
                or "invalid_plan" or "invalid_code" or "rate_limited" or "code_needed"
                or "unavailable" or "sign_in_required" or "invalid_response" or "invalid_redirect"
                or "payment_inactive" or "trial_available" or "account_changed" or "payment_pending"
                or "trial_in_progress" or "checkout_preparing" or "checkout_recovery_required"
                or "subscription_exists" or "subscription_expired" or "no_paid_subscription"
                or "timeout" or "configuration_changed")
                Add("result | " + code);
        }
    }

    /// <summary>Notes a browser start failure without retaining its target or recipient.</summary>
    public static void BrowserLaunchFailed()
    {
        lock (Sync)
            Add("result | browser_error");
    }

    /// <summary>
    /// Only a 32-digit hex GUID in "N" form is kept, re-emitted in lowercase "N" form; any other
    /// text, including null or braced/dashed GUIDs, becomes null so free text never reaches the
    /// log.
    /// </summary>
    static string? SafeReference(string? value)
        => value is not null && Guid.TryParseExact(value, "N", out var parsed) ? parsed.ToString("N") : null;

    static string SafeVersion(string value) => VersionPattern().IsMatch(value) ? value : "unavailable";

    static void Add(string entry)
    {
        // Keeps at most EventLimit entries: the ninth Add drops the oldest, so the report shows
        // the latest eight steps in arrival order.
        if (Recent.Count == EventLimit)
            Recent.Dequeue();
        // Invariant culture keeps the timestamp digits stable regardless of the user's regional
        // settings.
        Recent.Enqueue(DateTimeOffset.UtcNow.ToString("MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + " " + entry);
    }

    static void Clear()
    {
        Recent.Clear();
        checkoutRequest = null;
        supportReference = null;
    }

    /// <summary>
    /// Accepts one to four dot-separated numeric parts of up to six digits, with an optional
    /// "-rc.N" suffix, e.g. "2025.1.3-rc.2"; anything else is reported as "unavailable".
    /// </summary>
    private static Regex VersionPattern() => new(@"\A[0-9]{1,6}(?:\.[0-9]{1,6}){0,3}(?:-rc\.[0-9]{1,6})?\z");
}
