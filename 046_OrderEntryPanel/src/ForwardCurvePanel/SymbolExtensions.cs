/*
 * Extension helpers on Symbol that read the platform's AdditionalInfo. One computes a fair price
 * from a fair basis rate or a stored fair price; the other looks up the spot symbol by a stored id
 * on the same connection.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace ForwardCurvePanel
{
    public static class SymbolExtensions
    {
        public static double GetFairPrice(this Symbol symbol, Symbol spotSymbol, int daysToExpire)
        {
            // A rate entry takes precedence, so when it exists but the spot is null the result is
            // NaN even if a FairPrice entry is present.
            if (symbol != null && symbol.AdditionalInfo != null && symbol.AdditionalInfo.TryGetItem("FairBasisRate", out var fairBasisRateItem) && fairBasisRateItem.DataType == ComparingType.Double)
            {
                if (spotSymbol != null)
                {
                    // Compounds the rate simply over days / 365; for example, spot 100, rate 5 and
                    // 73 days give 100 + 100 * 0.05 * 0.2 = 101.
                    return spotSymbol.Last + spotSymbol.Last * (double)fairBasisRateItem.Value / 100d * (daysToExpire / 365d);
                }
                return double.NaN;
            }

            if (symbol != null && symbol.AdditionalInfo != null && symbol.AdditionalInfo.TryGetItem("FairPrice", out var fairPriceItem) && fairPriceItem.DataType == ComparingType.Double)
            {
                return (double)fairPriceItem.Value;
            }

            return double.NaN;
        }
        
        public static Symbol GetSpot(this Symbol symbol)
        {
            // The symbol must not be null, and the id must be stored as a string; otherwise the
            // result is null.
            if (symbol.AdditionalInfo != null && symbol.AdditionalInfo.TryGetItem("spotSymbolId", out var spotSymbolIdItem) && spotSymbolIdItem.Value is string id)
            {
                return Core.Instance.GetSymbol(new GetSymbolRequestParameters
                {
                    SymbolId = id
                }, symbol.ConnectionId);
            }

            return null;
        }
    }
}
