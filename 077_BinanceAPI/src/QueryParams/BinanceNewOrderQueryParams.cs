/*
 * Describes one new order. The same keys are produced whether the object is sent as Refit query
 * parameters or serialized through its data contract. Every property is a string or a nullable
 * value, so a fresh instance carries only the inherited timestamp and recvWindow until the caller
 * fills in the fields that the order type needs.
 */
using System.Runtime.Serialization;
using Refit;

namespace BinanceAPI.QueryParams
{
    /// <summary>
    /// The DataMember names mirror the AliasAs names one for one; a new property needs both
    /// attributes, or the two forms diverge.
    /// </summary>
    [DataContract]
    public class BinanceNewOrderQueryParams : BinanceQueryParams
    {
        [AliasAs("algoType")]
        [DataMember(Name = "algoType")]
        public string AlgoType { get; set; }
        [AliasAs("symbol")]
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
        [AliasAs("side")]
        [DataMember(Name = "side")]
        public string Side { get; set; }
        [AliasAs("positionSide")]
        [DataMember(Name = "positionSide")]
        public string PositionSide { get; set; }
        [AliasAs("type")]
        [DataMember(Name = "type")]

        public string OrderType { get; set; }
        [AliasAs("timeInForce")]
        [DataMember(Name = "timeInForce")]
        public string TimeInForce { get; set; }
        /// <summary>
        /// Quantity and QuoteQuantity map to separate keys, and nothing here prevents setting both.
        /// </summary>
        [AliasAs("quantity")]
        [DataMember(Name = "quantity")]
        public decimal? Quantity { get; set; }
        [AliasAs("quoteOrderQty")]
        [DataMember(Name = "quoteOrderQty")]
        public decimal? QuoteQuantity { get; set; }
        [AliasAs("price")]
        [DataMember(Name = "price")]
        public decimal? Price { get; set; }
        [AliasAs("newClientOrderId")]
        [DataMember(Name = "newClientOrderId")]
        public string NewClientOrderId { get; set; }
        [AliasAs("clientAlgoId")]
        [DataMember(Name = "clientAlgoId")]
        public string ClientAlgoId { get; set; }
        [AliasAs("newClientStrategyId")]
        [DataMember(Name = "newClientStrategyId")]
        public string NewClientStrategyId { get; set; }
        /// <summary>
        /// StopPrice and TriggerPrice are distinct keys, and which one applies depends on the
        /// endpoint that receives the object.
        /// </summary>
        [AliasAs("stopPrice")]
        [DataMember(Name = "stopPrice")]
        public decimal? StopPrice { get; set; }
        [AliasAs("triggerPrice")]
        [DataMember(Name = "triggerPrice")]
        public decimal? TriggerPrice { get; set; }
        [AliasAs("icebergQty")]
        [DataMember(Name = "icebergQty")]
        public decimal? IcebergQuantity { get; set; }
        [AliasAs("newOrderRespType")]
        [DataMember(Name = "newOrderRespType")]
        public string ResponseType { get; set; }
        [AliasAs("reduceOnly")]
        [DataMember(Name = "reduceOnly")]
        public bool? ReduceOnly { get; set; }
        [AliasAs("closePosition")]
        [DataMember(Name = "closePosition")]
        public bool? ClosePosition { get; set; } 
        /// <summary>
        /// ActivationPrice and ActivatePrice are separate wire keys that stay independent; setting
        /// one does not fill the other.
        /// </summary>
        [AliasAs("activationPrice")]
        [DataMember(Name = "activationPrice")]
        public decimal? ActivationPrice { get; set; }
        [AliasAs("activatePrice")]
        [DataMember(Name = "activatePrice")]
        public decimal? ActivatePrice { get; set; }
        [AliasAs("callbackRate")]
        [DataMember(Name = "callbackRate")]
        public decimal? CallbackRate { get; set; }
        [AliasAs("workingType")]
        [DataMember(Name = "workingType")]
        // MARK_PRICE, CONTRACT_PRICE
        public string WorkingType { get; set; }

        [AliasAs("sideEffectType")]
        [DataMember(Name = "sideEffectType")]
        public string SideEffectType { get; set; }
        [AliasAs("isIsolated")]
        [DataMember(Name = "isIsolated")]
        public bool? IsIsolated { get; set; }
        /// <summary>
        /// TrailingDelta is sent as a whole number, not a decimal.
        /// </summary>
        [AliasAs("trailingDelta")]
        [DataMember(Name = "trailingDelta")]
        public long? TrailingDelta { get; set; }

        [AliasAs("strategyType")]
        [DataMember(Name = "strategyType")]
        public string StrategyType { get; set; }

		/// <summary>
		/// GoodTillDate is sent as a raw number and is not converted here.
		/// </summary>
		[AliasAs("goodTillDate")] 
        [DataMember(Name = "goodTillDate")]
		public long? GoodTillDate { get; set; }
		
    }
}
