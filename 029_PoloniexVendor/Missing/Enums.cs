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
    /// What a subscription of a pair delivers, as flags of the part's PushApiCache: Level1 (Quote: best bid/ask of the
    /// book), Level2 (the book), Trades (last trades) and Ticker (day bar, pushed again after a reconnect).
    /// </summary>
    [System.Flags]
    internal enum PoloniexSubscriptionChannel
    {
        Level1 = 1,
        Level2 = 2,
        Trades = 4,
        Ticker = 8,
        Quote = Level1,
    }
}
