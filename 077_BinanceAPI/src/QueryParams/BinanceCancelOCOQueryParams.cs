using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Cancels an OCO list by OrderListId or ListClientOrderId; whichever is left null is not sent.
    /// </summary>
    public class BinanceCancelOCOQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("orderListId")] public long? OrderListId { get; set; }
        [AliasAs("listClientOrderId")] public string ListClientOrderId { get; set; }
        [AliasAs("newClientOrderId")] public string NewClientOrderId { get; set; }
    }
}
