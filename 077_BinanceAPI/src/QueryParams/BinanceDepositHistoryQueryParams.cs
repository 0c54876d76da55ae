/*
 * Optional filters for a history query: coin, status, time range and offset/limit paging. Any
 * property left null is dropped from the query, and BinanceWithdrawHistoryQueryParams reuses this
 * shape unchanged.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceDepositHistoryQueryParams : BinanceQueryParams
    {
        [AliasAs("coin")]
        public string Coin { get; set; }
        [AliasAs("status")]
        public string Status { get; set; }
        [AliasAs("startTime")]
        public long? StartTime { get; set; }
        [AliasAs("endTime")]
        public long? EndTime { get; set; }
        [AliasAs("offset")]
        public int? Offset { get; set; }
        [AliasAs("limit")]
        public int? Limit { get; set; }

    }
}
