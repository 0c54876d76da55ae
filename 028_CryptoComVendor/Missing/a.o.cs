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
        // used by the Clients/ (channel names, message names, REST paths)
        internal static string 낒낒() => "{낒낒}";
        internal static string 낒낭() => "{낒낭}";
        internal static string 낒낿() => "{낒낿}";
        internal static string 낒넌() => "{낒넌}";
        internal static string 나() => "{나}";
        internal static string 낞() => "{낞}";
        internal static string 낧() => "{낧}";
        internal static string 낮() => "{낮}";
        internal static string 냅() => "{냅}";
        internal static string 냏() => "{냏}";
        internal static string 냑() => "{냑}";
        internal static string 냙() => "{냙}";
        internal static string 냛() => "{냛}";
        internal static string 냝() => "{냝}";
        internal static string 냟() => "{냟}";
        internal static string 냢() => "{냢}";
        internal static string 냲() => "{냲}";
        internal static string 넂() => "{넂}";
        internal static string 넅() => "{넅}";
        internal static string 넍() => "{넍}";
        internal static string 널() => "{널}";
    }
}
