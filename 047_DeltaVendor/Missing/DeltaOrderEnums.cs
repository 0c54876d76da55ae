using System.Runtime.Serialization;

namespace 냶;

// The order fields of the exchange as the order models and requests name them (wire values in EnumMember).

/// <summary>Order type.</summary>
internal enum DeltaOrderType
{
    [EnumMember(Value = "limit_order")] LimitOrder,
    [EnumMember(Value = "market_order")] MarketOrder,
}

/// <summary>Stop order type: none, stop loss (also a plain stop) or take profit.</summary>
internal enum DeltaStopOrderKind
{
    None,
    [EnumMember(Value = "stop_loss_order")] StopLoss,
    [EnumMember(Value = "take_profit_order")] TakeProfit,
}

/// <summary>Order side (a position's side follows the sign of its size).</summary>
internal enum DeltaSide
{
    [EnumMember(Value = "buy")] Buy,
    [EnumMember(Value = "sell")] Sell,
}

/// <summary>Time in force.</summary>
internal enum DeltaTimeInForce
{
    [EnumMember(Value = "gtc")] Gtc,
    [EnumMember(Value = "ioc")] Ioc,
    [EnumMember(Value = "fok")] Fok,
}

/// <summary>Order state.</summary>
internal enum DeltaOrderState
{
    [EnumMember(Value = "open")] Open,
    [EnumMember(Value = "pending")] Pending,
    [EnumMember(Value = "closed")] Closed,
    [EnumMember(Value = "cancelled")] Cancelled,
}

/// <summary>Reads the order fields from the exchange's texts (their EnumMember values); an unknown text gives the first member.</summary>
internal static class DeltaOrderFieldParser
{
    internal static DeltaOrderState ToOrderState(string text) => Parse<DeltaOrderState>(text);

    internal static DeltaOrderType ToOrderType(string text) => Parse<DeltaOrderType>(text);

    internal static DeltaSide ToSide(string text) => Parse<DeltaSide>(text);

    internal static DeltaStopOrderKind ToStopOrderKind(string text) => Parse<DeltaStopOrderKind>(text);

    internal static DeltaTimeInForce ToTimeInForce(string text) => Parse<DeltaTimeInForce>(text);

    private static T Parse<T>(string text) where T : struct, Enum
    {
        foreach (var value in Enum.GetValues<T>())
            if (TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(value) == text)
                return value;
        return default;
    }
}
