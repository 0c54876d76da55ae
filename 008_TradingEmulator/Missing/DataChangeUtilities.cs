// The emulator's hidden string table (DataChangeUtilities) is not in the repository and is not decoded: each accessor
// returns a marker made from its own name.
namespace TradingEmulator
{
    internal static class DataChangeUtilities
    {
        internal static string 낓() => "{낓}";
        internal static string 낔() => "{낔}";
        internal static string 낕() => "{낕}";
        internal static string 낖() => "{낖}";
        internal static string 낚() => "{낚}";
        internal static string 낛() => "{낛}";
        internal static string 낡() => "{낡}";
        internal static string 낢() => "{낢}";
        internal static string 낤() => "{낤}";
        internal static string 낦() => "{낦}";
        internal static string 납() => "{납}";
        internal static string 낫() => "{낫}";
        internal static string 났() => "{났}";
        internal static string 낲() => "{낲}";
        internal static string 낳() => "{낳}";
        internal static string 낵() => "{낵}";
        internal static string 낶() => "{낶}";
        internal static string 낷() => "{낷}";
        internal static string 낸() => "{낸}";
        internal static string 낻() => "{낻}";
        internal static string 낽() => "{낽}";
        internal static string 낾() => "{낾}";
        internal static string 냁() => "{냁}";
        internal static string 냃() => "{냃}";
        internal static string 냇() => "{냇}";
        internal static string 냈() => "{냈}";
        internal static string 냉() => "{냉}";
        internal static string 냍() => "{냍}";
        internal static string 냐() => "{냐}";
        internal static string 냒() => "{냒}";
        internal static string 냔() => "{냔}";
        internal static string 냗() => "{냗}";
        internal static string 냚() => "{냚}";
        internal static string 냜() => "{냜}";
        internal static string 냝() => "{냝}";
        internal static string 냟() => "{냟}";
        internal static string 냠() => "{냠}";
        internal static string 냦() => "{냦}";
        internal static string 냧() => "{냧}";
        internal static string 냨() => "{냨}";
        internal static string 냩() => "{냩}";
        internal static string 냪() => "{냪}";
        internal static string 냫() => "{냫}";
        internal static string 냬() => "{냬}";
        internal static string 냯() => "{냯}";
        internal static string 냰() => "{냰}";
        internal static string 냱() => "{냱}";
        internal static string 냳() => "{냳}";
        internal static string 냵() => "{냵}";
        internal static string 냸() => "{냸}";
        internal static string 냺() => "{냺}";
        internal static string 냻() => "{냻}";
        internal static string 냾() => "{냾}";
        internal static string 냿() => "{냿}";
        internal static string 넀() => "{넀}";
        internal static string 넁() => "{넁}";
        internal static string 넃() => "{넃}";
        internal static string 넆() => "{넆}";
        internal static string 넇() => "{넇}";
        internal static string 넊() => "{넊}";
        internal static string 넋() => "{넋}";
        internal static string 넏() => "{넏}";
        internal static string 넑() => "{넑}";
    }
}
