/*
 * Sets a symbol's margin type, passed through as the caller's string.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceChangeMarginTypeQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("marginType")] public string MarginType { get; set; }
    }
}
