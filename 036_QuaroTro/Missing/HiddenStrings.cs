// The part's hidden string table (`using Strings = a.n`) is not in the repository. Only the accessors the compiled
// files call are here; each returns a marker made from its own name, never a text.
namespace a
{
    internal static class n
    {
        internal static string 냪() => "{냪}";
        internal static string 냟() => "{냟}";
        internal static string 넑() => "{넑}";
        internal static string 낵() => "{낵}";
        internal static string 났() => "{났}";
        internal static string 낲() => "{낲}";
        internal static string 낡() => "{낡}";
    }
}
