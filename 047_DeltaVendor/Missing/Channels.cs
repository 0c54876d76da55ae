namespace Delta.API;

/// <summary>
/// The stream channels ("type" of the exchange's stream messages) the adapters dispatch on, as the part's
/// DeltaStreamChannels lists them; a full order-book snapshot comes on l2_orderbook, its updates on l2_updates.
/// </summary>
internal static class Channels
{
    internal const string Trade = 냶.DeltaStreamChannels.AllTrades;
    internal const string Ticker = 냶.DeltaStreamChannels.Ticker;
    internal const string MarkPrice = 냶.DeltaStreamChannels.MarkPrice;
    internal const string BidAsk = 냶.DeltaStreamChannels.L1Orderbook;
    internal const string OrderbookSnapshot = "l2_orderbook";
    internal const string OrderbookUpdate = 냶.DeltaStreamChannels.L2Updates;
    internal const string Orders = 냶.DeltaStreamChannels.Orders;
    internal const string Positions = 냶.DeltaStreamChannels.Positions;
    internal const string Margins = 냶.DeltaStreamChannels.Margins;
    internal const string WalletBalances = "wallet_balances";
}
