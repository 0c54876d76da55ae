namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table. The table is not in the repository and is not
    /// decoded: each accessor returns a marker made from its own name.
    /// </summary>
    internal static class aw
    {
        internal static string 냏() => "{냏}";

        internal static string 넂() => "{넂}";
    }
}
