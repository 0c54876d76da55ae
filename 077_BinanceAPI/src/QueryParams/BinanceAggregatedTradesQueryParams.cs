/*
 * Adds an optional start and end time to the trades query; like its base, it sends no timestamp or
 * recvWindow.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceAggregatedTradesQueryParams : BinanceTradesQueryParams
    {
        [AliasAs("startTime")] public long? StartTime { get; set; }
        [AliasAs("endTime")] public long? EndTime { get; set; }
    }
}
