// Stands in for the part's hidden string table (class a.co), which is absent from the sources. Nothing is decoded:
// each accessor returns a marker made from its own name.
namespace a;

internal static partial class co
{
    public static string 낒냌() => "{낒냌}";

    public static string 낒냟() => "{낒냟}";

    public static string 낒냧() => "{낒냧}";

    public static string 낒냪() => "{낒냪}";

    public static string 낒냷() => "{낒냷}";

    public static string 낒넁() => "{낒넁}";

    public static string 낒넏() => "{낒넏}";

    public static string 낒넑() => "{낒넑}";

    public static string 낓() => "{낓}";

    public static string 낔() => "{낔}";

    public static string 낕() => "{낕}";

    public static string 낖() => "{낖}";

    public static string 낗() => "{낗}";

    public static string 낙() => "{낙}";

    public static string 낚() => "{낚}";

    public static string 낛() => "{낛}";

    public static string 낟() => "{낟}";

    public static string 날() => "{날}";

    public static string 낡() => "{낡}";

    public static string 낢() => "{낢}";

    public static string 낥() => "{낥}";

    public static string 낦() => "{낦}";

    public static string 남() => "{남}";

    public static string 낫() => "{낫}";

    public static string 났() => "{났}";

    public static string 낰() => "{낰}";

    public static string 낲() => "{낲}";

    public static string 낳() => "{낳}";

    public static string 낵() => "{낵}";

    public static string 낶() => "{낶}";

    public static string 낸() => "{낸}";

    public static string 낺() => "{낺}";

    public static string 낻() => "{낻}";

    public static string 낽() => "{낽}";

    public static string 낾() => "{낾}";

    public static string 냀() => "{냀}";

    public static string 냁() => "{냁}";

    public static string 냃() => "{냃}";

    public static string 냄() => "{냄}";

    public static string 냆() => "{냆}";

    public static string 냇() => "{냇}";

    public static string 냈() => "{냈}";

    public static string 냉() => "{냉}";

    public static string 냋() => "{냋}";

    public static string 냍() => "{냍}";

    public static string 냐() => "{냐}";

    public static string 냒() => "{냒}";

    public static string 냔() => "{냔}";

    public static string 냕() => "{냕}";

    public static string 냖() => "{냖}";

    public static string 냗() => "{냗}";

    public static string 냘() => "{냘}";

    public static string 냚() => "{냚}";

    public static string 냜() => "{냜}";

    public static string 냝() => "{냝}";

    public static string 냞() => "{냞}";

    public static string 냟() => "{냟}";

    public static string 냠() => "{냠}";

    public static string 냡() => "{냡}";

    public static string 냤() => "{냤}";

    public static string 냦() => "{냦}";

    public static string 냧() => "{냧}";

    public static string 냨() => "{냨}";

    public static string 냩() => "{냩}";

    public static string 냪() => "{냪}";

    public static string 냫() => "{냫}";

    public static string 냮() => "{냮}";

    public static string 냰() => "{냰}";

    public static string 냱() => "{냱}";

    public static string 냳() => "{냳}";

    public static string 냴() => "{냴}";

    public static string 냵() => "{냵}";

    public static string 냸() => "{냸}";

    public static string 냹() => "{냹}";

    public static string 냺() => "{냺}";

    public static string 냻() => "{냻}";

    public static string 냼() => "{냼}";

    public static string 냾() => "{냾}";

    public static string 냿() => "{냿}";

    public static string 넀() => "{넀}";

    public static string 넁() => "{넁}";

    public static string 넃() => "{넃}";

    public static string 넄() => "{넄}";

    public static string 넆() => "{넆}";

    public static string 넇() => "{넇}";

    public static string 넉() => "{넉}";

    public static string 넊() => "{넊}";

    public static string 넋() => "{넋}";

    public static string 넌낛() => "{넌낛}";

    public static string 넌낥() => "{넌낥}";

    public static string 넌낳() => "{넌낳}";

    public static string 넌낼() => "{넌낼}";

    public static string 넌냈() => "{넌냈}";

    public static string 넌냉() => "{넌냉}";

    public static string 넌냍() => "{넌냍}";

    public static string 넌냨() => "{넌냨}";

    public static string 넌냫() => "{넌냫}";

