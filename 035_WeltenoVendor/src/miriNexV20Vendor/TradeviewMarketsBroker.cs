/*
 * Maps this broker's category ids to symbol types and excludes its spot forex and spot crypto
 * groups.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class TradeviewMarketsBroker : Broker
    {
        public override string BrokerName => "tradeviewmarkets";
        public override string DisplayBrokerName => "Tradeview Markets";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() {"Forex (Spot)", "Crypto (Spot)"};
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                 case 1:
                    return SymbolType.Stock;
                case <= 4:
                    return SymbolType.CFD;
                case <= 6:
                    return SymbolType.Crypto;
                // Any id from 7 upward becomes Forex, where the base mapping would give Index.
                default:
                    return SymbolType.Forex;
            }
        }
    }
}
