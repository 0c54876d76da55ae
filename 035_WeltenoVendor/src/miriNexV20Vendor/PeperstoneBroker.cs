/*
 * Sets this broker's names, excluded groups and category mapping, with a separate display name.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    class PeperstoneBroker : Broker
    {
        public override string BrokerName => Consts.PEPERSTONE_BROKER_NAME;
        public override string DisplayBrokerName => "Pepperstone";
        public override IList<string> ExcludedGroups => new List<string>() { "Forex (Spot)", "Crypto Currency (Spot)", "Futures", };

        /// <summary>
        /// Order matters: 1 is Indexes, 2 to 4 and ids below 1 are Commodities, 5 is CFD, and 6
        /// upward is Crypto.
        /// </summary>
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId) => categoryId switch
        {
            1 => SymbolType.Indexes,
            <= 4 => SymbolType.Commodities,
            5 => SymbolType.CFD,
            _ => SymbolType.Crypto
        };
    }
}
