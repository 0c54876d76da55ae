/*
 * Income history query carrying only an optional time range and limit besides the timestamp.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceIncomeHistoryQueryParams : BinanceQueryParams
    {
        [AliasAs("startTime")]
        public long? StartTime { get; set; }
        [AliasAs("endTime")]
        public long? EndTime { get; set; }
        [AliasAs("limit")]
        public int? Limit { get; set; }
    }
}