    public static string 넌냰() => "{넌냰}";

    public static string 넌냹() => "{넌냹}";

    public static string 넌냺() => "{넌냺}";

    public static string 넌넀() => "{넌넀}";

    public static string 넌넆() => "{넌넆}";

    public static string 넌넉() => "{넌넉}";

    public static string 넌넋() => "{넌넋}";

    public static string 넏() => "{넏}";

    public static string 넑() => "{넑}";

    public static string 냎냵() => "{냎냵}";

    public static string 냎넉() => "{냎넉}";

    public static string 냎낥() => "{냎낥}";

    public static string 냶냏() => "{냶냏}";

    public static string 냶냛() => "{냶냛}";

    public static string 냶낧() => "{냶낧}";

    public static string 냶냲() => "{냶냲}";

    public static string 냶넂() => "{냶넂}";

    public static string 냎냹() => "{냎냹}";

    public static string 넌냢() => "{넌냢}";

    public static string 넌냙() => "{넌냙}";

    public static string 냎냼() => "{냎냼}";

    public static string 넌나() => "{넌나}";

    public static string 넌넅() => "{넌넅}";

    public static string 넌냑() => "{넌냑}";

    public static string 넌넍() => "{넌넍}";

    public static string 넌냅() => "{넌냅}";

    public static string 냥() => "{냥}";

    public static string 낭낰() => "{낭낰}";

    public static string 낒나() => "{낒나}";

    public static string 낒낞() => "{낒낞}";

    public static string 낒낥() => "{낒낥}";

    public static string 낒낧() => "{낒낧}";

    public static string 낒낰() => "{낒낰}";

    public static string 낒낾() => "{낒낾}";

    public static string 낒냻() => "{낒냻}";

    public static string 낒넀() => "{낒넀}";

    public static string 낒넋() => "{낒넋}";

    public static string 낒넍() => "{낒넍}";

    public static string 낭낗() => "{낭낗}";

    public static string 낭낙() => "{낭낙}";

    public static string 낭남() => "{낭남}";

    public static string 낭낮() => "{낭낮}";

    public static string 낭내() => "{낭내}";

    public static string 낭낷() => "{낭낷}";

    public static string 낭냀() => "{낭냀}";

    public static string 낭냓() => "{낭냓}";

    public static string 낭냕() => "{낭냕}";

    public static string 낭냞() => "{낭냞}";

    public static string 낭냡() => "{낭냡}";

    public static string 낭냣() => "{낭냣}";

    public static string 낭냤() => "{낭냤}";

    public static string 낭냺() => "{낭냺}";

    public static string 낭냻() => "{낭냻}";

    public static string 낯() => "{낯}";

    public static string 냑() => "{냑}";

    public static string 냯() => "{냯}";

    public static string 냶낒() => "{냶낒}";

    public static string 냶낣() => "{냶낣}";

    public static string 냶낤() => "{냶낤}";

    public static string 냶납() => "{냶납}";

    public static string 냶낭() => "{냶낭}";

    public static string 냶낰() => "{냶낰}";

    public static string 냶낷() => "{냶낷}";

    public static string 냶낿() => "{냶낿}";

    public static string 냶냂() => "{냶냂}";

    public static string 냶냊() => "{냶냊}";

    public static string 냶냎() => "{냶냎}";

    public static string 냶냬() => "{냶냬}";

    public static string 냶냯() => "{냶냯}";

    public static string 냶냶() => "{냶냶}";

    public static string 냶넌() => "{냶넌}";

    public static string 냶널() => "{냶널}";

    public static string 냽() => "{냽}";

    public static string 넌낒() => "{넌낒}";

    public static string 넌낓() => "{넌낓}";

    public static string 넌낔() => "{넌낔}";

    public static string 넌낕() => "{넌낕}";

    public static string 넌낖() => "{넌낖}";

    public static string 넌낗() => "{넌낗}";

    public static string 넌낙() => "{넌낙}";

    public static string 넌낚() => "{넌낚}";

    public static string 넌난() => "{넌난}";

    public static string 넌낞() => "{넌낞}";

    public static string 넌낟() => "{넌낟}";

    public static string 넌날() => "{넌날}";

    public static string 넌낡() => "{넌낡}";

