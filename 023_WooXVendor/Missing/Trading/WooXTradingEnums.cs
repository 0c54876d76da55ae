using System.ComponentModel;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace WooXVendor.API
{
    // The trading side's exchange enums, written from WooXTradingVendor's uses; the wire values are the exchange's
    // published API values. Their descriptions (shown in the account's selectors) are the member names.

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXOrderType
    {
        [EnumMember(Value = "LIMIT")] Limit,
        [EnumMember(Value = "MARKET")] Market,
        [EnumMember(Value = "IOC")] ImmediateOrCancel,
        [EnumMember(Value = "FOK")] FillOrKill,
        [EnumMember(Value = "POST_ONLY")] PostOnly,
        [EnumMember(Value = "ASK")] Ask,
        [EnumMember(Value = "BID")] Bid,
        [EnumMember(Value = "AUTO_CANCEL")] AutoCancel,
        [EnumMember(Value = "CLOSE_POSITION")] ClosePosition
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXOrderStatus
    {
        [EnumMember(Value = "NEW")] New,
        [EnumMember(Value = "PARTIAL_FILLED")] PartialFilled,
        [EnumMember(Value = "FILLED")] Filled,
        [EnumMember(Value = "CANCELLED")] Cancelled,
        [EnumMember(Value = "REJECTED")] Rejected,
        [EnumMember(Value = "REPLACED")] Replaced,
        [EnumMember(Value = "INCOMPLETE")] Incomplete,
        [EnumMember(Value = "COMPLETED")] Completed
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXAlgoOrderType
    {
        [EnumMember(Value = "STOP")] Stop,
        [EnumMember(Value = "TAKE_PROFIT")] TakeProfit,
        [EnumMember(Value = "STOP_LOSS")] StopLoss,
        [EnumMember(Value = "TRAILING_STOP")] Trailing,
        [EnumMember(Value = "POSITIONAL_TP_SL")] PositionalSlTp,
        [EnumMember(Value = "TP_SL")] SlTp
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXAccountMode
    {
        [EnumMember(Value = "PURE_SPOT"), Description(nameof(PureSpot))] PureSpot,
        [EnumMember(Value = "MARGIN"), Description(nameof(SpotMagin))] SpotMagin,
        [EnumMember(Value = "FUTURES"), Description(nameof(SpotFutures))] SpotFutures
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXAccountPositionMode
    {
        [EnumMember(Value = "ONE_WAY"), Description(nameof(OneWay))] OneWay,
        [EnumMember(Value = "HEDGE_MODE"), Description(nameof(Hedge))] Hedge
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXAssetHistoryType
    {
        [EnumMember(Value = "BALANCE"), Description(nameof(Balance))] Balance,
        [EnumMember(Value = "COLLATERAL"), Description(nameof(Collateral))] Collateral
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXAssetHistoryTokenSide
    {
        [EnumMember(Value = "DEPOSIT"), Description(nameof(Deposit))] Deposit,
        [EnumMember(Value = "WITHDRAW"), Description(nameof(Withdraw))] Withdraw
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum WooXAssetHistoryStatus
    {
        [EnumMember(Value = "NEW"), Description(nameof(New))] New,
        [EnumMember(Value = "CONFIRMING"), Description(nameof(Confirming))] Confirming,
        [EnumMember(Value = "PROCESSING"), Description(nameof(Processing))] Processing,
        [EnumMember(Value = "COMPLETED"), Description(nameof(Completed))] Completed,
        [EnumMember(Value = "CANCELED"), Description(nameof(Canceled))] Canceled,
        [EnumMember(Value = "FAILED"), Description(nameof(Failed))] Failed
    }
}
