namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table (setting, report and rule names, messages, order type ids, the
    /// logger context). The table is not in the repository and is not decoded: each accessor returns a marker made
    /// from its own name.
    /// </summary>
    internal static class g
    {
        internal static string 낒낒() => "{낒낒}";

        internal static string 낒낗() => "{낒낗}";

        internal static string 낒낙() => "{낒낙}";

        internal static string 낒낚() => "{낒낚}";

        internal static string 낒난() => "{낒난}";

        internal static string 낒낟() => "{낒낟}";

        internal static string 낒날() => "{낒날}";

        internal static string 낒낣() => "{낒낣}";

        internal static string 낒낤() => "{낒낤}";

        internal static string 낒낦() => "{낒낦}";

        internal static string 낒남() => "{낒남}";

        internal static string 낒납() => "{낒납}";

        internal static string 낒낭() => "{낒낭}";

        internal static string 낒낰() => "{낒낰}";

        internal static string 낒낷() => "{낒낷}";

        internal static string 낒낸() => "{낒낸}";

        internal static string 낒낺() => "{낒낺}";

        internal static string 낒낽() => "{낒낽}";

        internal static string 낒낿() => "{낒낿}";

        internal static string 낒냀() => "{낒냀}";

        internal static string 낒냂() => "{낒냂}";

        internal static string 낒냄() => "{낒냄}";

        internal static string 낒냆() => "{낒냆}";

        internal static string 낒냋() => "{낒냋}";

        internal static string 낒냎() => "{낒냎}";

        internal static string 낒냕() => "{낒냕}";

        internal static string 낒냖() => "{낒냖}";

        internal static string 낒냘() => "{낒냘}";

        internal static string 낒냞() => "{낒냞}";

        internal static string 낒냡() => "{낒냡}";

        internal static string 낒냣() => "{낒냣}";

        internal static string 낒냤() => "{낒냤}";

        internal static string 낒냬() => "{낒냬}";

        internal static string 낒냭() => "{낒냭}";

        internal static string 낒냮() => "{낒냮}";

        internal static string 낒냯() => "{낒냯}";

        internal static string 낒냴() => "{낒냴}";

        internal static string 낒냵() => "{낒냵}";

        internal static string 낒냶() => "{낒냶}";

        internal static string 낒냸() => "{낒냸}";

        internal static string 낒냼() => "{낒냼}";

        internal static string 낒넄() => "{낒넄}";

        internal static string 낒너() => "{낒너}";

        internal static string 낒넌() => "{낒넌}";

        internal static string 낒넎() => "{낒넎}";

        internal static string 낔() => "{낔}";

        internal static string 낕() => "{낕}";

        internal static string 낖() => "{낖}";

        internal static string 나() => "{나}";

        internal static string 낛() => "{낛}";

        internal static string 낝() => "{낝}";

        internal static string 낞() => "{낞}";

        internal static string 낡() => "{낡}";

        internal static string 낢() => "{낢}";

        internal static string 낥() => "{낥}";

        internal static string 낧() => "{낧}";

        internal static string 낪() => "{낪}";

        internal static string 낫() => "{낫}";

        internal static string 났() => "{났}";

        internal static string 낮() => "{낮}";

        internal static string 낯() => "{낯}";

        internal static string 낰() => "{낰}";

        internal static string 낱() => "{낱}";

        internal static string 낲() => "{낲}";

        internal static string 낳() => "{낳}";

        internal static string 내() => "{내}";

        internal static string 낵() => "{낵}";

        internal static string 낹() => "{낹}";

        internal static string 낼() => "{낼}";

        internal static string 낽() => "{낽}";

        internal static string 냃() => "{냃}";

        internal static string 냅() => "{냅}";

        internal static string 냇() => "{냇}";

        internal static string 냈() => "{냈}";

        internal static string 냉() => "{냉}";

        internal static string 냊() => "{냊}";

        internal static string 냌() => "{냌}";

        internal static string 냍() => "{냍}";

        internal static string 냏() => "{냏}";

        internal static string 냐() => "{냐}";

        internal static string 냑() => "{냑}";

        internal static string 냒() => "{냒}";

        internal static string 냓() => "{냓}";

        internal static string 냔() => "{냔}";

        internal static string 냗() => "{냗}";

        internal static string 냙() => "{냙}";

        internal static string 냚() => "{냚}";

        internal static string 냛() => "{냛}";

        internal static string 냟() => "{냟}";

        internal static string 냢() => "{냢}";

        internal static string 냥() => "{냥}";

        internal static string 냦() => "{냦}";

        internal static string 냧() => "{냧}";

        internal static string 냨() => "{냨}";

        internal static string 냩() => "{냩}";

        internal static string 냪() => "{냪}";

        internal static string 냫() => "{냫}";

        internal static string 냰() => "{냰}";

        internal static string 냲() => "{냲}";

        internal static string 냳() => "{냳}";

        internal static string 냵() => "{냵}";

        internal static string 냷() => "{냷}";

        internal static string 냹() => "{냹}";

        internal static string 냺() => "{냺}";

        internal static string 냽() => "{냽}";

        internal static string 냾() => "{냾}";

        internal static string 냿() => "{냿}";

        internal static string 넀() => "{넀}";

        internal static string 넁() => "{넁}";

        internal static string 넂() => "{넂}";

        internal static string 넃() => "{넃}";

        internal static string 넅() => "{넅}";

        internal static string 넆() => "{넆}";

        internal static string 넇() => "{넇}";

        internal static string 넉() => "{넉}";

        internal static string 넊() => "{넊}";

        internal static string 넋() => "{넋}";

        internal static string 넍() => "{넍}";

        internal static string 넏() => "{넏}";

        internal static string 널() => "{널}";

        internal static string 넑() => "{넑}";
    }
}