    public static string 넌낢() => "{넌낢}";

    public static string 넌낤() => "{넌낤}";

    public static string 넌낦() => "{넌낦}";

    public static string 넌남() => "{넌남}";

    public static string 넌낫() => "{넌낫}";

    public static string 넌났() => "{넌났}";

    public static string 넌낭() => "{넌낭}";

    public static string 넌낮() => "{넌낮}";

    public static string 넌낰() => "{넌낰}";

    public static string 넌낱() => "{넌낱}";

    public static string 넌낲() => "{넌낲}";

    public static string 넌낵() => "{넌낵}";

    public static string 넌낶() => "{넌낶}";

    public static string 넌낸() => "{넌낸}";

    public static string 넌낺() => "{넌낺}";

    public static string 넌낻() => "{넌낻}";

    public static string 넌낽() => "{넌낽}";

    public static string 넌낾() => "{넌낾}";

    public static string 넌낿() => "{넌낿}";

    public static string 넌냀() => "{넌냀}";

    public static string 넌냁() => "{넌냁}";

    public static string 넌냂() => "{넌냂}";

    public static string 넌냃() => "{넌냃}";

    public static string 넌냄() => "{넌냄}";

    public static string 넌냆() => "{넌냆}";

    public static string 넌냇() => "{넌냇}";

    public static string 넌냋() => "{넌냋}";

    public static string 넌냎() => "{넌냎}";

    public static string 넌냐() => "{넌냐}";

    public static string 넌냒() => "{넌냒}";

    public static string 넌냓() => "{넌냓}";

    public static string 넌냔() => "{넌냔}";

    public static string 넌냕() => "{넌냕}";

    public static string 넌냖() => "{넌냖}";

    public static string 넌냗() => "{넌냗}";

    public static string 넌냘() => "{넌냘}";

    public static string 넌냚() => "{넌냚}";

    public static string 넌냜() => "{넌냜}";

    public static string 넌냝() => "{넌냝}";

    public static string 넌냞() => "{넌냞}";

    public static string 넌냟() => "{넌냟}";

    public static string 넌냠() => "{넌냠}";

    public static string 넌냡() => "{넌냡}";

    public static string 넌냣() => "{넌냣}";

    public static string 넌냤() => "{넌냤}";

    public static string 넌냦() => "{넌냦}";

    public static string 넌냧() => "{넌냧}";

    public static string 넌냩() => "{넌냩}";

    public static string 넌냪() => "{넌냪}";

    public static string 넌냭() => "{넌냭}";

    public static string 넌냮() => "{넌냮}";

    public static string 넌냱() => "{넌냱}";

    public static string 넌냴() => "{넌냴}";

    public static string 넌냵() => "{넌냵}";

    public static string 넌냶() => "{넌냶}";

    public static string 넌냷() => "{넌냷}";

    public static string 넌냸() => "{넌냸}";

    public static string 넌냻() => "{넌냻}";

    public static string 넌냼() => "{넌냼}";

    public static string 넌냾() => "{넌냾}";

    public static string 넌냿() => "{넌냿}";

    public static string 넌넁() => "{넌넁}";

    public static string 넌넃() => "{넌넃}";

    public static string 넌넄() => "{넌넄}";

    public static string 넌넇() => "{넌넇}";

    public static string 넌너() => "{넌너}";

    public static string 넌넊() => "{넌넊}";

    public static string 넌넌() => "{넌넌}";

    public static string 넌넎() => "{넌넎}";

    public static string 넌넏() => "{넌넏}";

    public static string 넌넑() => "{넌넑}";

    public static string 낒낡() => "{낒낡}";

    // The part's stream base (StreamVendor): its listener id separator, stream name separator and log texts.
    public static string 냎() => "{냎}";

    public static string 낣() => "{낣}";

    public static string 냬() => "{냬}";

    public static string 납() => "{납}";

    public static string 낷() => "{낷}";

    public static string 냂() => "{냂}";

    public static string 낤() => "{낤}";

    public static string 냭() => "{냭}";

    public static string 너() => "{너}";

    public static string 난() => "{난}";

    public static string 냣() => "{냣}";

    public static string 넎() => "{넎}";

    public static string 넌냳() => "{넌냳}";
}
