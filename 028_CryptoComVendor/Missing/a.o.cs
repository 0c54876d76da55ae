namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table. The table is not in the repository and is not decoded:
    /// each accessor returns a marker made from its own name.
    /// </summary>
    internal static class o
    {
        internal static string 낒() => "{낒}";
        internal static string 낥() => "{낥}";
        internal static string 낭() => "{낭}";
        internal static string 낿() => "{낿}";
        internal static string 냇() => "{냇}";
        internal static string 냚() => "{냚}";
        internal static string 냵() => "{냵}";
        internal static string 냶() => "{냶}";
        internal static string 넁() => "{넁}";
        internal static string 넉() => "{넉}";
        internal static string 넌() => "{넌}";
    }
}
