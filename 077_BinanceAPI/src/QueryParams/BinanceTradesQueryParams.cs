/*
 * Trade query by symbol, limit and starting id, with no timestamp because it has no base class.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceTradesQueryParams
    {
        [AliasAs("symbol")]
        public string Symbol { get; set; }
        [AliasAs("limit")]
        public int? Limit { get; set; }

        [AliasAs("fromId")]
        public long? FromId { get; set; }
    }
}
