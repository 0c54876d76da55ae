// The part's hidden-string accessor (a.ai.*): its table is not in the repository and is not decoded here. Each
// accessor the compiled files call returns a marker made from its own name.
internal static class a
{
    internal static class ai
    {
        /// <summary>The suffix PositionData.GetPositionId appends to a contract's symbol.</summary>
        internal static string 냈() => "{냈}";

        /// <summary>The change reason PositionChangeEvent.IsPositionChanged compares with.</summary>
        internal static string 낒낙() => "{낒낙}";

        /// <summary>The change reason PositionChangeEvent.IsMarkPriceChanged compares with.</summary>
        internal static string 낒낗() => "{낒낗}";

        /// <summary>The assets DerivativeBalance.Update asks cross rates to (for its TotalInBTC, then TotalInUSD).</summary>
        internal static string 낒냡() => "{낒냡}";
        internal static string 냧() => "{냧}";
        internal static string 냫() => "{냫}";

        /// <summary>The log lines of the funding watcher (a pass starts, ends) and of a failed funding pass.</summary>
        internal static string 냮() => "{냮}";
        internal static string 냴() => "{냴}";
        internal static string 냖() => "{냖}";
    }
}
