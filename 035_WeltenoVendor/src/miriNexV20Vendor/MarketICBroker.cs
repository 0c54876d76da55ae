/*
 * Sets this broker's name, excluded groups and category mapping.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    class MarketICBroker : Broker
    {
        public override string BrokerName => Consts.IC_MARKET_BROKER_NAME;
        public override IList<string> ExcludedGroups => new List<string>() { Consts.FOREX_CATEGORY, "Cryptocurrencies" };

        /// <summary>
        /// Arms are tried in order, so 1 is Indexes before &lt;= 4 catches 2 to 4 and any id below
        /// 1. Then 8 is Crypto, and 5 to 7 and 9 upward are CFD.
        /// </summary>
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId) => categoryId switch
        {
            1 => SymbolType.Indexes,
            <= 4 => SymbolType.Commodities,
            8 => SymbolType.Crypto,
            _ => SymbolType.CFD,
        };
    }
}
