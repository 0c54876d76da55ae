/*
 * Rebate-info query whose agent code, broker id and type are all optional and omitted when null.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceUserRebatesInfoQueryParams : BinanceQueryParams
    {
        [AliasAs("apiAgentCode")]
        public string? ApiAgentCode { get; set; }
        [AliasAs("brokerId")]
        public string? BrokerId { get; set; }
        [AliasAs("type")]
        public int? Type { get; set; }
    }
}
