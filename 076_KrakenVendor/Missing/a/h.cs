// The part's hidden string table accessor a.h (its data is not in the repository). Nothing is decoded: each accessor
// returns a marker made from its own name.
namespace a
{
    internal static class h
    {
        internal static string 낒() => "{낒}";
        internal static string 낢() => "{낢}";
        internal static string 낭() => "{낭}";
        internal static string 낶() => "{낶}";
        internal static string 낿() => "{낿}";
        internal static string 냶() => "{냶}";
        internal static string 넌() => "{넌}";
        internal static string 낚() => "{낚}";
        internal static string 낟() => "{낟}";
        internal static string 날() => "{날}";
        internal static string 낦() => "{낦}";
        internal static string 남() => "{남}";
        internal static string 낸() => "{낸}";
        internal static string 낺() => "{낺}";
        internal static string 낽() => "{낽}";
        internal static string 냆() => "{냆}";
        internal static string 냐() => "{냐}";
        internal static string 냘() => "{냘}";
        internal static string 냵() => "{냵}";
        internal static string 냸() => "{냸}";
    }
}
