/*
 * Keeps private topic paths as constants, so code that builds or matches a topic shares one
 * spelling of each path.
 */
namespace KuCoinVendor.Api
{
    internal class PrivateTopics
    {
        internal const string Wallet = "/contractAccount/wallet";

        internal const string Position = "/contract/position";

        internal const string AdvancedOrders = "/contractMarket/advancedOrders";

        internal const string TradeOrders = "/contractMarket/tradeOrders";
    }
}
