using System.Runtime.Serialization;

namespace 냶;

// The order fields of the exchange as the order models and requests name them (wire values in EnumMember).

/// <summary>Order type.</summary>
internal enum 냶냿
{
    [EnumMember(Value = "limit_order")] 넁냼,
    [EnumMember(Value = "market_order")] 넁넄,
}

/// <summary>Stop order type: none, stop loss (also a plain stop) or take profit.</summary>
internal enum 냶낫
{
    None,
    [EnumMember(Value = "stop_loss_order")] 넁냴,
    [EnumMember(Value = "take_profit_order")] 넁냖,
}

/// <summary>Order side (a position's side follows the sign of its size).</summary>
internal enum 냶냩
{
    [EnumMember(Value = "buy")] 넁넎,
    [EnumMember(Value = "sell")] 넁냤,
}

/// <summary>Time in force.</summary>
internal enum 냶넊
{
    [EnumMember(Value = "gtc")] Gtc,
    [EnumMember(Value = "ioc")] Ioc,
    [EnumMember(Value = "fok")] Fok,
}

/// <summary>Order state.</summary>
internal enum 냶냗
{
    [EnumMember(Value = "open")] Open,
    [EnumMember(Value = "pending")] Pending,
    [EnumMember(Value = "closed")] Closed,
    [EnumMember(Value = "cancelled")] Cancelled,
}

/// <summary>Reads the order fields from the exchange's texts (their EnumMember values); an unknown text gives the first member.</summary>
internal static class 냶낓
{
    internal static 냶냗 낿(string text) => Parse<냶냗>(text);

    internal static 냶냿 낒(string text) => Parse<냶냿>(text);

    internal static 냶냩 낭(string text) => Parse<냶냩>(text);

    internal static 냶낫 넌(string text) => Parse<냶낫>(text);

    internal static 냶넊 냶(string text) => Parse<냶넊>(text);

    private static T Parse<T>(string text) where T : struct, Enum
    {
        foreach (var value in Enum.GetValues<T>())
            if (TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(value) == text)
                return value;
        return default;
    }
}
