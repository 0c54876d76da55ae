/*
 * Enums that turn the exchange's text codes for balance history entries, order status, order type,
 * side and time-in-force into typed values. Each enum is tied to JsonStringEnumMemberConverter,
 * and each member's EnumMember value gives the exact string used for it in JSON.
 */
using System.Reflection;
using System.Runtime.Serialization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace QuaroTro.API;

/// Balance history entry types.
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(JsonStringEnumMemberConverter))]
internal enum RabbitBalanceHistoryType
{
    /// <summary>
    /// Undefined is 0, so it is also the enum's default value, and its text form is the empty
    /// string.
    /// </summary>
    [EnumMember(Value = "")]
    Undefined = 0,

    [EnumMember(Value = "deposit")]
    Deposit = 1,

    [EnumMember(Value = "fee")]
    Fee = 2,

    [EnumMember(Value = "funding")]
    Funding = 3,

    [EnumMember(Value = "pnl")]
    PnL = 4,

    [EnumMember(Value = "withdraw")]
    Withdraw = 5,
}

/// Order status.
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(JsonStringEnumMemberConverter))]
internal enum QuavaBexOrderStatus
{
    [EnumMember(Value = "")]
    Undefined = 0,

    [EnumMember(Value = "processing")]
    Processing = 1,

    [EnumMember(Value = "open")]
    Open = 2,

    [EnumMember(Value = "placed")]
    Placed = 3,

    [EnumMember(Value = "closed")]
    Closed = 4,

    [EnumMember(Value = "rejected")]
    Rejected = 5,

    [EnumMember(Value = "canceled")]
    Canceled = 6,

    [EnumMember(Value = "canceling")]
    Canceling = 7,

    [EnumMember(Value = "amending")]
    Amending = 8,

    /// <summary>
    /// This code is written as one word with no underscore, unlike the snake_case codes used for
    /// order types and time-in-force.
    /// </summary>
    [EnumMember(Value = "cancelingall")]
    Cancelingall = 9
}

/// Order type.
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(JsonStringEnumMemberConverter))]
internal enum QuavaBexOrderType
{
    [EnumMember(Value = "")]
    Undefined = 0,

    [EnumMember(Value = "market")]
    Market = 1,

    [EnumMember(Value = "limit")]
    Limit = 2,

    /// <summary>
    /// Codes made of more than one word are snake_case, so StopMarket is written as "stop_market".
    /// </summary>
    [EnumMember(Value = "stop_market")]
    StopMarket = 3,

    [EnumMember(Value = "stop_limit")]
    StopLimit = 4,

    [EnumMember(Value = "stop_loss")]
    StopLoss = 5,

    [EnumMember(Value = "take_profit")]
    TakeProfit = 6,

    [EnumMember(Value = "stop_loss_limit")]
    StopLossLimit = 7,

    [EnumMember(Value = "take_profit_limit")]
    TakeProfitLimit = 8
}

/// Order side on the book or portfolio position side.
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(JsonStringEnumMemberConverter))]
internal enum QuavaBexSide
{
    [EnumMember(Value = "")]
    Undefined = 0,

    /// <summary>
    /// The same two values serve both an order's side on the book and a position's side.
    /// </summary>
    [EnumMember(Value = "long")]
    Long = 1,

    [EnumMember(Value = "short")]
    Short = 2
}

/// Order time-in-force.
[Obfuscation(Exclude = true)]
[JsonConverter(typeof(JsonStringEnumMemberConverter))]
internal enum QuavaBexTimeInForce
{
    [EnumMember(Value = "")]
    Undefined = 0,

    /// <summary>
    /// The short member names GTC, IOC and FOK each stand for the spelled-out code given in their
    /// EnumMember value.
    /// </summary>
    [EnumMember(Value = "good_till_cancel")]
    GTC = 1,

    [EnumMember(Value = "immediate_or_cancel")]
    IOC = 2,

    [EnumMember(Value = "fill_or_kill")]
    FOK = 3,

    [EnumMember(Value = "post_only")]
    PostOnly = 4
}
