#nullable disable

namespace HyperliquidVendor.Models;

using Newtonsoft.Json;

/// <summary>
/// Info about open orders for a given user
/// </summary>
internal class HyperliquidOpenOrders
{
    /// <summary>
    /// DEX of positions
    /// </summary>
    [JsonProperty("dex")]
    public string Dex { get; set; }

    /// <summary>
    /// Address of subscribed user
    /// </summary>
    [JsonProperty("user")]
    public string User { get; set; }

    /// <summary>
    /// Orders
    /// </summary>
    [JsonProperty("orders")]
    public Order[] Orders { get; set; }
    
    /// <summary>
    /// The individual order
    /// </summary>
    public class Order
    {
        
        /// <summary>
        /// The symbol name of the order.
        /// </summary>
        [JsonProperty("coin")]
        public string Coin { get; set; }
        
        /// <summary>
        /// 'A' for Ask, 'B' for Bid.
        /// </summary>
        [JsonProperty("side")]
        public string Side { get; set; }
        
        /// <summary>
        /// The limit price for the order, represented in a string.
        /// </summary>
        [JsonProperty("limitPx")]
        public string LimitPx { get; set; }
        
        /// <summary>
        /// The order size, represented in a string.
        /// </summary>
        [JsonProperty("sz")]
        public string SZ { get; set; }
        
        /// <summary>
        /// The order identifier.
        /// </summary>
        [JsonProperty("oid")]
        public long Oid { get; set; }
        
        /// <summary>
        /// The millisecond timestamp for when the order was placed.
        /// </summary>
        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }
        
        /// <summary>
        /// For trigger orders, the criteria for the order trigger.
        /// </summary>
        [JsonProperty("triggerCondition")]
        public string TriggerCondition { get; set; }
        
        /// <summary>
        /// True if the order is a trigger order (stop-loss or take-profit).
        /// </summary>
        [JsonProperty("isTrigger")]
        public bool IsTrigger { get; set; }
        
        /// <summary>
        /// For trigger orders, the trigger price. 
        /// </summary>
        [JsonProperty("triggerPx")]
        public string TriggerPx { get; set; }
        
        /// <summary>
        /// Child TP/SL associated with position 
        /// </summary>
        [JsonProperty("children")]
        public object[] Children { get; set; }
        
        /// <summary>
        /// True if a position TPSL.
        /// </summary>
        [JsonProperty("isPositionTpsl")]
        public bool IsPositionTpsl { get; set; }
        
        /// <summary>
        /// Whether the order is an optional reduce-only order.
        /// </summary>
        [JsonProperty("reduceOnly")]
        public bool ReduceOnly { get; set; }
        
        /// <summary>
        /// The order type, e.g. Limit, Stop Market, Stop Limit.
        /// </summary>
        [JsonProperty("orderType")]
        public string OrderType { get; set; }
        
        /// <summary>
        /// The original order size, represented in a string.
        /// </summary>
        [JsonProperty("origSz")]
        public string OrigSz { get; set; }
        
        /// <summary>
        /// Time-in-force.
        /// </summary>
        [JsonProperty("tif")]
        public string TIF { get; set; }
        
        /// <summary>
        /// The identifier given to the order by the client that submitted it.
        /// </summary>
        [JsonProperty("cloid")]
        public object Cloid { get; set; }
    }
}
