/*
 * Round-trips a credential through ProtectedCredentialStore on a fresh temp path. Nothing loads
 * before saving, the saved record loads back equal, the file never shows the device token in plain
 * text, and clearing deletes the file.
 */
using PrintThread.Licensing;

namespace PrintThread.Tests;

public class ProtectedCredentialStoreTests
{
    [Fact]
    public void Saves_loads_and_clears_the_protected_credential()
    {
        var folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        var path = Path.Combine(folder, "device.dat");
        var store = new ProtectedCredentialStore(path);
        var credential = new HostedCredential("act_0123456789abcdef0123456789abcdef", "device-token_0123456789ABCDEFabcdef", SubscriptionPlan.Yearly, "https://licence.example/", false, "https://checkout.stripe.com/c/pay/cs_1");

        Assert.Null(store.Load());
        store.Save(credential);
        Assert.Equal(credential, store.Load());
        Assert.DoesNotContain(credential.DeviceToken, File.ReadAllText(path));
        store.Clear();
        Assert.False(File.Exists(path));
        Assert.Null(store.Load());
        // The non-recursive delete also checks that Clear left nothing else in the folder that
        // Save created.
        Directory.Delete(folder);
    }
}
