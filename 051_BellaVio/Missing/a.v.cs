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
    

        internal static string 낒낓() => "{낒낓}";

        internal static string 낒낔() => "{낒낔}";

        internal static string 낒낕() => "{낒낕}";

        internal static string 낒낖() => "{낒낖}";

        internal static string 낒낗() => "{낒낗}";

        internal static string 낒나() => "{낒나}";

        internal static string 낒낙() => "{낒낙}";

        internal static string 낒낚() => "{낒낚}";

        internal static string 낒낝() => "{낒낝}";

        internal static string 낒낟() => "{낒낟}";

        internal static string 낒날() => "{낒날}";

        internal static string 낒낡() => "{낒낡}";

        internal static string 낒낢() => "{낒낢}";

        internal static string 낒낥() => "{낒낥}";

        internal static string 낒낦() => "{낒낦}";

        internal static string 낒낧() => "{낒낧}";

        internal static string 낒남() => "{낒남}";

        internal static string 낒낪() => "{낒낪}";

        internal static string 낒낫() => "{낒낫}";

        internal static string 낒났() => "{낒났}";

        internal static string 낒낯() => "{낒낯}";

        internal static string 낒낱() => "{낒낱}";

        internal static string 낒낲() => "{낒낲}";

        internal static string 낒내() => "{낒내}";

        internal static string 낒낵() => "{낒낵}";

        internal static string 낒낶() => "{낒낶}";

        internal static string 낒낸() => "{낒낸}";

        internal static string 낒낹() => "{낒낹}";

        internal static string 낒낺() => "{낒낺}";

        internal static string 낒낻() => "{낒낻}";

        internal static string 낒낼() => "{낒낼}";

        internal static string 낒낽() => "{낒낽}";

        internal static string 낒낾() => "{낒낾}";

        internal static string 낒냀() => "{낒냀}";

        internal static string 낒냁() => "{낒냁}";

        internal static string 낒냃() => "{낒냃}";

        internal static string 낒냄() => "{낒냄}";

        internal static string 낒냅() => "{낒냅}";

        internal static string 낒냆() => "{낒냆}";

        internal static string 낒냇() => "{낒냇}";

        internal static string 낒냊() => "{낒냊}";

        internal static string 낒냋() => "{낒냋}";

        internal static string 낒냌() => "{낒냌}";

        internal static string 낒냏() => "{낒냏}";

        internal static string 낒냐() => "{낒냐}";

        internal static string 낒냑() => "{낒냑}";

        internal static string 낒냒() => "{낒냒}";

        internal static string 낒냓() => "{낒냓}";

        internal static string 낒냔() => "{낒냔}";

        internal static string 낒냕() => "{낒냕}";

        internal static string 낒냖() => "{낒냖}";

        internal static string 낒냗() => "{낒냗}";

        internal static string 낒냘() => "{낒냘}";

        internal static string 낒냙() => "{낒냙}";

        internal static string 낒냚() => "{낒냚}";

        internal static string 낒냛() => "{낒냛}";

        internal static string 낒냜() => "{낒냜}";

        internal static string 낒냝() => "{낒냝}";

        internal static string 낒냞() => "{낒냞}";

        internal static string 낒냟() => "{낒냟}";

        internal static string 낒냠() => "{낒냠}";

        internal static string 낒냡() => "{낒냡}";

        internal static string 낒냢() => "{낒냢}";

        internal static string 낒냤() => "{낒냤}";

        internal static string 낒냥() => "{낒냥}";

        internal static string 낒냦() => "{낒냦}";

        internal static string 낒냧() => "{낒냧}";

        internal static string 낒냩() => "{낒냩}";

        internal static string 낒냪() => "{낒냪}";

        internal static string 낒냮() => "{낒냮}";

        internal static string 낒냱() => "{낒냱}";

        internal static string 낒냲() => "{낒냲}";

        internal static string 낒냳() => "{낒냳}";

        internal static string 낒냴() => "{낒냴}";

        internal static string 낒냵() => "{낒냵}";

        internal static string 낒냷() => "{낒냷}";

        internal static string 낒냸() => "{낒냸}";

        internal static string 낒냻() => "{낒냻}";

        internal static string 낒냼() => "{낒냼}";

        internal static string 낒냽() => "{낒냽}";

        internal static string 낒냾() => "{낒냾}";

        internal static string 낒냿() => "{낒냿}";

        internal static string 낒넁() => "{낒넁}";

        internal static string 낒넂() => "{낒넂}";

        internal static string 낒넃() => "{낒넃}";

        internal static string 낒넄() => "{낒넄}";

        internal static string 낒넅() => "{낒넅}";

        internal static string 낒넇() => "{낒넇}";

        internal static string 낒넊() => "{낒넊}";

        internal static string 낒넍() => "{낒넍}";

        internal static string 낒넏() => "{낒넏}";

        internal static string 낒널() => "{낒널}";

        internal static string 낒넑() => "{낒넑}";

        internal static string 낥() => "{낥}";

        internal static string 낭낓() => "{낭낓}";

        internal static string 낭낔() => "{낭낔}";

        internal static string 낭낕() => "{낭낕}";

        internal static string 낭낖() => "{낭낖}";

        internal static string 낭낚() => "{낭낚}";

        internal static string 낭난() => "{낭난}";

        internal static string 낭날() => "{낭날}";

        internal static string 낭낡() => "{낭낡}";

        internal static string 낭낢() => "{낭낢}";

        internal static string 낭낤() => "{낭낤}";

        internal static string 낭낦() => "{낭낦}";

        internal static string 낭남() => "{낭남}";

        internal static string 낭낪() => "{낭낪}";

        internal static string 낭낫() => "{낭낫}";

        internal static string 낭났() => "{낭났}";

        internal static string 낭낱() => "{낭낱}";

        internal static string 낭낲() => "{낭낲}";

        internal static string 낭낵() => "{낭낵}";

        internal static string 낭낶() => "{낭낶}";

        internal static string 낭낸() => "{낭낸}";

        internal static string 낭낺() => "{낭낺}";

        internal static string 낭낻() => "{낭낻}";

        internal static string 낭낽() => "{낭낽}";

        internal static string 낭낾() => "{낭낾}";

        internal static string 낭냁() => "{낭냁}";

        internal static string 낭냂() => "{낭냂}";

        internal static string 낭냃() => "{낭냃}";

        internal static string 낭냇() => "{낭냇}";

        internal static string 낭냊() => "{낭냊}";

        internal static string 낭냌() => "{낭냌}";

        internal static string 낭냍() => "{낭냍}";

        internal static string 낭냐() => "{낭냐}";

        internal static string 낭냒() => "{낭냒}";

        internal static string 낭냓() => "{낭냓}";

        internal static string 낭냔() => "{낭냔}";

        internal static string 낭냗() => "{낭냗}";

        internal static string 낭냚() => "{낭냚}";

        internal static string 낭냜() => "{낭냜}";

        internal static string 낭냝() => "{낭냝}";

        internal static string 낭냟() => "{낭냟}";

        internal static string 낭냠() => "{낭냠}";

        internal static string 낭냣() => "{낭냣}";

        internal static string 낭냦() => "{낭냦}";

        internal static string 낭냧() => "{낭냧}";

        internal static string 낭냩() => "{낭냩}";

        internal static string 낭냪() => "{낭냪}";

        internal static string 낭냭() => "{낭냭}";

        internal static string 낭냱() => "{낭냱}";

        internal static string 낭냳() => "{낭냳}";

        internal static string 낭냵() => "{낭냵}";

        internal static string 낭냷() => "{낭냷}";

        internal static string 낭냸() => "{낭냸}";

        internal static string 낭냻() => "{낭냻}";

        internal static string 낭냾() => "{낭냾}";

        internal static string 낭냿() => "{낭냿}";

        internal static string 낭넁() => "{낭넁}";

        internal static string 낭넃() => "{낭넃}";

        internal static string 낭넇() => "{낭넇}";

        internal static string 낭너() => "{낭너}";

        internal static string 낭넊() => "{낭넊}";

        internal static string 낭넋() => "{낭넋}";

        internal static string 낭넏() => "{낭넏}";

        internal static string 낭넑() => "{낭넑}";

        internal static string 내() => "{내}";

        internal static string 낼() => "{낼}";

        internal static string 냐() => "{냐}";

        internal static string 냹() => "{냹}";

        internal static string 넉() => "{넉}";
    }
}
