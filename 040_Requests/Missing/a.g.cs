namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table (host, process name, protocol version, product id, command texts).
    /// The table is not in the repository and is not decoded: each accessor returns a marker made from its own name.
    /// </summary>
    internal static class g
    {
        internal static string 낒() => "{낒}";

        internal static string 낒낒() => "{낒낒}";

        internal static string 낒낓() => "{낒낓}";

        internal static string 낒낔() => "{낒낔}";

        internal static string 낒낕() => "{낒낕}";

        internal static string 낒낖() => "{낒낖}";

        internal static string 낒낚() => "{낒낚}";

        internal static string 낒낛() => "{낒낛}";

        internal static string 낒낝() => "{낒낝}";

        internal static string 낒날() => "{낒날}";

        internal static string 낒낡() => "{낒낡}";

        internal static string 낒낢() => "{낒낢}";

        internal static string 낒낣() => "{낒낣}";

        internal static string 낒낤() => "{낒낤}";

        internal static string 낒낥() => "{낒낥}";

        internal static string 낒낦() => "{낒낦}";

        internal static string 낒남() => "{낒남}";

        internal static string 낒납() => "{낒납}";

        internal static string 낒낪() => "{낒낪}";

        internal static string 낒낫() => "{낒낫}";

        internal static string 낒났() => "{낒났}";

        internal static string 낒낭() => "{낒낭}";

        internal static string 낒낯() => "{낒낯}";

        internal static string 낒낰() => "{낒낰}";

        internal static string 낒낱() => "{낒낱}";

        internal static string 낒낲() => "{낒낲}";

        internal static string 낒낳() => "{낒낳}";

        internal static string 낒내() => "{낒내}";

        internal static string 낒낵() => "{낒낵}";

        internal static string 낒낶() => "{낒낶}";

        internal static string 낒낷() => "{낒낷}";

        internal static string 낒낸() => "{낒낸}";

        internal static string 낒낹() => "{낒낹}";

        internal static string 낒낺() => "{낒낺}";

        internal static string 낒낻() => "{낒낻}";

        internal static string 낒낼() => "{낒낼}";

        internal static string 낒낽() => "{낒낽}";

        internal static string 낒낾() => "{낒낾}";

        internal static string 낒낿() => "{낒낿}";

        internal static string 낒냁() => "{낒냁}";

        internal static string 낒냂() => "{낒냂}";

        internal static string 낒냃() => "{낒냃}";

        internal static string 낒냇() => "{낒냇}";

        internal static string 낒냈() => "{낒냈}";

        internal static string 낒냉() => "{낒냉}";

        internal static string 낒냊() => "{낒냊}";

        internal static string 낒냌() => "{낒냌}";

        internal static string 낒냍() => "{낒냍}";

        internal static string 낒냎() => "{낒냎}";

        internal static string 낒냐() => "{낒냐}";

        internal static string 낒냒() => "{낒냒}";

        internal static string 낒냓() => "{낒냓}";

        internal static string 낒냔() => "{낒냔}";

        internal static string 낒냗() => "{낒냗}";

        internal static string 낒냚() => "{낒냚}";

        internal static string 낒냛() => "{낒냛}";

        internal static string 낒냜() => "{낒냜}";

        internal static string 낒냝() => "{낒냝}";

        internal static string 낒냟() => "{낒냟}";

        internal static string 낒냠() => "{낒냠}";

        internal static string 낒냥() => "{낒냥}";

        internal static string 낒냦() => "{낒냦}";

        internal static string 낒냧() => "{낒냧}";

        internal static string 낒냨() => "{낒냨}";

        internal static string 낒냩() => "{낒냩}";

        internal static string 낒냪() => "{낒냪}";

        internal static string 낒냫() => "{낒냫}";

        internal static string 낒냬() => "{낒냬}";

        internal static string 낒냭() => "{낒냭}";

        internal static string 낒냯() => "{낒냯}";

        internal static string 낒냰() => "{낒냰}";

        internal static string 낒냱() => "{낒냱}";

        internal static string 낒냳() => "{낒냳}";

        internal static string 낒냵() => "{낒냵}";

        internal static string 낒냶() => "{낒냶}";

        internal static string 낒냷() => "{낒냷}";

        internal static string 낒냸() => "{낒냸}";

        internal static string 낒냹() => "{낒냹}";

        internal static string 낒냺() => "{낒냺}";

        internal static string 낒냻() => "{낒냻}";

        internal static string 낒냽() => "{낒냽}";

        internal static string 낒냾() => "{낒냾}";

        internal static string 낒냿() => "{낒냿}";

        internal static string 낒넀() => "{낒넀}";

        internal static string 낒넁() => "{낒넁}";

        internal static string 낒넃() => "{낒넃}";

        internal static string 낒넆() => "{낒넆}";

        internal static string 낒넇() => "{낒넇}";

        internal static string 낒너() => "{낒너}";

        internal static string 낒넉() => "{낒넉}";

        internal static string 낒넊() => "{낒넊}";

        internal static string 낒넋() => "{낒넋}";

        internal static string 낒넌() => "{낒넌}";

        internal static string 낒넏() => "{낒넏}";

        internal static string 낒넑() => "{낒넑}";

        internal static string 낞() => "{낞}";

        internal static string 낣() => "{낣}";

        internal static string 낭() => "{낭}";

        internal static string 낭낗() => "{낭낗}";

        internal static string 낭낙() => "{낭낙}";

        internal static string 낭낣() => "{낭낣}";

        internal static string 낭낦() => "{낭낦}";

        internal static string 낭낰() => "{낭낰}";

        internal static string 낭낵() => "{낭낵}";

        internal static string 낭낸() => "{낭낸}";

        internal static string 낭낽() => "{낭낽}";

        internal static string 낭냇() => "{낭냇}";

        internal static string 낭냎() => "{낭냎}";

        internal static string 낭냖() => "{낭냖}";

        internal static string 낭냚() => "{낭냚}";

        internal static string 낭냟() => "{낭냟}";

        internal static string 낭냧() => "{낭냧}";

        internal static string 낭냪() => "{낭냪}";

        internal static string 낭냯() => "{낭냯}";

        internal static string 낭냵() => "{낭냵}";

        internal static string 낭넁() => "{낭넁}";

        internal static string 낭넏() => "{낭넏}";

        internal static string 낭넑() => "{낭넑}";

        internal static string 낮() => "{낮}";

        internal static string 낰() => "{낰}";

        internal static string 낿() => "{낿}";

        internal static string 냀() => "{냀}";

        internal static string 냅() => "{냅}";

        internal static string 냎() => "{냎}";

        internal static string 냑() => "{냑}";

        internal static string 냯() => "{냯}";

        internal static string 냶() => "{냶}";

        internal static string 냷() => "{냷}";

        internal static string 넌() => "{넌}";

        internal static string 넍() => "{넍}";

    }
}
