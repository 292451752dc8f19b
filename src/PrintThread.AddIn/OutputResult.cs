/*
 * Records the output paths of a print copy and derives UI text from which files exist.
 */
namespace PrintThread.AddIn;

public sealed record OutputResult(string IptPath, string StlPath, int ThreadCount, bool IptCreated, bool StlCreated)
{
    public string Heading => !IptCreated ? "No print copy created" : !StlCreated ? "Print copy created - STL failed" : "Print copy created";
    public string OutputLabel => !IptCreated ? !StlCreated ? "No output" : "STL" : !StlCreated ? "IPT" : "IPT + STL";
    public bool CanOpenSlicer => StlCreated;
    public string OutputFolder => StlCreated || IptCreated ? Path.GetDirectoryName(StlCreated ? StlPath : IptPath) ?? "" : "";
    /// <summary>
    /// Each flag is true only when its path is non-blank and the file exists at call time. The
    /// folder prefers the STL's directory, so with only the IPT present it falls back to the IPT's
    /// directory, and with neither it is empty.
    /// </summary>
    public static OutputResult FromPaths(string iptPath, string stlPath, int threadCount)
        => new(iptPath ?? "", stlPath ?? "", threadCount, !string.IsNullOrWhiteSpace(iptPath) && File.Exists(iptPath), !string.IsNullOrWhiteSpace(stlPath) && File.Exists(stlPath));
}
