/*
 * Maps this broker's category ids to symbol types with an if chain instead of a switch and
 * excludes its spot forex group.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class ScandinavianMarketsBroker : Broker
    {
        public override string BrokerName => "scm";
        public override string DisplayBrokerName => "Scandinavian Capital Markets";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() {"Forex (Spot)"};
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            if (categoryId == 1)
                return SymbolType.Stock;

            // The lower bound keeps 0 and negative ids out of CFD, unlike the switch-based mappers
            // where case <= 4 catches them.
            if (categoryId >= 2 && categoryId <= 4)
                return SymbolType.CFD;

            if (categoryId == 5 || categoryId == 6)
                return SymbolType.Crypto;

            // Covers 0, negative ids and 7 upward, which the base maps to Index.
            return base.GetSymbolTypeByCategotyID(categoryId);
        }
    }
}
