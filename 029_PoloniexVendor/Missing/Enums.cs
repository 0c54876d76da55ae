using System.ComponentModel;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace PoloniexVendor
{
    /// <summary>
    /// Category of an account trade ("category" of the private trade history).
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum PoloniexTradeCategory
    {
        [EnumMember(Value = "exchange"), Description("Exchange")]
        Exchange,
        [EnumMember(Value = "marginTrade"), Description("Margin trade")]
        MarginTrade,
        [EnumMember(Value = "settlement"), Description("Settlement")]
        Settlement,
        [EnumMember(Value = "lendingEarning"), Description("Lending earning")]
        LendingEarning,
    }

    /// <summary>
    /// Side of a public trade.
    /// </summary>
    internal enum PoloniexTradeSide
    {
        None,
        Buy,
        Sell,
    }

    /// <summary>
    /// Quote kinds of PoloniexConstants.GetQuoteType.
    /// </summary>
    internal enum PoloniexQuoteType
    {
        None,
        Ask,
        Bid,
        Last,
    }

    /// <summary>
    /// What a subscription of a pair delivers: Quote (best bid/ask of the book), Ticker (day bar,
    /// pushed again after a reconnect), Level2 (the book) and Trades (last trades).
    /// </summary>
    internal enum PoloniexSubscribeType
    {
        Quote,
        Ticker,
        Level2,
        Trades,
    }
}
