/*
 * Sets this broker's name, excluded groups and the widest category mapping among these broker
 * classes.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    class TeldalioBroker : Broker
    {
        public override IList<string> ExcludedGroups => new List<string>() { Consts.FOREX_CATEGORY, Consts.CRYPTO_CURRENCY_CATEGORY, };
        public override string BrokerName => Consts.TELDALIO_BROKER_NAME;

        public override SymbolType GetSymbolTypeByCategotyID(long categoryId)
        {
            // Case order settles overlaps: 1 is tested before <= 4, and 11 is reached only after
            // <= 10 fails. For example, 9 matches <= 10 and becomes ETF. Ids of 12 or more fall to
            // CFD, and ids of 0 or below become Commodities.
            switch (categoryId)
            {
                // Indices type
                case 1:
                    return SymbolType.Indexes;
                // Commodity type
                case <= 4:
                    return SymbolType.Commodities;
                // Stocks type
                case <= 7:
                    return SymbolType.Equities;
                // ETF type
                case <= 10:
                    return SymbolType.ETF;
                // Crypto type
                case 11:
                    return SymbolType.Crypto;
                default:
                    return SymbolType.CFD;
            }
        }
    }
}
