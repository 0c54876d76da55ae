namespace a
{
    /// <summary>Hidden string accessors of the part (their table is not in the repository): each returns a marker of its own name.</summary>
    internal static class ab
    {
        internal static string 낒냃() => "{낒냃}";
        internal static string 낒() => "{낒}";
        internal static string 낡() => "{낡}";
        internal static string 났() => "{났}";
        internal static string 낵() => "{낵}";
        internal static string 냇() => "{냇}";
        internal static string 냘() => "{냘}";
        internal static string 냚() => "{냚}";
        internal static string 냟() => "{냟}";
        internal static string 냧() => "{냧}";
        internal static string 냪() => "{냪}";
        internal static string 넁() => "{넁}";
        internal static string 넏() => "{넏}";
        internal static string 넑() => "{넑}";
    }
}
