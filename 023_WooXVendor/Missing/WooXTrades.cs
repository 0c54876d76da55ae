// A trade of the public trade stream (WooXConnector.TradeReceived) is the part's WooXMarketTrade; the stream adapter
// fills its time from the message's.
global using WooXTradeUpdate = WooXVendor.Models.Private.WooXMarketTrade;
// A market trade of the trades history (WooXConnector.GetHistoryTrades/GetRecentTrades) is the part's WooXUserTrade
// (symbol, side, executed price, quantity and timestamp, the market trades' keys).
global using WooXHistoryTrade = WooXVendor.Models.Private.WooXUserTrade;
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
    internal interface WooXTimedItem
    {
        DateTime? Time { get; }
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

    /// <summary>A trade row (WooXUserTrade): price, quantity, side and time.</summary>
    internal interface IWooXTrade : WooXTimedItem
    {
        double? Price { get; }
        double? Qty { get; }
        WooXSide? Side { get; }
    }
}
