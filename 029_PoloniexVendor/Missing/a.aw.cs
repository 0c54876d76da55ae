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

        internal static string 내() => "{내}";

        internal static string 낯() => "{낯}";

        internal static string 낹() => "{낹}";

        internal static string 낪() => "{낪}";

        internal static string 낱() => "{낱}";

        internal static string 낒납() => "{낒납}";

        internal static string 냄() => "{냄}";

        internal static string 낒냬() => "{낒냬}";

        internal static string 낒너() => "{낒너}";

        internal static string 냷() => "{냷}";

        internal static string 낒난() => "{낒난}";

        internal static string 낒낷() => "{낒낷}";

        internal static string 낒냂() => "{낒냂}";

        internal static string 낒낤() => "{낒낤}";

        internal static string 낒냭() => "{낒냭}";

        internal static string 낒냣() => "{낒냣}";

        internal static string 낒넎() => "{낒넎}";

        internal static string 낒냤() => "{낒냤}";

        internal static string 낒냡() => "{낒냡}";
    }
}
