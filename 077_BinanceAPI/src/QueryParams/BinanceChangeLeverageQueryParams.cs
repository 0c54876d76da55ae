/*
 * Sets a symbol's leverage; Leverage is a plain int, so it is always sent.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceChangeLeverageQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("leverage")] public int Leverage { get; set; }
    }
}
