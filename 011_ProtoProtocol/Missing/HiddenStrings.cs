// Stands in for the part's hidden string table a.k (absent here). Decoded texts are not written: each accessor
// returns a marker made from its own name, e.g. "{낰}".
namespace a
{
    internal static class k
    {
        internal static string 낒() => "{낒}";
        internal static string 낗() => "{낗}";
        internal static string 낙() => "{낙}";
        internal static string 낛() => "{낛}";
        internal static string 난() => "{난}";
        internal static string 낟() => "{낟}";
        internal static string 낣() => "{낣}";
        internal static string 낤() => "{낤}";
        internal static string 낥() => "{낥}";
        internal static string 납() => "{납}";
        internal static string 낭() => "{낭}";
        internal static string 낰() => "{낰}";
        internal static string 낳() => "{낳}";
        internal static string 낷() => "{낷}";
        internal static string 낼() => "{낼}";
        internal static string 낿() => "{낿}";
        internal static string 냀() => "{냀}";
        internal static string 냂() => "{냂}";
        internal static string 냄() => "{냄}";
        internal static string 냈() => "{냈}";
        internal static string 냉() => "{냉}";
        internal static string 냋() => "{냋}";
        internal static string 냍() => "{냍}";
        internal static string 냎() => "{냎}";
        internal static string 냕() => "{냕}";
        internal static string 냖() => "{냖}";
        internal static string 냞() => "{냞}";
        internal static string 냡() => "{냡}";
        internal static string 냣() => "{냣}";
        internal static string 냤() => "{냤}";
        internal static string 냥() => "{냥}";
        internal static string 냨() => "{냨}";
        internal static string 냫() => "{냫}";
        internal static string 냬() => "{냬}";
        internal static string 냭() => "{냭}";
        internal static string 냮() => "{냮}";
        internal static string 냯() => "{냯}";
        internal static string 냳() => "{냳}";
        internal static string 냴() => "{냴}";
        internal static string 냶() => "{냶}";
        internal static string 냹() => "{냹}";
        internal static string 냺() => "{냺}";
        internal static string 냼() => "{냼}";
        internal static string 넀() => "{넀}";
        internal static string 넄() => "{넄}";
        internal static string 너() => "{너}";
        internal static string 넉() => "{넉}";
        internal static string 넋() => "{넋}";
        internal static string 넌() => "{넌}";
        internal static string 넎() => "{넎}";
    }
}
