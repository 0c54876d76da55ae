using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Sends a batch of orders as one string that the caller must prepare in advance.
    /// </summary>
    public class BinancePlaceMultipleOrdersQueryParams : BinanceQueryParams
    {
        [AliasAs("batchOrders")] public string BatchOrders { get; set; }
    }
}
