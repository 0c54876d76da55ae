using BybitV5API.API.Models;
using System.Text.Json.Serialization;

namespace BybitV5API.API.Requests
{
    /// <summary>
    /// Symbol and order id are set by the constructor; the nullable fields left null are meant to
    /// stay unchanged.
    /// </summary>
    public class BybitModifyOrderRequest
    {
        public BybitModifyOrderRequest(BybitSymbol symbol, string orderId)
        {
            Symbol = symbol;
            OrderId = orderId;
        }

        public BybitSymbol Symbol { get; }

        /// <summary>
        /// Order From Response (Not LinkOrderId)
        /// One of orderId or orderLinkId is required, if both are passed, use orderId by default
        /// </summary>
        public string OrderId { get; set; }

        /// <summary>
        /// Order quantity after modification.
        /// Does not support modify functions other thanQtyUnit=UNIT_QUOTElimit when side=Bybid
        /// </summary>
        public double? Quantity { get; set; }

        /// <summary>
        /// Modify trigger price. Only works for conditional order
        /// Applies for stop orders only
        /// </summary>
        public double? TriggerPrice { get; set; }

        /// <summary>
        /// Modify price. Only works for limit orders
        /// Required for Limit orders
        /// </summary>
        public double? Price { get; set; }

        /// <summary>
        /// Stop loss price after modification
        /// </summary>
        public double? StopLoss { get; set; }

        /// <summary>
        /// The price type to trigger stop loss
        /// </summary>
        public BybitTpSlTriggerType? StopLossTriggerType { get; set; }

        /// <summary>
        /// Take profit price after modification
        /// </summary>
        public double? TakeProfit { get; set; }

        /// <summary>
        /// The price type to trigger take profit
        /// </summary>
        public BybitTpSlTriggerType? TakeProfitTriggerType { get; set; }

        /// <summary>
        /// The price type of trigger price
        /// </summary>
        public BybitTpSlTriggerType? TriggerPriceType { get; set; }
    }
}
