/*
 * Maps this broker's category ids to symbol types, with 1 as Stock, other ids up to 4 as CFD, and
 * excludes its spot forex group.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class OctaFxBroker : Broker
    {
        public override string BrokerName => "octafx";
        public override string DisplayBrokerName => "OctaFX";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() {"Forex (Spot)"};
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                 case 1:
                    return SymbolType.Stock;
                case <= 4:
                    return SymbolType.CFD;
                // Every id above 4 becomes Crypto here, where the base mapping would give Index.
                default:
                    return SymbolType.Crypto;
            }
        }
    }
}
