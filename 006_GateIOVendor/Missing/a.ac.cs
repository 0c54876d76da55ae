namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table. The table is not in the repository and is not decoded: each
    /// accessor returns a marker made from its own name.
    /// </summary>
    internal static class ac
    {
        internal static string 낿() => "{낿}";
        internal static string 낒냳() => "{낒냳}";
        internal static string 낒넋() => "{낒넋}";
        internal static string 낒() => "{낒}";
        internal static string 낭() => "{낭}";
        internal static string 넌() => "{넌}";
        internal static string 냶() => "{냶}";
        internal static string 냷() => "{냷}";
        internal static string 냊() => "{냊}";
        internal static string 낧() => "{낧}";
        internal static string 냲() => "{냲}";
        internal static string 냎() => "{냎}";
    }
}

namespace 냎
{
    // The obfuscated namespace the guard file imports; its types (the private testnet client) are not compiled.
}
