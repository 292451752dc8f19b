/*
 * Writes a redacted copy of a diagnostic text to a timestamped file and builds a mail draft that
 * carries it as an attachment. PrepareAndOpen saves the file under the user's local application
 * data and then opens the draft in Outlook through late-bound COM calls. Redact drops lines that
 * contain sensitive keywords and masks rooted drive or network paths. The file is written before
 * Outlook is touched, so it stays on disk even when the draft cannot be shown.
 */
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;

namespace PrintThread.AddIn;

public static partial class DiagnosticMailService
{
    public const string Recipient = "diagnostics@support.example";

    public static DiagnosticDraft Prepare(string rawDiagnostic, string outputDirectory, DateTimeOffset timestamp)
    {
        ArgumentException.ThrowIfNullOrWhiteSpace(outputDirectory);
        Directory.CreateDirectory(outputDirectory);
        // The file name has one-second resolution, so the name depends only on the timestamp down
        // to the second.
        string path = Path.Combine(outputDirectory, $"PrintThread_Diagnostic_{timestamp:yyyyMMdd_HHmmss}.txt");
        // UTF8Encoding(false) writes UTF-8 without a byte-order mark.
        File.WriteAllText(path, Redact(rawDiagnostic), new UTF8Encoding(false));
        return new DiagnosticDraft(Recipient, $"3D Print Thread diagnostic {timestamp:yyyy-MM-dd HH:mm:ss}",
            "Hello,\r\n\r\nThe attached 3D Print Thread diagnostic was created explicitly from the application.\r\nNo CAD file or license data is attached.\r\n",
            path);
    }

    public static string PrepareAndOpen(string rawDiagnostic)
    {
        string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "3D Print Thread", "diagnostics");
        DiagnosticDraft draft = Prepare(rawDiagnostic, folder, DateTimeOffset.Now);
        // Outlook failures are wrapped so the message still gives the saved file path and the user
        // can attach it by hand.
        try { OpenOutlookDraft(draft); return draft.AttachmentPath; }
        catch (Exception ex)
        {
            throw new InvalidOperationException("The diagnostic was saved, but Outlook could not open the draft.\r\nSaved file: " + draft.AttachmentPath, ex);
        }
    }

    public static string Redact(string rawDiagnostic)
    {
        var output = new StringBuilder();
        // CRLF is turned into LF so one split handles both endings, and null is treated as empty;
        // empty input yields one blank line, so the result is a single newline.
        foreach (string line in (rawDiagnostic ?? string.Empty).Replace("\r\n", "\n").Split('\n'))
        {
            // The match needs word boundaries and ignores case, so "Password: x" drops the whole
            // line, but "tokens" is kept because no boundary follows "token".
            if (SensitiveLine().IsMatch(line)) continue;
            // Everything from a drive root or UNC prefix to the end of the line is replaced, e.g.
            // "saved to C:\work\a.ipt ok" becomes "saved to [REDACTED PATH]".
            string safeLine = RootedDrivePath().Replace(line, "[REDACTED PATH]");
            output.AppendLine(safeLine);
        }
        return output.ToString();
    }

    private static void OpenOutlookDraft(DiagnosticDraft draft)
    {
        Type? outlookType = Type.GetTypeFromProgID("Outlook.Application");
        if (outlookType is null) throw new InvalidOperationException("Microsoft Outlook is not installed.");
        object app = Activator.CreateInstance(outlookType) ?? throw new InvalidOperationException("Microsoft Outlook could not be started.");
        // Item type 0 asks Outlook for a mail item.
        object mail = outlookType.InvokeMember("CreateItem", BindingFlags.InvokeMethod, null, app, [0]) ?? throw new InvalidOperationException("Outlook could not create a message.");
        Type mailType = mail.GetType();
        mailType.InvokeMember("To", BindingFlags.SetProperty, null, mail, [draft.Recipient]);
        mailType.InvokeMember("Subject", BindingFlags.SetProperty, null, mail, [draft.Subject]);
        mailType.InvokeMember("Body", BindingFlags.SetProperty, null, mail, [draft.Body]);
        object attachments = mailType.InvokeMember("Attachments", BindingFlags.GetProperty, null, mail, null) ?? throw new InvalidOperationException("Outlook attachments are unavailable.");
        attachments.GetType().InvokeMember("Add", BindingFlags.InvokeMethod, null, attachments, [draft.AttachmentPath]);
        // Display(false) shows the draft without a modal wait, so nothing is sent automatically.
        mailType.InvokeMember("Display", BindingFlags.InvokeMethod, null, mail, [false]);
    }

    private static Regex SensitiveLine() => new(@"(?i)\b(?:license|licence|token|password|secret|private\s+key|activation\s+key)\b");

    private static Regex RootedDrivePath() => new(@"(?i)(?:[A-Z]:\\|\\\\)[^\r\n]*");
}
