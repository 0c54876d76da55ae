// ReSharper disable InconsistentNaming
using System;

using Newtonsoft.Json;

// ReSharper disable once CheckNamespace
namespace HyperliquidVendor.Internal
{
    /// <summary>
    /// Price and size fields arrive as strings and are kept in their Formatted properties, and the
    /// matching double properties parse them on every read through NumberParser.ParseOrDefault with
    /// 0 as the default.
    /// </summary>
    internal class HyperliquidOpenOrder
    {
        [JsonProperty("coin")]
        public string SymbolName { get; set; }
        /// <summary>
        /// Status and Tif have no JsonProperty attribute, so Newtonsoft matches them to JSON keys
        /// by name without regard to case.
        /// </summary>
        public string Status { get; set; }
        [JsonProperty("isPositionTpsl")]
        public bool IsPositionTpsl { get; set; }
        [JsonProperty("isTrigger")]
        public bool IsTrigger { get; set; }
        [JsonProperty("limitPx")]
        public string FormattedLimitPx { get; set; }
        public double LimitPx => NumberParser.ParseOrDefault(FormattedLimitPx, 0d);
        [JsonProperty("oid")]
        public long Oid { get; set; }
        [JsonProperty("orderType")]
        public string OrderType { get; set; }
        public string Tif { get; set; }
        [JsonProperty("origSz")]
        public string FormattedOrigSz { get; set; }
        public double OrigSz => NumberParser.ParseOrDefault(FormattedOrigSz, 0d);
        [JsonProperty("reduceOnly")]
        public bool ReduceOnly { get; set; }
        [JsonProperty("side")]
        public string Side { get; set; }
        [JsonProperty("sz")]
        public string FormattedSz { get; set; }
        public double Sz => NumberParser.ParseOrDefault(FormattedSz, 0d);
        [JsonProperty("timestamp")]
        public long Timestamp { get; set; }
        /// <summary>
        /// Timestamp counts milliseconds since the Unix epoch and is converted to UTC, so a
        /// Timestamp of 1000 gives one second past the epoch.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timestamp).UtcDateTime;
        [JsonProperty("triggerCondition")]
        public string TriggerCondition { get; set; }
        [JsonProperty("triggerPx")]
        public string FormattedTriggerPx { get; set; }
        /// <summary>
        /// A null or empty trigger price returns 0 without calling the parser.
        /// </summary>
        public double TriggerPx => string.IsNullOrEmpty(FormattedTriggerPx) ? 0 : NumberParser.ParseOrDefault(FormattedTriggerPx, 0d);

        public HyperliquidOpenOrder()
        {
        }

        /// <summary>
        /// Copies identity, status, price and size from an order update, while OrderType, Tif and
        /// the trigger fields stay unset until Update with an open-orders entry fills them.
        /// </summary>
        public HyperliquidOpenOrder(Models.HyperliquidOrderUpdate o)
        {
            SymbolName = o.OrderInfo.SymbolName;
            Status = o.Status;
            FormattedLimitPx = o.OrderInfo.FormattedLimitPrice;
            Oid = o.OrderInfo.Id;
            FormattedOrigSz = o.OrderInfo.FormattedOriginSize;
            Side = o.OrderInfo.Side;
            FormattedSz = o.OrderInfo.FormattedSize;
            Timestamp = o.StatusTimestamp;
        }

        /// <summary>
        /// Oid is never changed here, and SymbolName is only filled while still empty, so a name
        /// already set is kept.
        /// </summary>
        public void Update(Models.HyperliquidOrderUpdate o)
        {
            Status = o.Status;
            FormattedLimitPx = o.OrderInfo.FormattedLimitPrice;
            FormattedOrigSz = o.OrderInfo.FormattedOriginSize;
            Side = o.OrderInfo.Side;
            FormattedSz = o.OrderInfo.FormattedSize;
            Timestamp = o.StatusTimestamp;
            if (string.IsNullOrEmpty(SymbolName))
            {
                SymbolName = o.OrderInfo.SymbolName;
            }
        }

        /// <summary>
        /// Sets only OrderType, Tif and the trigger price, leaving the fields set from order
        /// updates untouched, so the two Update overloads fill separate parts of the same order.
        /// </summary>
        public void Update(Models.HyperliquidOpenOrders.Order o)
        {
            OrderType = o.OrderType;
            Tif = o.TIF;
            FormattedTriggerPx = o.TriggerPx;
        }
    }
}
