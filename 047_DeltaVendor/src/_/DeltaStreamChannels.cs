/*
 * Holds the stream channel names as string constants; the v2/ prefix on three of them is part of
 * the constant, so callers use these values verbatim.
 */
namespace 냶
{
    internal class DeltaStreamChannels
    {
        internal const string L1Orderbook = "l1_orderbook";
        internal const string AllTrades = "all_trades";
        internal const string MarkPrice = "mark_price";
        internal const string L2Updates = "l2_updates";
        internal const string SpotPrice = "v2/spot_price";
        internal const string Ticker = "v2/ticker";

        internal const string Orders = "orders";
        internal const string Positions = "positions";
        internal const string UserTrades = "v2/user_trades";
        internal const string Margins = "margins";
    }
}
