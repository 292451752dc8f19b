/*
 * Shows the payment and access report in a modal, read-only window over the given owner. The text
 * is built once before the form opens, from this assembly's version (empty when it has none) and
 * Inventor's recorded version. The copy button copies that same text.
 */
using System.Drawing;
using System.Windows.Forms;
using PrintThread.Licensing;

namespace PrintThread.AddIn;

/// <summary>The payment and access report, read-only, with a button that copies it.</summary>
public static class BillingSupportDialog
{
    public static void Show(IWin32Window owner)
    {
        string report = BillingDiagnostics.BuildReport(
            typeof(BillingSupportDialog).Assembly.GetName().Version?.ToString() ?? "", AddInServer.InventorVersion);
        using var form = new Form
        {
            Text = "3D Print Thread - Payment and access report",
            StartPosition = FormStartPosition.CenterParent,
            ClientSize = new Size(640, 360),
            Font = new Font("Segoe UI", 10F)
        };
        var text = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill, Text = report };
        var copy = new Button { Text = "Copy report", Dock = DockStyle.Bottom, Height = 34 };
        copy.Click += (_, _) => Clipboard.SetText(report);
        // The Fill text box is first in the collection, so WinForms docks it last, into the space
        // left above the bottom button.
        form.Controls.AddRange([text, copy]);
        form.ShowDialog(owner);
    }
}
