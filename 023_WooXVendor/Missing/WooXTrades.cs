// A trade of the public trade stream (WooXConnector.TradeReceived) is the part's WooXMarketTrade; the stream adapter
// fills its time from the message's.
global using WooXTradeUpdate = WooXVendor.Models.Private.WooXMarketTrade;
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
}

namespace WooXVendor.Models.Private
{
    /// <summary>What the part's stream models of one symbol (WooXMarketTrade) stand on: the symbol.</summary>
    internal abstract class WooXSymbolMessage
    {
        [JsonProperty("symbol")]
        public string Symbol { get; set; }
    }
}
