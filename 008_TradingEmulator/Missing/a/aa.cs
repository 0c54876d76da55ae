// The hidden string table a.aa is not in the repository and is not decoded: each accessor returns a marker made from
// its own name (the same marker as DataChangeUtilities gives under that name).
namespace a
{
    internal static class aa
    {
        internal static string 낒() => "{낒}";
        internal static string 낗() => "{낗}";
        internal static string 낙() => "{낙}";
        internal static string 난() => "{난}";
        internal static string 날() => "{날}";
        internal static string 낣() => "{낣}";
        internal static string 낤() => "{낤}";
        internal static string 남() => "{남}";
        internal static string 납() => "{납}";
        internal static string 낭() => "{낭}";
        internal static string 낯() => "{낯}";
        internal static string 낰() => "{낰}";
        internal static string 내() => "{내}";
        internal static string 낷() => "{낷}";
        internal static string 낹() => "{낹}";
        internal static string 낺() => "{낺}";
        internal static string 낿() => "{낿}";
        internal static string 냀() => "{냀}";
        internal static string 냂() => "{냂}";
        internal static string 냎() => "{냎}";
        internal static string 냕() => "{냕}";
        internal static string 냖() => "{냖}";
        internal static string 냘() => "{냘}";
        internal static string 냞() => "{냞}";
        internal static string 냡() => "{냡}";
        internal static string 냣() => "{냣}";
        internal static string 냤() => "{냤}";
        internal static string 냬() => "{냬}";
        internal static string 냭() => "{냭}";
        internal static string 냯() => "{냯}";
        internal static string 냶() => "{냶}";
        internal static string 냹() => "{냹}";
        internal static string 냼() => "{냼}";
        internal static string 넂() => "{넂}";
        internal static string 너() => "{너}";
        internal static string 넉() => "{넉}";
        internal static string 넌() => "{넌}";
        internal static string 넎() => "{넎}";
    }
}
