// The vendor's hidden string table (class a.u) is not in the repository and is not decoded (Utilities/VendorStrings
// holds an encoded table under other names): each accessor returns a marker made from its own name.
namespace a
{
    internal static class u
    {
        internal static string 낚() => "{낚}";
        internal static string 낟() => "{낟}";
        internal static string 날() => "{날}";
        internal static string 낣() => "{낣}";
        internal static string 낤() => "{낤}";
        internal static string 낦() => "{낦}";
        internal static string 남() => "{남}";
        internal static string 납() => "{납}";
        internal static string 낰() => "{낰}";
        internal static string 낷() => "{낷}";
        internal static string 낸() => "{낸}";
        internal static string 낺() => "{낺}";
        internal static string 낽() => "{낽}";
        internal static string 냂() => "{냂}";
        internal static string 냄() => "{냄}";
        internal static string 냆() => "{냆}";
        internal static string 냋() => "{냋}";
        internal static string 냎() => "{냎}";
        internal static string 냘() => "{냘}";
        internal static string 냚() => "{냚}";
        internal static string 냬() => "{냬}";
        internal static string 냭() => "{냭}";
        internal static string 냯() => "{냯}";
        internal static string 냵() => "{냵}";
        internal static string 냸() => "{냸}";
        internal static string 너() => "{너}";
    }
}
