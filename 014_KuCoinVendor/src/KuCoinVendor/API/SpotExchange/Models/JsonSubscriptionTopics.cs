/*
 * Collects the spot subscription topic names for trades, tickers, order-book snapshots and level-2
 * updates as string constants.
 */
namespace KuCoinVendor.API.SpotExchange.Models
{
    internal class JsonSubscriptionTopics
    {
        internal const string SPOT_TRADES = "trade.l3match";
        internal const string SPOT_TICKERS = "trade.ticker";
        internal const string SPOT_SNAPSHOT = "trade.snapshot";
        internal const string SPOT_UPDATES = "trade.l2update";
    }
}
