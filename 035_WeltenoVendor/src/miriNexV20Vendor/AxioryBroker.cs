/*
 * Maps this broker's numeric category ids to platform symbol types and names the symbol groups to
 * leave out, overriding the defaults in Broker.
 */
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class AxioryBroker : Broker
    {
        public override string BrokerName => "axiory";
        public override string DisplayBrokerName => "Axiory";
        public override System.Collections.Generic.IList<string> ExcludedGroups
         => new System.Collections.Generic.List<string>() {"Forex (Spot)"};
        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            switch (categoryId)
            {
                 case 1:
                    return SymbolType.Stock;
                // Only reached when the id is not 1, so 0, 2, 3, 4 and negative ids all become
                // CFD; 5 and above fall to Index.
                case <= 4:
                    return SymbolType.CFD;
                default:
                    return SymbolType.Index;
            }
        }
    }
}
