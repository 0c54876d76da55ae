/*
 * Maps this broker's category ids to symbol types and excludes its spot forex and crypto groups;
 * the display name falls back to BrokerName.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class TradersWayBroker : Broker
    {
        public override string BrokerName => "Traders Way";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() { "Forex (Spot)", "Cryptos" };
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                case 1:
                    return SymbolType.Stock;
                case <= 4:
                    return SymbolType.CFD;
                // Only 5 and 6 reach this arm, as lower ids are caught above; 7 is Forex and 8
                // upward is Index.
                case <= 6:
                    return SymbolType.Crypto;
                case 7:
                    return SymbolType.Forex;
                default:
                    return SymbolType.Index;
            }
        }
    }
}
