/*
 * Maps this broker's category ids to symbol types and excludes two spot groups. For example, 1
 * gives Indexes, 10 gives Crypto, and any other id, including 0 or a negative id, falls to
 * Commodities.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    class FxProBroker : Broker
    {
        public override string BrokerName => Consts.FXPRO_BROKER_NAME;
        public override IList<string> ExcludedGroups => new List<string>() { "Forex (Spot)", "Cryptos (Spot)" };

        public override SymbolType GetSymbolTypeByCategotyID(long categoryId) => categoryId switch
        {
            1 => SymbolType.Indexes,
            10 => SymbolType.Crypto,
            _ => SymbolType.Commodities,
        };
    }
}
