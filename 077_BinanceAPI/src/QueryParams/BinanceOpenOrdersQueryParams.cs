using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Open-orders query with an optional symbol and isolated flag; null values are omitted.
    /// </summary>
    public class BinanceOpenOrdersQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")]
        public string Symbol { get; set; }
        [AliasAs("isIsolated")]
        public bool? IsIsolated { get; set; }
    }
}
