/*
 * Adds an optional orderId filter to the inherited symbol, fromId, time-range and limit
 * parameters.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceAccountTradesQueryParams : BinanceOrdersQueryParams
    {
        [AliasAs("orderId")] public long? OrderId { get; set; }
    }
}
