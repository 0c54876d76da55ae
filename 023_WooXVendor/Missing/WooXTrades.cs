using System;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace WooXVendor
{
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXSide
    {
        [EnumMember(Value = "BUY")]
        BUY,
        [EnumMember(Value = "SELL")]
        SELL
    }

    /// <summary>A row with a time; WooXConnector.LoadPagesInRange keeps the rows inside the asked range by it.</summary>
    internal abstract class WooXTimedItem
    {
        public abstract DateTime Time { get; }
    }

    /// <summary>A market trade of the trades history and recent trades (WooXConnector.GetHistoryTrades/GetRecentTrades).</summary>
    internal class WooXHistoryTrade : WooXTimedItem
    {
        [JsonProperty("symbol")]
        public string Symbol { get; set; }

        [JsonProperty("side")]
        public WooXSide? Side { get; set; }

        [JsonProperty("executed_price")]
        public double? Price { get; set; }

        [JsonProperty("executed_quantity")]
        public double? Quantity { get; set; }

        [JsonProperty("executed_timestamp")]
        public long? Timestamp { get; set; }

        public override DateTime Time => TimeConverter.FromTimestamp(Timestamp);
    }

    /// <summary>A trade of the public trade stream (WooXConnector.TradeReceived).</summary>
    internal class WooXTradeUpdate
    {
        [JsonProperty("symbol")]
        public string Symbol { get; set; }

        [JsonProperty("price")]
        public double? Price { get; set; }

        [JsonProperty("size")]
        public double? Size { get; set; }

        [JsonProperty("side")]
        public WooXSide? Side { get; set; }

        [JsonProperty("ts")]
        public long? Timestamp { get; set; }

        public DateTime Time => TimeConverter.FromTimestamp(Timestamp);
    }
}
