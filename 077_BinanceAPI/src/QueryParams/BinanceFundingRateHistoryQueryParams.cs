/*
 * Funding-rate history query for one symbol, with an optional time range and limit added to the
 * inherited timestamp.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceFundingRateHistoryQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")]
        public string Symbol { get; set; }
        [AliasAs("startTime")]
        public long? StartTime { get; set; }
        [AliasAs("endTime")]
        public long? EndTime { get; set; }
        [AliasAs("limit")]
        public int? Limit { get; set; }
    }
}
