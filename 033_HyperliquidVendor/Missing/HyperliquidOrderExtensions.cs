using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace HyperliquidVendor.API.WS
{
    /// <summary>
    /// The order types' "Reduce Only" checkbox (Orders/PerpOrderTypes.cs); HyperliquidTradingVendor reads it back when placing. A copy of the class in
    /// the left-out HyperliquidPublicSocketClient.cs, which can't come in: its public socket client stands on about twenty absent types
    /// (HyperliquidRestResponse&lt;T&gt;, HyperliquidExchangeInfo, SymbolSubscriptionsInfo, HyperliquidRequestWeightLimiter,
    /// HyperliquidPerpSymbolProvider, the trade, book, candle and history models, nine request/response types, a
    /// Constants class; namespaces Misc, Misc.Utils, BusinessEntities) and about forty of their members.
    /// </summary>
    internal static class HyperliquidOrderExtensions
    {
        internal const string ReduceOnlyLabel = "Reduce Only";

        internal static IList<SettingItem> CreateReduceOnlySetting()
        {
            return new List<SettingItem>()
            {
                new SettingItemBoolean(ReduceOnlyLabel, false)
            };
        }
    }
}
