/*
 * Open-interest history query selected by symbol or by pair and contract type, plus period, limit
 * and time range. It does not derive from BinanceQueryParams, so it sends no timestamp or
 * recvWindow.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceOpenInterestHistoryQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("pair")] public string Pair { get; set; }
        [AliasAs("contractType")] public string ContractType{ get; set; }
        [AliasAs("period")] public string Period { get; set; }
        [AliasAs("limit")] public int? Limit { get; set; }
        [AliasAs("startTime")] public long? StartTime { get; set; }
        [AliasAs("endTime")] public long? EndTime { get; set; }
    }
}
