/*
 * Shows the license form modally over a window known only by its native handle, which Owner wraps
 * as an IWin32Window for WinForms.
 */
using System.Windows.Forms;

namespace PrintThread.AddIn;

public static class LicenseManagementService
{
    public static void Show(long ownerHandle)
    {
        using var form = new PrintThreadForm(AddInServer.CreateLicensing(true), false, "Check access or manage your subscription.");
        form.ShowDialog(new Owner(new IntPtr(ownerHandle)));
    }

    internal sealed class Owner(IntPtr handle) : IWin32Window { public IntPtr Handle => handle; }
}
