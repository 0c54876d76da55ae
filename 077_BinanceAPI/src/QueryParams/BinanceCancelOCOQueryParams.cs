using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Cancels an OCO list by OrderListId or ListClientOrderId; OrderListId is non-nullable and is
    /// always sent, even as 0.
    /// </summary>
    public class BinanceCancelOCOQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("orderListId")] public long OrderListId { get; set; }
        [AliasAs("listClientOrderId")] public string ListClientOrderId { get; set; }
        [AliasAs("newClientOrderId")] public string NewClientOrderId { get; set; }
    }
}
