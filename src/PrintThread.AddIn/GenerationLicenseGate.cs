/*
 * Blocks generation unless licensing validates and the service reports an active license. The
 * parameterless overload creates and disposes its own service, and the overload that takes a
 * service uses the caller's; both throw on failure.
 */
using PrintThread.Licensing;

namespace PrintThread.AddIn;

public static class GenerationLicenseGate
{
    public static void EnsureAllowed()
    {
        using IEntitlementService service = AddInServer.CreateLicensing(false);
        EnsureAllowed(service);
    }

    public static void EnsureAllowed(IEntitlementService service)
    {
        if (!Check(service).Success) throw new InvalidOperationException("Generation blocked: A valid 3D Print Thread license is required.");
    }

    internal static LicenseResult Check(IEntitlementService service)
    {
        ArgumentNullException.ThrowIfNull(service);
        // Task.Run moves the async validation off the caller's synchronization context before
        // blocking on it.
        LicenseResult result = Task.Run(async () => await service.ValidateAsync(CancellationToken.None).ConfigureAwait(false)).GetAwaiter().GetResult();
        // A successful validation is still turned into an "inactive" failure when IsLicensed is
        // false.
        return !result.Success || service.IsLicensed
            ? result
            : new LicenseResult(false, "inactive", "Verify your trial or subscription to generate a print copy.", null);
    }
}
