/*
 * Maps this broker's category ids to symbol types and excludes its spot forex and crypto CFD
 * groups.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class PurpleTradingBroker : Broker
    {
        public override string BrokerName => "purpletrading";
        public override string DisplayBrokerName => "Purple Trading";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() { "Forex (Spot)", "Crypto (CFDs)" };
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                case 1:
                    return SymbolType.Stock;
                // Follows the case 1 arm, so 0, 2, 3, 4 and negative ids become CFD; 5, 6 and 8
                // upward reach the default and become Index.
                case <= 4:
                    return SymbolType.CFD;
                case 7:
                    return SymbolType.Forex;
                default:
                    return SymbolType.Index;
            }
        }
    }
}
