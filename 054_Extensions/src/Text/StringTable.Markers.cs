// Accessors of the hidden string table that the vendor calls and the table does not define. The mapping from
// these names to the encoded entries (String0..String43) is not in the code, and the strings are not decoded:
// each returns a marker made from its own name.
namespace Text;

internal partial class StringTable
{
    public static string 낒() => "{낒}";
    public static string 낗() => "{낗}";
    public static string 낙() => "{낙}";
    public static string 낚() => "{낚}";
    public static string 난() => "{난}";
    public static string 낣() => "{낣}";
    public static string 낤() => "{낤}";
    public static string 낦() => "{낦}";
    public static string 남() => "{남}";
    public static string 납() => "{납}";
    public static string 낭() => "{낭}";
    public static string 낰() => "{낰}";
    public static string 낷() => "{낷}";
    public static string 낸() => "{낸}";
    public static string 낺() => "{낺}";
    public static string 낽() => "{낽}";
    public static string 낿() => "{낿}";
    public static string 냀() => "{냀}";
    public static string 냂() => "{냂}";
    public static string 냄() => "{냄}";
    public static string 냋() => "{냋}";
    public static string 냎() => "{냎}";
    public static string 냕() => "{냕}";
    public static string 냖() => "{냖}";
    public static string 냞() => "{냞}";
    public static string 냡() => "{냡}";
    public static string 냣() => "{냣}";
    public static string 냤() => "{냤}";
    public static string 냬() => "{냬}";
    public static string 냭() => "{냭}";
    public static string 냮() => "{냮}";
    public static string 냯() => "{냯}";
    public static string 냴() => "{냴}";
    public static string 냶() => "{냶}";
    public static string 냸() => "{냸}";
    public static string 냼() => "{냼}";
    public static string 넄() => "{넄}";
    public static string 너() => "{너}";
    public static string 넌() => "{넌}";
    public static string 넎() => "{넎}";
}
