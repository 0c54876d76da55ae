namespace a
{
    /// <summary>
    /// Accessors of the part's hidden string table. The table is not in the repository and is not decoded: each
    /// accessor returns a marker made from its own name.
    /// </summary>
    internal static class j
    {
        internal static string 낒() => "{낒}";

        internal static string 낒낓() => "{낒낓}";

        internal static string 낒낕() => "{낒낕}";

        internal static string 낒낚() => "{낒낚}";

        internal static string 낒날() => "{낒날}";

        internal static string 낒낡() => "{낒낡}";

        internal static string 낒낢() => "{낒낢}";

        internal static string 낒낦() => "{낒낦}";

        internal static string 낒남() => "{낒남}";

        internal static string 낒났() => "{낒났}";

        internal static string 낒낲() => "{낒낲}";

        internal static string 낒낵() => "{낒낵}";

        internal static string 낒낶() => "{낒낶}";

        internal static string 낒낸() => "{낒낸}";

        internal static string 낒낺() => "{낒낺}";

        internal static string 낒낻() => "{낒낻}";

        internal static string 낒낽() => "{낒낽}";

        internal static string 낒낾() => "{낒낾}";

        internal static string 낒냇() => "{낒냇}";

        internal static string 낒냐() => "{낒냐}";

        internal static string 낒냚() => "{낒냚}";

        internal static string 낒냝() => "{낒냝}";

        internal static string 낒냟() => "{낒냟}";

        internal static string 낒냧() => "{낒냧}";

        internal static string 낒냪() => "{낒냪}";

        internal static string 낒냵() => "{낒냵}";

        internal static string 낒냸() => "{낒냸}";

        internal static string 낒넁() => "{낒넁}";

        internal static string 낒넏() => "{낒넏}";

        internal static string 낒넑() => "{낒넑}";

        internal static string 낓() => "{낓}";

        internal static string 낕() => "{낕}";

        internal static string 낗() => "{낗}";

        internal static string 나() => "{나}";

        internal static string 낙() => "{낙}";

        internal static string 낚() => "{낚}";

        internal static string 난() => "{난}";

        internal static string 낟() => "{낟}";

        internal static string 날() => "{날}";

        internal static string 낡() => "{낡}";

        internal static string 낢() => "{낢}";

        internal static string 낣() => "{낣}";

        internal static string 낤() => "{낤}";

        internal static string 낦() => "{낦}";

        internal static string 남() => "{남}";

        internal static string 납() => "{납}";

        internal static string 났() => "{났}";

        internal static string 낭() => "{낭}";

        internal static string 낰() => "{낰}";

        internal static string 낲() => "{낲}";

        internal static string 낵() => "{낵}";

        internal static string 낶() => "{낶}";

        internal static string 낷() => "{낷}";

        internal static string 낸() => "{낸}";

        internal static string 낺() => "{낺}";

        internal static string 낻() => "{낻}";

        internal static string 낽() => "{낽}";

        internal static string 낾() => "{낾}";

        internal static string 낿() => "{낿}";

        internal static string 냀() => "{냀}";

        internal static string 냂() => "{냂}";

        internal static string 냄() => "{냄}";

        internal static string 냅() => "{냅}";

        internal static string 냆() => "{냆}";

        internal static string 냇() => "{냇}";

        internal static string 냋() => "{냋}";

        internal static string 냎() => "{냎}";

        internal static string 냏() => "{냏}";

        internal static string 냐() => "{냐}";

        internal static string 냑() => "{냑}";

        internal static string 냕() => "{냕}";

        internal static string 냖() => "{냖}";

        internal static string 냘() => "{냘}";

        internal static string 냙() => "{냙}";

        internal static string 냚() => "{냚}";

        internal static string 냜() => "{냜}";

        internal static string 냝() => "{냝}";

        internal static string 냞() => "{냞}";

        internal static string 냟() => "{냟}";

        internal static string 냠() => "{냠}";

        internal static string 냡() => "{냡}";

        internal static string 냢() => "{냢}";

        internal static string 냣() => "{냣}";

        internal static string 냤() => "{냤}";

        internal static string 냧() => "{냧}";

        internal static string 냪() => "{냪}";

        internal static string 냬() => "{냬}";

        internal static string 냭() => "{냭}";

        internal static string 냮() => "{냮}";

        internal static string 냯() => "{냯}";

        internal static string 냲() => "{냲}";

        internal static string 냴() => "{냴}";

        internal static string 냵() => "{냵}";

        internal static string 냶() => "{냶}";

        internal static string 냸() => "{냸}";

        internal static string 냻() => "{냻}";

        internal static string 냼() => "{냼}";

        internal static string 넁() => "{넁}";

        internal static string 넂() => "{넂}";

        internal static string 넄() => "{넄}";

        internal static string 넅() => "{넅}";

        internal static string 너() => "{너}";

        internal static string 넌() => "{넌}";

        internal static string 넍() => "{넍}";

        internal static string 넎() => "{넎}";

        internal static string 넏() => "{넏}";

        internal static string 널() => "{널}";

        internal static string 넑() => "{넑}";
    }
}
