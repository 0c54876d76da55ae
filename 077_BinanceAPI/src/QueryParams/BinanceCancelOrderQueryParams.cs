/*
 * Identifies one order to cancel on a symbol, by orderId or by origClientOrderId. Optional
 * strategy, algo, isolated and new client ids are left out of the query while null.
 */
using Refit;

namespace BinanceAPI.QueryParams
{
    public class BinanceCancelOrderQueryParams : BinanceQueryParams
    {
        [AliasAs("symbol")] public string Symbol { get; set; }
        [AliasAs("isIsolated")] public bool? IsIsolated { get; set; }

		// orderId or origClientOrderId
		[AliasAs("orderId")] public long? OrderId { get; set; }	
        [AliasAs("strategyId")] public long? StrategyId { get; set; }
        [AliasAs("algoid")] public long? AlgoId { get; set; }

		[AliasAs("origClientOrderId")] public string OriginClientOrderId { get; set; }
		[AliasAs("newClientOrderId")] public string NewClientOrderId { get; set; }

        /// <summary>
        /// Has no AliasAs attribute, unlike every other property here.
        /// </summary>
        public string OrderType { get; set; }
    }
}
