namespace PrintThread.Core;

// net48 lacks this .NET Core member.
static class Net48
{
    extension(double)
    {
        public static bool IsFinite(double value) => !double.IsNaN(value) && !double.IsInfinity(value);
    }
}
