// Hidden-string accessor the part calls and nothing holds: each member returns a marker made from its own name (no text is decoded).
namespace Resources;

internal static class StringTable
{
    internal static string AggregationNotSupported() => "{AggregationNotSupported}";
    internal static string AlternateSignerFileName1() => "{AlternateSignerFileName1}";
    internal static string AlternateSignerFileName2() => "{AlternateSignerFileName2}";
    internal static string AlternateSignerFileName3() => "{AlternateSignerFileName3}";
    internal static string AlternateSignerFileName4() => "{AlternateSignerFileName4}";
    internal static string HistoryAggregationNotSupported() => "{HistoryAggregationNotSupported}";
    internal static string HistoryHolderParameter() => "{HistoryHolderParameter}";
    internal static string HistoryParameter() => "{HistoryParameter}";
    internal static string LibraryFileName() => "{LibraryFileName}";
    internal static string PrimaryThumbprint() => "{PrimaryThumbprint}";
    internal static string SecondaryThumbprint() => "{SecondaryThumbprint}";
    internal static string TicksCountMismatch() => "{TicksCountMismatch}";
}
