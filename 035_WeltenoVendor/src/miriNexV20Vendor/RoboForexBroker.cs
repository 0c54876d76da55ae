/*
 * Sets this broker's names, excluded groups and category mapping, with a separate display name.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    class RoboForexBroker : Broker
    {
        public override string BrokerName => Consts.ROBOFOREX_BROKER_NAME;
        public override string DisplayBrokerName => "RoboForex";
        public override IList<string> ExcludedGroups => new List<string>() { Consts.FOREX_CATEGORY, "iShares ETF" };

        /// <summary>
        /// Checked top down: 1 is Indexes, 2 to 4 and anything under 1 are Commodities, 5 to 7 are
        /// Equities, and 8 upward is ETF. For example, 6 fails &lt;= 4 and lands on Equities.
        /// </summary>
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId) => categoryId switch
        {
            1 => SymbolType.Indexes,
            <= 4 => SymbolType.Commodities,
            <= 7 => SymbolType.Equities,
            _ => SymbolType.ETF
        };
    }
}
