using System.Runtime.CompilerServices;

namespace StringTables
{
    /// <summary>
    /// The part's hidden string table (absent from the repository). Its texts are not known: each accessor returns a
    /// marker made from its own name, e.g. "{낒낺}".
    /// </summary>
    internal static class StringTable
    {
        private static string Marker([CallerMemberName] string name = null) => "{" + name + "}";

        internal static string 낒낚() => Marker();
        internal static string 낒낡() => Marker();
        internal static string 낒났() => Marker();
        internal static string 낒낸() => Marker();
        internal static string 낒낺() => Marker();
        internal static string 낒낽() => Marker();
        internal static string 낒냚() => Marker();
        internal static string 낒냟() => Marker();
        internal static string 낒냵() => Marker();
        internal static string 낒냸() => Marker();
        internal static string 낒넏() => Marker();
        internal static string 낒넑() => Marker();
        internal static string 냡() => Marker();
    }
}
