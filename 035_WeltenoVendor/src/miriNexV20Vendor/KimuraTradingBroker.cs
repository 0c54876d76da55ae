/*
 * Maps this broker's category ids to symbol types and excludes its spot forex, ETF and crypto
 * groups, with a display name set apart from the internal name.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class KimuraTradingBroker : Broker
    {
        public override string BrokerName => "kimuratrading";
        public override string DisplayBrokerName => "Kimura";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() {"Forex (Spot)", "ETFs", "Cryptos"};
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                 case 1:
                    return SymbolType.Stock;
                // Comes after the case 1 arm, so 0, 2, 3 and negative ids become CFD, while 4, 8,
                // 9 and ids above 10 fall through to Index.
                case <= 3:
                    return SymbolType.CFD;
                case 5:
                case 6:
                    return SymbolType.Crypto;
                case 7:
                    return SymbolType.Forex;
                case 10:
                    return SymbolType.ETF;
               default:
                    return SymbolType.Index;
            }
        }
    }
}
