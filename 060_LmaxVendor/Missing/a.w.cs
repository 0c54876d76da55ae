namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table (vendor and setting names, texts, rule names, order type ids,
    /// report patterns). The table is not in the repository and is not decoded: each accessor returns a marker made
    /// from its own name.
    /// </summary>
    internal static class w
    {
        internal static string 낒() => "{낒}";

        internal static string 낒낓() => "{낒낓}";

        internal static string 낒낔() => "{낒낔}";

        internal static string 낒낕() => "{낒낕}";

        internal static string 낒낖() => "{낒낖}";

        internal static string 낒낚() => "{낒낚}";

        internal static string 낒낟() => "{낒낟}";

        internal static string 낒날() => "{낒날}";

        internal static string 낒낡() => "{낒낡}";

        internal static string 낒낢() => "{낒낢}";

        internal static string 낒낦() => "{낒낦}";

        internal static string 낒남() => "{낒남}";

        internal static string 낒낫() => "{낒낫}";

        internal static string 낒났() => "{낒났}";

        internal static string 낒낲() => "{낒낲}";

        internal static string 낒낵() => "{낒낵}";

        internal static string 낒낶() => "{낒낶}";

        internal static string 낒낸() => "{낒낸}";

        internal static string 낒낺() => "{낒낺}";

        internal static string 낒낻() => "{낒낻}";

        internal static string 낒낽() => "{낒낽}";

        internal static string 낒낾() => "{낒낾}";

        internal static string 낒냁() => "{낒냁}";

        internal static string 낒냃() => "{낒냃}";

        internal static string 낒냄() => "{낒냄}";

        internal static string 낒냆() => "{낒냆}";

        internal static string 낒냇() => "{낒냇}";

        internal static string 낒냋() => "{낒냋}";

        internal static string 낒냐() => "{낒냐}";

        internal static string 낒냒() => "{낒냒}";

        internal static string 낒냔() => "{낒냔}";

        internal static string 낒냖() => "{낒냖}";

        internal static string 낒냗() => "{낒냗}";

        internal static string 낒냘() => "{낒냘}";

        internal static string 낒냚() => "{낒냚}";

        internal static string 낒냜() => "{낒냜}";

        internal static string 낒냝() => "{낒냝}";

        internal static string 낒냟() => "{낒냟}";

        internal static string 낒냠() => "{낒냠}";

        internal static string 낒냦() => "{낒냦}";

        internal static string 낒냧() => "{낒냧}";

        internal static string 낒냩() => "{낒냩}";

        internal static string 낒냪() => "{낒냪}";

        internal static string 낒냮() => "{낒냮}";

        internal static string 낒냱() => "{낒냱}";

        internal static string 낒냳() => "{낒냳}";

        internal static string 낒냴() => "{낒냴}";

        internal static string 낒냵() => "{낒냵}";

        internal static string 낒냸() => "{낒냸}";

        internal static string 낒냻() => "{낒냻}";

        internal static string 낒냾() => "{낒냾}";

        internal static string 낒냿() => "{낒냿}";

        internal static string 낒넁() => "{낒넁}";

        internal static string 낒넃() => "{낒넃}";

        internal static string 낒넇() => "{낒넇}";

        internal static string 낒넊() => "{낒넊}";

        internal static string 낒넋() => "{낒넋}";

        internal static string 낒넏() => "{낒넏}";

        internal static string 낒넑() => "{낒넑}";

        internal static string 낓() => "{낓}";

        internal static string 낔() => "{낔}";

        internal static string 낕() => "{낕}";

        internal static string 낖() => "{낖}";

        internal static string 낗() => "{낗}";

        internal static string 낙() => "{낙}";

        internal static string 낚() => "{낚}";

        internal static string 낛() => "{낛}";

        internal static string 낝() => "{낝}";

        internal static string 낟() => "{낟}";

        internal static string 날() => "{날}";

        internal static string 낡() => "{낡}";

        internal static string 낢() => "{낢}";

        internal static string 낣낞() => "{낣낞}";

        internal static string 낣낮() => "{낣낮}";

        internal static string 낥() => "{낥}";

        internal static string 낦() => "{낦}";

        internal static string 낧() => "{낧}";

        internal static string 남() => "{남}";

        internal static string 낪() => "{낪}";

        internal static string 낫() => "{낫}";

        internal static string 났() => "{났}";

        internal static string 낭() => "{낭}";

        internal static string 낯() => "{낯}";

        internal static string 낰() => "{낰}";

        internal static string 낱() => "{낱}";

        internal static string 낲() => "{낲}";

        internal static string 낳() => "{낳}";

        internal static string 내() => "{내}";

        internal static string 낵() => "{낵}";

        internal static string 낶() => "{낶}";

        internal static string 낷() => "{낷}";

        internal static string 낸() => "{낸}";

        internal static string 낹() => "{낹}";

        internal static string 낺() => "{낺}";

        internal static string 낻() => "{낻}";

        internal static string 낼() => "{낼}";

        internal static string 낽() => "{낽}";

        internal static string 낾() => "{낾}";

        internal static string 낿() => "{낿}";

        internal static string 냀() => "{냀}";

        internal static string 냁() => "{냁}";

        internal static string 냃() => "{냃}";

        internal static string 냄() => "{냄}";

        internal static string 냆() => "{냆}";

        internal static string 냇() => "{냇}";

        internal static string 냈() => "{냈}";

        internal static string 냉() => "{냉}";

        internal static string 냊() => "{냊}";

        internal static string 냋() => "{냋}";

        internal static string 냌() => "{냌}";

        internal static string 냍() => "{냍}";

        internal static string 냎() => "{냎}";

        internal static string 냏() => "{냏}";

        internal static string 냐() => "{냐}";

        internal static string 냒() => "{냒}";

        internal static string 냓() => "{냓}";

        internal static string 냔() => "{냔}";

        internal static string 냕() => "{냕}";

        internal static string 냖() => "{냖}";

        internal static string 냗() => "{냗}";

        internal static string 냘() => "{냘}";

        internal static string 냚() => "{냚}";

        internal static string 냛() => "{냛}";

        internal static string 냜() => "{냜}";

        internal static string 냝() => "{냝}";

        internal static string 냞() => "{냞}";

        internal static string 냟() => "{냟}";

        internal static string 냠() => "{냠}";

        internal static string 냡() => "{냡}";

        internal static string 냢() => "{냢}";

        internal static string 냣() => "{냣}";

        internal static string 냤() => "{냤}";

        internal static string 냥() => "{냥}";

        internal static string 냦() => "{냦}";

        internal static string 냧() => "{냧}";

        internal static string 냨() => "{냨}";

        internal static string 냩() => "{냩}";

        internal static string 냪() => "{냪}";

        internal static string 냫() => "{냫}";

        internal static string 냮() => "{냮}";

        internal static string 냯낒() => "{냯낒}";

        internal static string 냯낗() => "{냯낗}";

        internal static string 냯낙() => "{냯낙}";

        internal static string 냯낚() => "{냯낚}";

        internal static string 냯난() => "{냯난}";

        internal static string 냯낣() => "{냯낣}";

        internal static string 냯낤() => "{냯낤}";

        internal static string 냯낦() => "{냯낦}";

        internal static string 냯남() => "{냯남}";

        internal static string 냯납() => "{냯납}";

        internal static string 냯낭() => "{냯낭}";

        internal static string 냯낰() => "{냯낰}";

        internal static string 냯낷() => "{냯낷}";

        internal static string 냯낸() => "{냯낸}";

        internal static string 냯낺() => "{냯낺}";

        internal static string 냯낽() => "{냯낽}";

        internal static string 냯낿() => "{냯낿}";

        internal static string 냯냀() => "{냯냀}";

        internal static string 냯냂() => "{냯냂}";

        internal static string 냯냎() => "{냯냎}";

        internal static string 냯냕() => "{냯냕}";

        internal static string 냯냞() => "{냯냞}";

        internal static string 냯냡() => "{냯냡}";

        internal static string 냯냣() => "{냯냣}";

        internal static string 냯냤() => "{냯냤}";

        internal static string 냯냬() => "{냯냬}";

        internal static string 냯냭() => "{냯냭}";

        internal static string 냯냮() => "{냯냮}";

        internal static string 냯냯() => "{냯냯}";

        internal static string 냯냴() => "{냯냴}";

        internal static string 냯냶() => "{냯냶}";

        internal static string 냯냸() => "{냯냸}";

        internal static string 냯냼() => "{냯냼}";

        internal static string 냯넄() => "{냯넄}";

        internal static string 냯너() => "{냯너}";

        internal static string 냯넌() => "{냯넌}";

        internal static string 냯넎() => "{냯넎}";

        internal static string 냰() => "{냰}";

        internal static string 냱() => "{냱}";

        internal static string 냲() => "{냲}";

        internal static string 냳() => "{냳}";

        internal static string 냴() => "{냴}";

        internal static string 냵() => "{냵}";

        internal static string 냶() => "{냶}";

        internal static string 냷() => "{냷}";

        internal static string 냸() => "{냸}";

        internal static string 냹() => "{냹}";

        internal static string 냺() => "{냺}";

        internal static string 냻() => "{냻}";

        internal static string 냼() => "{냼}";

        internal static string 냽() => "{냽}";

        internal static string 냾() => "{냾}";

        internal static string 냿() => "{냿}";

        internal static string 넀() => "{넀}";

        internal static string 넁() => "{넁}";

        internal static string 넂() => "{넂}";

        internal static string 넃() => "{넃}";

        internal static string 넄() => "{넄}";

        internal static string 넆() => "{넆}";

        internal static string 넇() => "{넇}";

        internal static string 넉() => "{넉}";

        internal static string 넊() => "{넊}";

        internal static string 넋() => "{넋}";

        internal static string 넌() => "{넌}";

        internal static string 넎() => "{넎}";

        internal static string 넏() => "{넏}";

        internal static string 널() => "{널}";

        internal static string 넑() => "{넑}";

    }
}
