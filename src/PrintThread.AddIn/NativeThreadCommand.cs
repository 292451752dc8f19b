/*
 * Checks the host and the active part before starting thread generation. It needs Inventor major
 * version 30 and an unconverted IPT with exactly one solid body, then hands off to ThreadEngine.
 */
using PrintThread.Geometry;
using Inventor;

namespace PrintThread.AddIn;

internal static class NativeThreadCommand
{
    public static void Execute(Inventor.Application inventor)
    {
        ArgumentNullException.ThrowIfNull(inventor);
        if (inventor.SoftwareVersion.Major != 30) throw new InvalidOperationException("This 3D Print Thread version requires Inventor 2026.");
        var document = inventor.ActiveDocument as PartDocument;
        if (document is null) throw new InvalidOperationException("Open the original part directly as an IPT first.");
        // This attribute set marks a part as a print copy, and such parts are rejected as input.
        if (document.AttributeSets.get_NameIsUsed("LA_3D_THREAD_CONVERTED")) throw new InvalidOperationException("This part is already a print copy. Start from the original.");
        SurfaceBodies bodies = document.ComponentDefinition.SurfaceBodies;
        // Inventor collections are 1-based, so bodies[1] is the only body.
        if (bodies.Count != 1 || !bodies[1].IsSolid) throw new InvalidOperationException("The original part must contain exactly one solid body.");

        ThreadEngine.Execute(inventor);
    }
}
