namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// The keys of the push socket's book snapshot ("i": the pair and its book, asks then bids) that the part's
    /// OrderBookSnapshotConverter reads.
    /// </summary>
    internal partial class OrderBookSnapshotConverter
    {
        private const string SymbolKey = "currencyPair";
        private const string OrderBookKey = "orderBook";
    }

    /// <summary>
    /// The states of the part's AccurateTimer: created or stopped, and running.
    /// </summary>
    internal enum AccurateTimerState
    {
        Inited,
        Started,
    }
}
