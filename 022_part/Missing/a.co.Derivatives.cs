// COIN-M and margin: more accessors of the hidden string table (see a.co.cs); each returns a marker made from its
// own name.
namespace a;

internal static partial class co
{
    public static string 낒냅() => "{낒냅}";

    public static string 낭낕() => "{낭낕}";

    public static string 낭낡() => "{낭낡}";

    public static string 낭낢() => "{낭낢}";

    public static string 낭낫() => "{낭낫}";

    public static string 낭났() => "{낭났}";

    public static string 낭낲() => "{낭낲}";

    public static string 낭낵() => "{낭낵}";

    public static string 낭낶() => "{낭낶}";

    public static string 낭낻() => "{낭낻}";

    public static string 낭낾() => "{낭낾}";

    public static string 낭냔() => "{낭냔}";

    public static string 낭냟() => "{낭냟}";

    public static string 낭냧() => "{낭냧}";

    public static string 낭냪() => "{낭냪}";

    public static string 낭냱() => "{낭냱}";

    public static string 낭넏() => "{낭넏}";

    public static string 낭넑() => "{낭넑}";

    public static string 냎낓() => "{냎낓}";

    public static string 냎낔() => "{냎낔}";

    public static string 냎낕() => "{냎낕}";

    public static string 냎낛() => "{냎낛}";

    public static string 냎날() => "{냎날}";

    public static string 냎낡() => "{냎낡}";

    public static string 냎낢() => "{냎낢}";

    public static string 냎남() => "{냎남}";

    public static string 냎낲() => "{냎낲}";

    public static string 냎낳() => "{냎낳}";

    public static string 냎낵() => "{냎낵}";

    public static string 냎낶() => "{냎낶}";

    public static string 냎낻() => "{냎낻}";

    public static string 냎낾() => "{냎낾}";

    public static string 냎냁() => "{냎냁}";

    public static string 냎냈() => "{냎냈}";

    public static string 냎냐() => "{냎냐}";

    public static string 냎냘() => "{냎냘}";

    public static string 냎냚() => "{냎냚}";

    public static string 냎냜() => "{냎냜}";

    public static string 냎냝() => "{냎냝}";

    public static string 냎냠() => "{냎냠}";

    public static string 냎냧() => "{냎냧}";

    public static string 냎냫() => "{냎냫}";

    public static string 냎냺() => "{냎냺}";

    public static string 냎냻() => "{냎냻}";

    public static string 냎넀() => "{냎넀}";

    public static string 냎넁() => "{냎넁}";

    public static string 냶낓() => "{냶낓}";

    public static string 냶낔() => "{냶낔}";

    public static string 냶낖() => "{냶낖}";

    public static string 냶낛() => "{냶낛}";

    public static string 냶난() => "{냶난}";

    public static string 냶낝() => "{냶낝}";

    public static string 냶낢() => "{냶낢}";

    public static string 냶넏() => "{냶넏}";

    public static string 냶낥() => "{냶낥}";

    public static string 냶낪() => "{냶낪}";

    public static string 냶낫() => "{냶낫}";

    public static string 냶낯() => "{냶낯}";

    public static string 냶낱() => "{냶낱}";

    public static string 냶낳() => "{냶낳}";

    public static string 냶내() => "{냶내}";

    public static string 냶낶() => "{냶낶}";

    public static string 냶낹() => "{냶낹}";

    public static string 냶낻() => "{냶낻}";

    public static string 냶낼() => "{냶낼}";

    public static string 냶낾() => "{냶낾}";

    public static string 냶냁() => "{냶냁}";

    public static string 냶냃() => "{냶냃}";

    public static string 냶냈() => "{냶냈}";

    public static string 냶냉() => "{냶냉}";

    public static string 냶냍() => "{냶냍}";

    public static string 냶냐() => "{냶냐}";

    public static string 냶냒() => "{냶냒}";

    public static string 냶냓() => "{냶냓}";

    public static string 냶냔() => "{냶냔}";

    public static string 냶냗() => "{냶냗}";

    public static string 냶냜() => "{냶냜}";

    public static string 냶냝() => "{냶냝}";

    public static string 냶냠() => "{냶냠}";

    public static string 냶냡() => "{냶냡}";

    public static string 냶냣() => "{냶냣}";

    public static string 냶냤() => "{냶냤}";

    public static string 냶냥() => "{냶냥}";

    public static string 냶냦() => "{냶냦}";

    public static string 냶냧() => "{냶냧}";

    public static string 냶냨() => "{냶냨}";

    public static string 냶냩() => "{냶냩}";

    public static string 냶냫() => "{냶냫}";

    public static string 냶냭() => "{냶냭}";

    public static string 냶냰() => "{냶냰}";

    public static string 냶냱() => "{냶냱}";

    public static string 냶냳() => "{냶냳}";

    public static string 냶냷() => "{냶냷}";

    public static string 냶냹() => "{냶냹}";

    public static string 냶냺() => "{냶냺}";

    public static string 냶냻() => "{냶냻}";

    public static string 냶냽() => "{냶냽}";

    public static string 냶냾() => "{냶냾}";

    public static string 냶냿() => "{냶냿}";

    public static string 냶넀() => "{냶넀}";

    public static string 냶넃() => "{냶넃}";

    public static string 냶넆() => "{냶넆}";

    public static string 냶넇() => "{냶넇}";

    public static string 냶너() => "{냶너}";

    public static string 냶넉() => "{냶넉}";

    public static string 냶넊() => "{냶넊}";

    public static string 냶넋() => "{냶넋}";

    public static string 냶넎() => "{냶넎}";
    public static string 낒낖() => "{낒낖}";

    public static string 냶냌() => "{냶냌}";

    public static string 낭냮() => "{낭냮}";
}
