/*
 * Runs a thread-generation request against a new copy of an IPT part, and can also export that
 * copy as STL. ThreadWorkflow.Execute checks the caller's license flag and the injected engine's
 * availability first. Then Validate checks the paths, side, clearance and selections before any
 * file is touched. The gateway creates the working copy at the output path, the engine edits it,
 * and the copy is saved before STL export. The copy is disposed when Execute returns or throws.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace PrintThread.Core;

public enum ThreadSide { External, Internal }
public sealed record ThreadRequest(string SourceIpt, string OutputIpt, string? OutputStl, ThreadSide Side, double RadialClearanceMm, IReadOnlyList<string> SelectionReferences);
public sealed record ThreadResult(string IptPath, string? StlPath);
/// <summary>
/// Execute disposes every copy it gets, so an implementation can release its opened document in
/// Dispose even when generation throws.
/// </summary>
public interface IWorkingCopy : IDisposable { string FilePath { get; } void Save(); void ExportStl(string newPath); }
public interface IPartCopyGateway { IWorkingCopy CreateIndependentCopy(string sourceIpt, string newIptPath); }
public interface IThreadEngine { bool IsAvailable { get; } string AvailabilityMessage { get; } void Generate(IWorkingCopy workingCopy, ThreadRequest request); }

/// <summary>
/// Reports itself unavailable, so Execute stops with its message at the availability check, before
/// validation or copying. Calling Generate directly throws the same message.
/// </summary>
public sealed class MissingThreadEngine : IThreadEngine {
    public bool IsAvailable => false;
    public string AvailabilityMessage => "Original thread engine is missing. Generation is unavailable until the original iLogic source is integrated and tested.";
    public void Generate(IWorkingCopy workingCopy, ThreadRequest request) => throw new NotSupportedException(AvailabilityMessage);
}
public sealed class ThreadWorkflow {
    private readonly IThreadEngine engine; private readonly IPartCopyGateway gateway;
    public ThreadWorkflow(IThreadEngine engine, IPartCopyGateway gateway) { this.engine = engine; this.gateway = gateway; }
    /// <summary>
    /// License and availability failures are reported before input errors, and no copy is created
    /// until every check passes. The returned paths are full paths even when the request used
    /// relative ones.
    /// </summary>
    public ThreadResult Execute(ThreadRequest request, bool licenseValidated) {
        ArgumentNullException.ThrowIfNull(request);
        if (!licenseValidated) throw new InvalidOperationException("Online license validation is required.");
        if (!engine.IsAvailable) throw new NotSupportedException(engine.AvailabilityMessage);
        Validate(request);
        using IWorkingCopy copy = gateway.CreateIndependentCopy(Path.GetFullPath(request.SourceIpt), Path.GetFullPath(request.OutputIpt));
        // Confirms the gateway opened the requested output file, so the engine never edits and
        // saves a document at another location.
        if (!SamePath(copy.FilePath, request.OutputIpt)) throw new InvalidOperationException("Copy adapter returned an unexpected document; generation stopped.");
        engine.Generate(copy, request);
        // Saving before export leaves the generated IPT on disk even if the STL export then
        // throws.
        copy.Save();
        if (request.OutputStl is not null) copy.ExportStl(Path.GetFullPath(request.OutputStl));
        return new(Path.GetFullPath(request.OutputIpt), request.OutputStl is null ? null : Path.GetFullPath(request.OutputStl));
    }
    /// <summary>
    /// Being public and static, it lets callers check a request without an engine or gateway. It
    /// throws on the first failed check.
    /// </summary>
    public static void Validate(ThreadRequest request) {
        if (string.IsNullOrWhiteSpace(request.SourceIpt) || string.IsNullOrWhiteSpace(request.OutputIpt)) throw new ArgumentException("Source and new IPT paths are required.");
        if (!Enum.IsDefined(request.Side)) throw new ArgumentException("Choose internal or external threads.");
        // Bounds are inclusive, so 2.0 passes and 2.01 fails. NaN and infinities fail IsFinite
        // before the range test.
        if (!double.IsFinite(request.RadialClearanceMm) || request.RadialClearanceMm < 0 || request.RadialClearanceMm > 2) throw new ArgumentException("Radial clearance must be between 0 and 2 mm.");
        if (request.SelectionReferences is null || request.SelectionReferences.Count == 0 || request.SelectionReferences.Any(string.IsNullOrWhiteSpace)) throw new ArgumentException("Select at least one supported thread feature.");
        if (!Extension(request.SourceIpt,".ipt") || !Extension(request.OutputIpt,".ipt")) throw new ArgumentException("Source and working copy must be IPT files.");
        if (SamePath(request.SourceIpt,request.OutputIpt)) throw new ArgumentException("The source cannot be the working copy.");
        if (!File.Exists(request.SourceIpt)) throw new FileNotFoundException("Save the source IPT before continuing.");
        // Refuses to overwrite: an existing file or folder at the new path rejects the request.
        if (File.Exists(request.OutputIpt)||Directory.Exists(request.OutputIpt)) throw new IOException("The new IPT path already exists.");
        if (!Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(request.OutputIpt)))) throw new DirectoryNotFoundException("IPT output folder must exist.");
        if (request.OutputStl is not null) {
            if (string.IsNullOrWhiteSpace(request.OutputStl) || !Extension(request.OutputStl,".stl")) throw new ArgumentException("STL export requires a new .stl path.");
            if (SamePath(request.SourceIpt,request.OutputStl)||SamePath(request.OutputIpt,request.OutputStl)) throw new ArgumentException("STL output must be separate.");
            if (File.Exists(request.OutputStl)||Directory.Exists(request.OutputStl)) throw new IOException("The STL path already exists.");
            if (!Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(request.OutputStl)))) throw new DirectoryNotFoundException("STL output folder must exist.");
        }
    }
    private static bool Extension(string path,string extension)=>string.Equals(Path.GetExtension(path),extension,StringComparison.OrdinalIgnoreCase);
    /// <summary>
    /// Both paths are made full, trailing separators are dropped, and case is ignored, so
    /// out\Part.ipt and OUT\part.IPT\ from the same folder count as equal.
    /// </summary>
    private static bool SamePath(string first,string second)=>string.Equals(Path.GetFullPath(first).TrimEnd(Path.DirectorySeparatorChar),Path.GetFullPath(second).TrimEnd(Path.DirectorySeparatorChar),StringComparison.OrdinalIgnoreCase);
}
