using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Common order-list filters: symbol, starting id, time range and limit. The account-trades
    /// query builds on these.
    /// </summary>
    public class BinanceOrdersQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }

        [AliasAs("fromId")] public long? FromId { get; set; }

        [AliasAs("startTime")] public long? StartTime { get; set; }

        [AliasAs("endTime")] public long? EndTime { get; set; }

        [AliasAs("limit")] public int? Limit { get; set; }
    }
}
