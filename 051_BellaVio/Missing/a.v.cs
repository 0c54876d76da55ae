namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table (absent from the repository). None is decoded: each returns a
    /// marker made from its own name.
    /// </summary>
    internal static class v
    {
        internal static string 낒() => "{낒}";

        internal static string 낒낞() => "{낒낞}";

        internal static string 낒낮() => "{낒낮}";

        internal static string 낒냫() => "{낒냫}";

        internal static string 낒넀() => "{낒넀}";

        internal static string 낓() => "{낓}";

        internal static string 낕() => "{낕}";

        internal static string 나() => "{나}";

        internal static string 낛() => "{낛}";

        internal static string 낡() => "{낡}";

        internal static string 낢() => "{낢}";

        internal static string 났() => "{났}";

        internal static string 낭() => "{낭}";

        internal static string 낭낒() => "{낭낒}";

        internal static string 낭낣() => "{낭낣}";

        internal static string 낭납() => "{낭납}";

        internal static string 낭낭() => "{낭낭}";

        internal static string 낭낰() => "{낭낰}";

        internal static string 낭낷() => "{낭낷}";

        internal static string 낭낿() => "{낭낿}";

        internal static string 낭냎() => "{낭냎}";

        internal static string 낭냬() => "{낭냬}";

        internal static string 낭냯() => "{낭냯}";

        internal static string 낭냶() => "{낭냶}";

        internal static string 낭넌() => "{낭넌}";

        internal static string 낲() => "{낲}";

        internal static string 낳() => "{낳}";

        internal static string 낵() => "{낵}";

        internal static string 낶() => "{낶}";

        internal static string 낻() => "{낻}";

        internal static string 낾() => "{낾}";

        internal static string 낿() => "{낿}";

        internal static string 냈() => "{냈}";

        internal static string 냉() => "{냉}";

        internal static string 냍() => "{냍}";

        internal static string 냑() => "{냑}";

        internal static string 냟() => "{냟}";

        internal static string 냦() => "{냦}";

        internal static string 냧() => "{냧}";

        internal static string 냨() => "{냨}";

        internal static string 냪() => "{냪}";

        internal static string 냫() => "{냫}";

        internal static string 냰() => "{냰}";

        internal static string 냳() => "{냳}";

        internal static string 냶() => "{냶}";

        internal static string 냺() => "{냺}";

        internal static string 넀() => "{넀}";

        internal static string 넁() => "{넁}";

        internal static string 넆() => "{넆}";

        internal static string 넋() => "{넋}";

        internal static string 넌() => "{넌}";

        internal static string 넏() => "{넏}";

        internal static string 넑() => "{넑}";
    }
}
