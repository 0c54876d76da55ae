/*
 * Maps this broker's category ids to symbol types; with no DisplayBrokerName override, the display
 * name falls back to BrokerName.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class TopFXBroker : Broker
    {
        public override string BrokerName => "TopFX";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() { "Forex", "Cryptocurrencies" };
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                case 1:
                    return SymbolType.Stock;
                case <= 3:
                // Because 10 is matched in this arm before the <= 11 arm below, 10 is CFD and not
                // ETF.
                case 10:
                    return SymbolType.CFD;
                // Only 4 to 7 reach this arm, since 1 to 3 and anything lower are taken above.
                case <= 7:
                    return SymbolType.Crypto;
                // After the arms above, only 8, 9 and 11 land here as ETF.
                case <= 11:
                    return SymbolType.ETF;
                case 12:
                    return SymbolType.Forex;
                default:
                    return SymbolType.Index;
            }
        }
    }
}
