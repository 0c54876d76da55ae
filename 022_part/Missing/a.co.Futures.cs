// Futures: the accessors of the hidden string table (class a.co) the USDT-M futures files call, absent as the
// rest of the table is. Nothing is decoded: each returns a marker made from its own name.
namespace a;

internal static partial class co
{
    public static string 낒낤() => "{낒낤}";

    public static string 낒났() => "{낒났}";

    public static string 낒낮() => "{낒낮}";

    public static string 낒낵() => "{낒낵}";

    public static string 낒낷() => "{낒낷}";

    public static string 낒냉() => "{낒냉}";

    public static string 낒냍() => "{낒냍}";

    public static string 낒냗() => "{낒냗}";

    public static string 낒냛() => "{낒냛}";

    public static string 낒냦() => "{낒냦}";

    public static string 낒냨() => "{낒냨}";

    public static string 낒냩() => "{낒냩}";

    public static string 낒냺() => "{낒냺}";

    public static string 낒냿() => "{낒냿}";

    public static string 낞() => "{낞}";

    public static string 낭날() => "{낭날}";

    public static string 낭낤() => "{낭낤}";

    public static string 낭낦() => "{낭낦}";

    public static string 낭납() => "{낭납}";

    public static string 낭낳() => "{낭낳}";

    public static string 낭낸() => "{낭낸}";

    public static string 낭낺() => "{낭낺}";

    public static string 낭낽() => "{낭낽}";

    public static string 낭낿() => "{낭낿}";

    public static string 낭냆() => "{낭냆}";

    public static string 낭냎() => "{낭냎}";

    public static string 낭냏() => "{낭냏}";

    public static string 낭냖() => "{낭냖}";

    public static string 낭냬() => "{낭냬}";

    public static string 낭냭() => "{낭냭}";

    public static string 낭냴() => "{낭냴}";

    public static string 낭냶() => "{낭냶}";

    public static string 낭넁() => "{낭넁}";

    public static string 낭너() => "{낭너}";

    public static string 낭넌() => "{낭넌}";

    public static string 낭널() => "{낭널}";

    public static string 냅() => "{냅}";

    public static string 냶낗() => "{냶낗}";

    public static string 냶나() => "{냶나}";

    public static string 냶낙() => "{냶낙}";

    public static string 냶낚() => "{냶낚}";

    public static string 냶낟() => "{냶낟}";

    public static string 냶날() => "{냶날}";

    public static string 냶낦() => "{냶낦}";

    public static string 냶남() => "{냶남}";

    public static string 냶낸() => "{냶낸}";

    public static string 냶낺() => "{냶낺}";

    public static string 냶낽() => "{냶낽}";

    public static string 냶냀() => "{냶냀}";

    public static string 냶냄() => "{냶냄}";

    public static string 냶냆() => "{냶냆}";

    public static string 냶냇() => "{냶냇}";

    public static string 냶냋() => "{냶냋}";

    public static string 냶냕() => "{냶냕}";

    public static string 냶냖() => "{냶냖}";

    public static string 냶냚() => "{냶냚}";

    public static string 냶냞() => "{냶냞}";

    public static string 냶냭낤() => "{냶냭낤}";

    public static string 냶냭냞() => "{냶냭냞}";

    public static string 냶냮() => "{냶냮}";

    public static string 냶냴() => "{냶냴}";

    public static string 냶냵() => "{냶냵}";

    public static string 냶냸() => "{냶냸}";

    public static string 냶냼() => "{냶냼}";

    public static string 냶넁() => "{냶넁}";

    public static string 냶넄() => "{냶넄}";

    public static string 넅() => "{넅}";

    public static string 넍() => "{넍}";
}
