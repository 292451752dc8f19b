/*
 * A prepared diagnostic mail: recipient, subject, body and attachment path.
 */
namespace PrintThread.AddIn;

public sealed record DiagnosticDraft(string Recipient, string Subject, string Body, string AttachmentPath);
