// Accessors of the part's hidden string tables (a.r: request values, setting, rule and column names, messages;
// _SF: the account detail names and groups). The tables are not in the repository and are not decoded: each
// accessor returns a marker made from its own name. Missing here: only the accessors the built files call.
namespace a
{
    internal static class r
    {
        internal static string 낒낒() => "{낒낒}";
        internal static string 낒낣() => "{낒낣}";
        internal static string 낒낭() => "{낒낭}";
        internal static string 낒낰() => "{낒낰}";
        internal static string 낒낿() => "{낒낿}";
        internal static string 낒냎() => "{낒냎}";
        internal static string 낒냯() => "{낒냯}";
        internal static string 낒냶() => "{낒냶}";
        internal static string 낒넌() => "{낒넌}";
        internal static string 나() => "{나}";
        internal static string 낝() => "{낝}";
        internal static string 낞() => "{낞}";
        internal static string 낧() => "{낧}";
        internal static string 낪() => "{낪}";
        internal static string 낮() => "{낮}";
        internal static string 낯() => "{낯}";
        internal static string 낱() => "{낱}";
        internal static string 내() => "{내}";
        internal static string 낷() => "{낷}";
        internal static string 낹() => "{낹}";
        internal static string 냄() => "{냄}";
        internal static string 냅() => "{냅}";
        internal static string 냊() => "{냊}";
        internal static string 냌() => "{냌}";
        internal static string 냏() => "{냏}";
        internal static string 냑() => "{냑}";
        internal static string 냓() => "{냓}";
        internal static string 냙() => "{냙}";
        internal static string 냛() => "{냛}";
        internal static string 냢() => "{냢}";
        internal static string 냤() => "{냤}";
        internal static string 냮() => "{냮}";
        internal static string 냲() => "{냲}";
        internal static string 냷() => "{냷}";
        internal static string 넂() => "{넂}";
        internal static string 넅() => "{넅}";
        internal static string 넍() => "{넍}";
        internal static string 널() => "{널}";
    }
}

namespace ElraZo
{
    internal static class _SF
    {
        internal static string 낒낓() => "{낒낓}";
        internal static string 낒낔() => "{낒낔}";
        internal static string 낒낕() => "{낒낕}";
        internal static string 낒낖() => "{낒낖}";
        internal static string 낒낗() => "{낒낗}";
        internal static string 낒낙() => "{낒낙}";
        internal static string 낒낚() => "{낒낚}";
        internal static string 낒낛() => "{낒낛}";
        internal static string 낒난() => "{낒난}";
        internal static string 낒낟() => "{낒낟}";
        internal static string 낒날() => "{낒날}";
        internal static string 낒낡() => "{낒낡}";
        internal static string 낒낢() => "{낒낢}";
        internal static string 낒낤() => "{낒낤}";
        internal static string 낒낥() => "{낒낥}";
        internal static string 낒낦() => "{낒낦}";
        internal static string 낒남() => "{낒남}";
        internal static string 낒납() => "{낒납}";
        internal static string 낒낫() => "{낒낫}";
        internal static string 낒났() => "{낒났}";
        internal static string 낒낲() => "{낒낲}";
        internal static string 낒낳() => "{낒낳}";
        internal static string 낒낵() => "{낒낵}";
        internal static string 낒낶() => "{낒낶}";
        internal static string 낒낷() => "{낒낷}";
        internal static string 낒낸() => "{낒낸}";
        internal static string 낒낺() => "{낒낺}";
        internal static string 낒낻() => "{낒낻}";
        internal static string 낒낼() => "{낒낼}";
        internal static string 낒낽() => "{낒낽}";
        internal static string 낒낾() => "{낒낾}";
        internal static string 낒냀() => "{낒냀}";
        internal static string 낒냁() => "{낒냁}";
        internal static string 낒냂() => "{낒냂}";
        internal static string 낒냃() => "{낒냃}";
        internal static string 낒냄() => "{낒냄}";
        internal static string 낒냆() => "{낒냆}";
        internal static string 낒냇() => "{낒냇}";
        internal static string 낒냈() => "{낒냈}";
        internal static string 낒냉() => "{낒냉}";
        internal static string 낒냋() => "{낒냋}";
        internal static string 낒냍() => "{낒냍}";
        internal static string 낒냐() => "{낒냐}";
        internal static string 낒냒() => "{낒냒}";
        internal static string 낒냔() => "{낒냔}";
        internal static string 낒냕() => "{낒냕}";
        internal static string 낒냖() => "{낒냖}";
        internal static string 낒냗() => "{낒냗}";
        internal static string 낒냘() => "{낒냘}";
        internal static string 낒냚() => "{낒냚}";
        internal static string 낒냜() => "{낒냜}";
        internal static string 낒냝() => "{낒냝}";
        internal static string 낒냞() => "{낒냞}";
        internal static string 낒냟() => "{낒냟}";
        internal static string 낒냠() => "{낒냠}";
        internal static string 낒냡() => "{낒냡}";
        internal static string 낒냣() => "{낒냣}";
        internal static string 낒냤() => "{낒냤}";
        internal static string 낒냦() => "{낒냦}";
        internal static string 낒냧() => "{낒냧}";
        internal static string 낒냨() => "{낒냨}";
        internal static string 낒냩() => "{낒냩}";
        internal static string 낒냪() => "{낒냪}";
        internal static string 낒냫() => "{낒냫}";
        internal static string 낒냬() => "{낒냬}";
        internal static string 낒냭() => "{낒냭}";
        internal static string 낒냮() => "{낒냮}";
        internal static string 낒냰() => "{낒냰}";
        internal static string 낒냱() => "{낒냱}";
        internal static string 낒냳() => "{낒냳}";
        internal static string 낒냴() => "{낒냴}";
        internal static string 낒냵() => "{낒냵}";
        internal static string 낒냸() => "{낒냸}";
        internal static string 낒냹() => "{낒냹}";
        internal static string 낒냺() => "{낒냺}";
        internal static string 낒냻() => "{낒냻}";
        internal static string 낒냼() => "{낒냼}";
        internal static string 낒냾() => "{낒냾}";
        internal static string 낒냿() => "{낒냿}";
        internal static string 낒넀() => "{낒넀}";
        internal static string 낒넁() => "{낒넁}";
        internal static string 낒넃() => "{낒넃}";
        internal static string 낒넄() => "{낒넄}";
        internal static string 낒넆() => "{낒넆}";
        internal static string 낒넇() => "{낒넇}";
        internal static string 낒너() => "{낒너}";
        internal static string 낒넉() => "{낒넉}";
        internal static string 낒넊() => "{낒넊}";
        internal static string 낒넋() => "{낒넋}";
        internal static string 낒넎() => "{낒넎}";
        internal static string 낒넏() => "{낒넏}";
        internal static string 낒넑() => "{낒넑}";
    }
}
