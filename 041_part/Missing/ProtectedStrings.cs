// The part's hidden-string table ProtectedStrings is absent. Its accessors return markers made from their own
// names; no text is decoded or guessed.
namespace HuobiGlobalVendor
{
    internal static class ProtectedStrings
    {
        internal static string TrustedExecutableName() => "{TrustedExecutableName}";
        internal static string PrimaryThumbprint() => "{PrimaryThumbprint}";
        internal static string SecondaryThumbprint() => "{SecondaryThumbprint}";
        internal static string TrustedNamePart1() => "{TrustedNamePart1}";
        internal static string TrustedNamePart2() => "{TrustedNamePart2}";
        internal static string TrustedNamePart3() => "{TrustedNamePart3}";
        internal static string TrustedNamePart4() => "{TrustedNamePart4}";
        internal static string SignatureSeparator() => "{SignatureSeparator}";
    }
}

// The part's hidden-string table a.az is absent too; the one accessor the joined composite uses (the derivatives
// account's id, as the part's AggregateVendor names it) returns a marker made from its name.
namespace a
{
    internal static class az
    {
        internal static string 냉() => "{냉}";
    }
}
