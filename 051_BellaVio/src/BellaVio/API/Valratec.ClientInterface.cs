/*
 * Defines the codes the BellaVio client uses to exchange data with the Valratec service, and the
 * callback and interface shapes that carry the parsed results. Most enums carry a
 * StringEnumConverter, so Newtonsoft.Json writes each member as its EnumMember text (a
 * one-character code or an upper-case word) and not as an integer, and it throws when reading a
 * string that matches no member. ValratecSubscriptionType, ValratecDepthAction, ValratecSymbolType
 * and OrderStrategyType carry no converter attribute. The delegates and interfaces in the last two
 * namespaces pass quotes, depth levels, trades, order and position updates and balances from
 * receiving code to consumers. None of these types holds state or needs calls in a set order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using Newtonsoft.Json;
using System.Runtime.Serialization;
using BellaVio.API;
using BellaVio.Internal;
using BellaVio.Models;
using 낭;

namespace BellaVio.API
{
#pragma warning disable

#region enums

/// <summary>
/// Each member is written as a one-character code, and Invalid is a single space rather than a
/// letter.
/// </summary>
[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecSystemPricedTrade {
    [EnumMember(Value = " ")] Invalid,
    [EnumMember(Value = "S")] System,
    [EnumMember(Value = "C")] CRACK
}

[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecBlockTrade {
    [EnumMember(Value = " ")] Invalid,
    [EnumMember(Value = "K")] Normal,
    [EnumMember(Value = "E")] EFP,
    [EnumMember(Value = "S")] EFS,
    [EnumMember(Value = "V")] OffExchange,
    [EnumMember(Value = "O")] NG,
    [EnumMember(Value = "9")] CCX,
    [EnumMember(Value = "J")] EFR
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecTickDirection {
    [EnumMember(Value = "INVALID")] Invalid,
    [EnumMember(Value = "PLUS")] Plus,
    [EnumMember(Value = "SAME")] Same,
    [EnumMember(Value = "MINUS")] Minus
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecSecurityType {
    [EnumMember(Value = "INVALID")] Invalid,
    [EnumMember(Value = "FUT")] FUT,
    [EnumMember(Value = "OPT")] OPT,
    [EnumMember(Value = "MIXED")] Mixed
}

[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecRegCode {
    [EnumMember(Value = "INVALID")] Invalid,
    [EnumMember(Value = "COMBINED")] Combined,
    [EnumMember(Value = "REGULATED")] Regulated,
    [EnumMember(Value = "NON_SECURED")] NonSecured,
    [EnumMember(Value = "SECURED")] Secured
}

[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecSide {
    [EnumMember(Value = "INVALID")] Invalid,
    [EnumMember(Value = "BUY")] Buy,
    [EnumMember(Value = "SELL")] Sell
}


[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecSubscriptionType {
    Last,
    Quote,
    Level2
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecHistoryPeriod {
    /// <summary>
    /// There is no Invalid member, so a default-initialised field means Tick and is written as
    /// "TICK".
    /// </summary>
    [EnumMember(Value = "TICK")] Tick,
    [EnumMember(Value = "MINUTE")] Minute,
    [EnumMember(Value = "HOUR")] Hour,
    [EnumMember(Value = "DAY")] Day
}

[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecDepthAction {
    /// <summary>
    /// Invalid is pinned to -1, so New is 0, Change 1 and Delete 2. With no converter these
    /// integers are what is read and written, and a default-initialised field means New, not
    /// Invalid.
    /// </summary>
    Invalid = -1,
    New,
    Change,
    Delete
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecDepthLevelSide {
    /// <summary>
    /// Sides are sent as numeric strings, so "1" means Buy here, while ValratecSide uses "BUY"; the
    /// two enums are not interchangeable on the wire.
    /// </summary>
    [EnumMember(Value = "0")] Invalid,
    [EnumMember(Value = "1")] Buy,
    [EnumMember(Value = "2")] Sell
}


[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecSymbolType {
    Unknown,
    Futures,
    FutureSpread,
    Option
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOptionExpirationType {
    [EnumMember(Value = "INVALID")] Invalid,
    [EnumMember(Value = "AMERICAN")] American,
    [EnumMember(Value = "EUROPEAN")] European
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOptionType {
    [EnumMember(Value = "INVALID")] Invalid,
    [EnumMember(Value = "PUT")] Put,
    [EnumMember(Value = "CALL")] Call
}

[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderRequestType {
    /// <summary>
    /// Invalid maps to the NUL character, so even an unset field writes a one-character code; the
    /// real requests are the letters D, F and G.
    /// </summary>
    [EnumMember(Value = "\x00")] Invalid,
    [EnumMember(Value = "D")] NewOrder,
    [EnumMember(Value = "F")] CancelRequest,
    [EnumMember(Value = "G")] ReplaceRequest
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderUpdateType {
    /// <summary>
    /// Several codes here share letters with ValratecOrderStatus but mean different things ("D" is
    /// Restated here, AcceptedForBidding there), so parse each field with its own enum.
    /// </summary>
    [EnumMember(Value = "\x00")] Invalid,
    /// <summary>
    /// The digits "1" and "2" exist in ValratecOrderStatus but have no member here, so reading
    /// either into this enum throws.
    /// </summary>
    [EnumMember(Value = "0")] New,
    [EnumMember(Value = "3")] DoneForDay,
    [EnumMember(Value = "4")] Canceled,
    [EnumMember(Value = "5")] Replaced,
    [EnumMember(Value = "6")] PendingCancel,
    [EnumMember(Value = "7")] Stopped,
    [EnumMember(Value = "8")] Rejected,
    [EnumMember(Value = "9")] Suspended,
    [EnumMember(Value = "A")] PendingNew,
    [EnumMember(Value = "B")] Calculated,
    [EnumMember(Value = "C")] Expired,
    [EnumMember(Value = "D")] Restated,
    [EnumMember(Value = "E")] PendingReplace,
    [EnumMember(Value = "F")] Trade,
    [EnumMember(Value = "G")] TradeCorrect,
    [EnumMember(Value = "H")] TradeCancel,
    [EnumMember(Value = "I")] OrderStatus,
    [EnumMember(Value = "J")] TradeInClearingHold,
    [EnumMember(Value = "K")] TradeReleasedToClearing,
    [EnumMember(Value = "L")] TriggeredOrActivatedBySystem,
    [EnumMember(Value = "X")] CancelReject,

}


/// <summary>
/// Only Day and GTC carry a Description. The attribute does not change the JSON, which always uses
/// the digit code, and the other durations have no Description attached.
/// </summary>
[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderDuration {
    [EnumMember(Value = "\x00")] Invalid,
    [EnumMember(Value = "0"), Description("DAY")] Day,
    [EnumMember(Value = "1"), Description("GTC")] GTC,
    [EnumMember(Value = "2")] ATO,
    [EnumMember(Value = "3")] IOC,
    [EnumMember(Value = "4")] FOK,
    [EnumMember(Value = "5")] GoodTillCrossing,
    [EnumMember(Value = "6")] GTT,
    [EnumMember(Value = "7")] ATC
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderType {
    [EnumMember(Value = "\x00")] Invalid,
    [EnumMember(Value = "1"), Description("MARKET")] Market,
    [EnumMember(Value = "2"), Description("LIMIT")] Limit,
    [EnumMember(Value = "3"), Description("STOP")] Stop,
    [EnumMember(Value = "4"), Description("STOP_LIMIT")] StopLimit,
    [EnumMember(Value = "5")] MarketOnClose,
    [EnumMember(Value = "6")] WithOrWithout,
    [EnumMember(Value = "7")] LimitOrBetter,
    [EnumMember(Value = "8")] LimitWithOrWithout,
    [EnumMember(Value = "9")] OnBasis,
    [EnumMember(Value = "A")] OnClose,
    [EnumMember(Value = "C")] ForexMarket,
    [EnumMember(Value = "D")] PreviouslyQuoted,
    [EnumMember(Value = "E")] PreviouslyIndicated,
    [EnumMember(Value = "F")] ForexLimit,
    [EnumMember(Value = "G")] ForexSwap,
    [EnumMember(Value = "H")] ForexPreviouslyQuoted,
    [EnumMember(Value = "I")] Funari,
    [EnumMember(Value = "J")] MarketIfTouched,
    [EnumMember(Value = "K")] MarketWithLeftoverAsLimit,
    [EnumMember(Value = "L")] PreviousFundValuationPoint,
    [EnumMember(Value = "M")] NextFundValuationPoint,
    [EnumMember(Value = "P")] Pegged,
    [EnumMember(Value = "Z")] Composite,

}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderSide {
    [EnumMember(Value = "\x00")] Invalid,
    [EnumMember(Value = "1"), Description("BUY")] Buy,
    [EnumMember(Value = "2"), Description("SELL")] Sell,
    [EnumMember(Value = "3")] BuyMinus,
    [EnumMember(Value = "4")] SellPlus,
    [EnumMember(Value = "5")] SellShort,
    [EnumMember(Value = "6")] SellShortExempt,
    [EnumMember(Value = "7")] Undisclosed,
    [EnumMember(Value = "8")] Cross,
    [EnumMember(Value = "9")] CrossShort,
    [EnumMember(Value = "A")] CrossShortExempt,
    [EnumMember(Value = "B")] AsDefined,
    [EnumMember(Value = "D")] Subscribe,
    [EnumMember(Value = "E")] Redeem,
    [EnumMember(Value = "F")] Lend,
    [EnumMember(Value = "G")] Borrow,
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderStatus {
    [EnumMember(Value = "\x00")] Invalid,
    /// <summary>
    /// "!" has no counterpart in ValratecOrderUpdateType; it is the only status whose code is
    /// neither a digit nor a letter.
    /// </summary>
    [EnumMember(Value = "!")] Submitted,
    [EnumMember(Value = "0")] New,
    [EnumMember(Value = "1")] PartiallyFilled,
    [EnumMember(Value = "2")] Filled,
    [EnumMember(Value = "3")] DoneForDay,
    [EnumMember(Value = "4")] Canceled,
    [EnumMember(Value = "5")] Replaced,
    [EnumMember(Value = "6")] PendingCancel,
    [EnumMember(Value = "7")] Stopped,
    [EnumMember(Value = "8")] Rejected,
    [EnumMember(Value = "9")] Suspended,
    [EnumMember(Value = "A")] PendingNew,
    [EnumMember(Value = "B")] Calculated,
    [EnumMember(Value = "C")] Expired,
    [EnumMember(Value = "D")] AcceptedForBidding,
    [EnumMember(Value = "E")] PendingReplace,
    [EnumMember(Value = "U")] CancelRejected,
    [EnumMember(Value = "Y")] OrderNotFound,
    [EnumMember(Value = "a")] QueuedNew,
    [EnumMember(Value = "b")] QueuedCancel,
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderState {
    [EnumMember(Value = "\x00")] Invalid,
    [EnumMember(Value = "1")] Submitted,
    [EnumMember(Value = "2")] Working,
    [EnumMember(Value = "3")] Completed,
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecOrderEventType {
    [EnumMember(Value = "ORDER_REQUEST")] Request,
    [EnumMember(Value = "ORDER_UPDATE")] Update
}


[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecPositionSetType {
    [EnumMember(Value = "FIFO")] FIFO,
    [EnumMember(Value = "STMT")] STMT,
    [EnumMember(Value = "SOD")] SOD,
    [EnumMember(Value = "LS")] LS,
    [EnumMember(Value = "AVG_NET_SINCE_FLAT")] AVG_NET_SINCE_FLAT
}

[JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ValratecPositionSetUpdateType {
    /// <summary>
    /// The service's "RESET" code is bound to the member named Request, so code that looks for a
    /// reset must test for Request.
    /// </summary>
    [EnumMember(Value = "RESET")] Request,
    [EnumMember(Value = "UPDATE")] Update
}

#endregion

}

namespace BellaVio.Handlers {
#region delegates
/// <summary>
/// It receives the symbol, an update object and a flag that separates snapshot deliveries from
/// other updates.
/// </summary>
internal delegate void SymbolUpdateHandler(string symbol, Contracts.낭낫 update, bool isSnapshot);
internal delegate void SymbolEventHandler(string symbol, Data.TradeRecord item);
#endregion
}

namespace BellaVio.Contracts {
#region delegates
/// <summary>
/// Delivers a batch of depth levels for one symbol in one call, while ItemReceivedHandler below
/// delivers a single level.
/// </summary>
internal delegate void ItemsReceivedHandler(string symbol, DepthLevel[] items);
internal interface IUnderlierInfo {
    string UnderlierId { get; }
    string Group { get; }
}
internal delegate void EntityReceivedHandler(AccountOrderUpdatesResponse item);
internal delegate void ItemReceivedHandler(string symbol, DepthLevel item);
internal delegate void ResponseReceivedHandler(ValratecOrderUpdateModel item);
internal interface ISymbolInfo {
    string SymbolId { get; }
    string BaseSymbol { get; }
    string Description { get; }
    string Exchange { get; }
    string Group { get; }
    ValratecSymbolType SymbolType { get; }
}
/// <summary>
/// SubOrders is an IList, so a holder can add or remove sub-orders through it unless the
/// implementation returns a read-only list.
/// </summary>
internal interface IOrderGroup {
    System.Collections.Generic.IList<StrategyOrder> SubOrders { get; }
}
internal delegate void QuoteReceivedHandler(string symbol, IQuote quote);
internal delegate void UpdateReceivedHandler(PositionSetUpdatesResponse item);
/// <summary>
/// Both ISymbolInfo and IUnderlierInfo declare a string Group, so one public Group property on an
/// implementing class satisfies both.
/// </summary>
internal interface IOptionSymbolInfo : ISymbolInfo, IUnderlierInfo {
    /// <summary>
    /// Strike, option type and maturity are all nullable, so callers must handle a missing value
    /// for each.
    /// </summary>
    double? StrikePrice { get; }
    ValratecOptionType? OptionType { get; }
    DateTime? MaturityDate { get; }
}
/// <summary>
/// Both bounds are nullable longs, so a consumer must treat either one as possibly absent.
/// </summary>
internal interface IRange {
    long? From { get; }
    long? Limit { get; }
}
internal interface IRangeProvider {
    /// <summary>
    /// It returns the range to request and hands back a string through token; C# requires the out
    /// parameter to be assigned on every normal return, even when the range is null.
    /// </summary>
    IRange GetRange(CancellationToken cancellationToken, out string token);
}
internal interface ISubscriber {
    /// <summary>
    /// A single method covers both directions, chosen by the subscribe flag, for a batch of symbols
    /// and one subscription type per call.
    /// </summary>
    void Subscribe(IEnumerable<string> symbols, ValratecSubscriptionType subscriptionType, bool subscribe);
}
/// <summary>
/// Bid, Ask and both sizes are nullable while Time is not, so read HasBidAsk or check each value
/// before using a price.
/// </summary>
internal interface IQuote {
    double? Bid { get; }
    double? BidSize { get; }
    double? Ask { get; }
    double? AskSize { get; }
    DateTime Time { get; }
    bool HasBidAsk { get; }
}
internal delegate void NotificationReceivedHandler(ParamUpdatesResponse item);
/// <summary>
/// Pairs one account name with an array of AccountState, while BalanceReceivedHandler below
/// delivers one AccountState per call.
/// </summary>
internal interface IAccountBalances {
    AccountState[] Balances { get; }
    string AccountName { get; }
}
internal delegate void BalanceReceivedHandler(AccountState balance);
/// <summary>
/// Unlike the Valratec enums, this one has EnumMember values equal to its member names but no
/// converter attribute, so under default Newtonsoft.Json settings it is written as an integer, with
/// SingleOrder as 0.
/// </summary>
internal enum OrderStrategyType {
    [EnumMember(Value = "SingleOrder")] SingleOrder,
    [EnumMember(Value = "OrderTriggersBracketAtOffset")] OrderTriggersBracketAtOffset,
    [EnumMember(Value = "OrderTriggersOCO")] OrderTriggersOCO,
    [EnumMember(Value = "OrderCancelsOthers")] OrderCancelsOthers,
    [EnumMember(Value = "TrailingStop")] TrailingStop
}
#endregion
}
