// The part's hidden string table (`using Strings = a.n`) is not in the repository. Only the accessors the compiled
// files call are here; each returns a marker made from its own name, never a text.
namespace a
{
    internal static class n
    {
        internal static string 냪() => "{냪}";
        internal static string 냟() => "{냟}";
        internal static string 넑() => "{넑}";
        internal static string 낵() => "{낵}";
        internal static string 났() => "{났}";
        internal static string 낲() => "{낲}";
        internal static string 낡() => "{낡}";
        internal static string 넎() => "{넎}";
        internal static string 냤() => "{냤}";
        internal static string 냡() => "{냡}";
        internal static string 낙() => "{낙}";
        internal static string 낗() => "{낗}";
        internal static string 냕() => "{냕}";
        internal static string 냀() => "{냀}";
        internal static string 냞() => "{냞}";
        internal static string 냼() => "{냼}";
        internal static string 넄() => "{넄}";
        internal static string 냮() => "{냮}";
        internal static string 냴() => "{냴}";
        internal static string 냖() => "{냖}";
        internal static string 냄() => "{냄}";
        internal static string 낚() => "{낚}";
        internal static string 날() => "{날}";
        internal static string 낦() => "{낦}";
        internal static string 남() => "{남}";
        internal static string 낸() => "{낸}";
        internal static string 낺() => "{낺}";
        internal static string 낽() => "{낽}";
        internal static string 냇() => "{냇}";
        internal static string 냚() => "{냚}";
        internal static string 냧() => "{냧}";
        internal static string 냵() => "{냵}";
        internal static string 냸() => "{냸}";
        internal static string 넁() => "{넁}";
        internal static string 넏() => "{넏}";
        internal static string 낕() => "{낕}";
        internal static string 낢() => "{낢}";
        internal static string 낶() => "{낶}";
        internal static string 낾() => "{낾}";
        internal static string 낓() => "{낓}";
        internal static string 낻() => "{낻}";
        internal static string 낒낚() => "{낒낚}";
    }
}
