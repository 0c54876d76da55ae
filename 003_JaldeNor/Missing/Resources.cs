// The part's hidden resource accessor Properties.Resources (its data is not in the repository), read by the Integrity
// classes. Nothing is decoded: each accessor returns a marker made from its own name.
namespace Properties
{
    internal static class Resources
    {
        internal static string 낒() => "{낒}";
        internal static string 낣() => "{낣}";
        internal static string 낭() => "{낭}";
        internal static string 낰() => "{낰}";
        internal static string 낿() => "{낿}";
        internal static string 냎() => "{냎}";
        internal static string 냢() => "{냢}";
        internal static string 냶() => "{냶}";
        internal static string 넌() => "{넌}";
        internal static string 널() => "{널}";
    }
}
