/*
 * Defines the licensing contracts and the per-user credential file. Each IEntitlementService call
 * returns a LicenseResult, whose Code and optional checkout URL carry more than the success flag.
 * IHostedCredentialStore keeps at most one HostedCredential. ProtectedCredentialStore writes it as
 * JSON encrypted with Windows DPAPI in current-user scope, so only the same Windows user can
 * decrypt it. Net48 adds, for the .NET Framework build, a 429 status and an HttpRequestError read
 * from an inner WebException.
 */
using System.Net;
using System.Security.Cryptography;
using System.Text.Json;

namespace PrintThread.Licensing;

public enum SubscriptionPlan { Monthly, Yearly }

public sealed record LicenseResult(bool Success, string Code, string Message, Uri? CheckoutUrl = null);

public sealed record HostedCredential(string ActivationId, string DeviceToken, SubscriptionPlan Plan, string ApiBaseUrl, bool IsActivated, string? CheckoutUrl);

public sealed record HostedLicenseOptions(string ApiBaseUrl, bool Commercial, bool AllowLoopbackHttp);

public interface IEntitlementService : IDisposable
{
    bool IsLicensed { get; }
    Task<LicenseResult> StartCheckoutAsync(SubscriptionPlan plan, CancellationToken cancellationToken = default);
    Task<LicenseResult> ActivateAsync(CancellationToken cancellationToken = default);
    Task<LicenseResult> ValidateAsync(CancellationToken cancellationToken = default);
    Task<LicenseResult> DeactivateAsync(CancellationToken cancellationToken = default);
}

public interface IHostedCredentialStore
{
    HostedCredential? Load();
    void Save(HostedCredential credential);
    void Clear();
}

/// <summary>
/// The protected device data: the credential as JSON, protected for the current Windows user.
/// </summary>
public sealed class ProtectedCredentialStore(string path) : IHostedCredentialStore
{
    public static string DefaultPath => Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "3D Print Thread", "device.dat");

    /// <summary>
    /// No file gives null. A file that cannot be decrypted by this user, or that does not parse,
    /// throws instead.
    /// </summary>
    public HostedCredential? Load() => File.Exists(path)
        ? JsonSerializer.Deserialize<HostedCredential>(ProtectedData.Unprotect(File.ReadAllBytes(path), null, DataProtectionScope.CurrentUser))
        : null;

    public void Save(HostedCredential credential)
    {
        // Creates the folder on the first save. A later save overwrites the whole file.
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.WriteAllBytes(path, ProtectedData.Protect(JsonSerializer.SerializeToUtf8Bytes(credential), null, DataProtectionScope.CurrentUser));
    }

    public void Clear() => File.Delete(path);
}

// net48 lacks these .NET 8 members.
static class Net48
{
    extension(HttpStatusCode)
    {
        public static HttpStatusCode TooManyRequests => (HttpStatusCode)429;
    }

    extension(HttpRequestException exception)
    {
        // Without an inner WebException the result is UnknownError.
        public WebExceptionStatus HttpRequestError => (exception.InnerException as WebException)?.Status ?? WebExceptionStatus.UnknownError;
    }
}
