/*
 * Maps this broker's category ids to symbol types through an explicit table and excludes its
 * forex, crypto and futures groups by name.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class FondexBroker : Broker
    {
        public override string BrokerName => "fondex";
        public override string DisplayBrokerName => "Fondex";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() { "Forex", "Cryptocurrencies", "Futures" };
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                case 7:
                    return SymbolType.Stock;
                case 8:
                case 14:
                    return SymbolType.ETF;
                case 10:
                case 11:
                case 13:
                    return SymbolType.CFD;
                case 15:
                case 16: 
                    return SymbolType.Crypto;
                default:
                    // Any id not listed, such as 9 or 12, goes to the base mapping and so becomes
                    // Index.
                    return base.GetSymbolTypeByCategotyID(categoryId);
            }
        }
    }
}
