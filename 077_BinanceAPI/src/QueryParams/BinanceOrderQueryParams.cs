using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// Looks up one order on a symbol by orderId, origClientOrderId, strategy or algo id, with an
    /// optional isolated flag. Null entries are left out of the query.
    /// </summary>
    public class BinanceOrderQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")]
        public string Symbol { get; set; }

        [AliasAs("orderId")]
        public long? OrderId { get; set; }

        [AliasAs("isIsolated")]
        public bool? IsIsolated { get; set; }

        [AliasAs("origClientOrderId")]
        public string OrigClientOrderId { get; set; }

        [AliasAs("strategyId")]
        public long? StrategyId { get; set; }

        [AliasAs("algoId")]
        public long? AlgoId { get; set; }

        [AliasAs("clientAlgoId")]
        public string ClientAlgoId { get; set; }

        /// <summary>
        /// Has no AliasAs attribute, unlike the other properties.
        /// </summary>
        public string OrderType { get; set; }
    }
}
