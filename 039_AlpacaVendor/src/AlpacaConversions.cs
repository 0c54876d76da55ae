/*
 * Translates Alpaca.Markets values into TradingPlatform.BusinessLayer values and, for side, time
 * in force and order type, back again. Every method is an extension named Convert, so the
 * receiver's type picks the overload. Order types map to and from the same a.g strings. Each
 * unmatched value throws, with that value appended to the message.
 */
using Alpaca.Markets;
using TradingPlatform.BusinessLayer;
using OrderType = Alpaca.Markets.OrderType;
using OrderStatus = TradingPlatform.BusinessLayer.OrderStatus;
using TimeInForce = TradingPlatform.BusinessLayer.TimeInForce;

#pragma warning disable CS8632

namespace AlpacaVendor;

internal static class AlpacaConversions
{
    /// <summary>
    /// Only Buy and Sell map; any other value, such as an out-of-range integer cast to OrderSide,
    /// throws ArgumentException.
    /// </summary>
    public static Side Convert(this OrderSide value)
    {
        return value switch
        {
            OrderSide.Buy => Side.Buy,
            OrderSide.Sell => Side.Sell,
            _ => throw new ArgumentException(a.g.낽() + value),
        };
    }

    public static OrderSide Convert(this Side value)
    {
        return value switch
        {
            Side.Buy => OrderSide.Buy,
            Side.Sell => OrderSide.Sell,
            _ => throw new ArgumentException(a.g.냵() + value),
        };
    }

    /// <summary>
    /// Returns the same a.g strings that the string overload below matches, so
    /// OrderType.Limit.Convert().Convert() yields OrderType.Limit again.
    /// </summary>
    public static string Convert(this OrderType value)
    {
        return value switch
        {
            OrderType.Market => a.g.냚(),
            OrderType.Stop => a.g.냇(),
            OrderType.Limit => a.g.넁(),
            OrderType.StopLimit => a.g.넏(),
            _ => throw new ArgumentException(a.g.냧() + value),
        };
    }

    /// <summary>
    /// Extends every string, so any string expression can call it. Matching uses ==, an exact,
    /// case-sensitive ordinal comparison. A null value matches no case and throws.
    /// </summary>
    public static OrderType Convert(this string value)
    {
        if (value == a.g.냚()) return OrderType.Market;
        if (value == a.g.냇()) return OrderType.Stop;
        if (value == a.g.넁()) return OrderType.Limit;
        if (value == a.g.넏()) return OrderType.StopLimit;
        throw new ArgumentException(a.g.냧() + value);
    }

    /// <summary>
    /// Maps each of the six Alpaca time-in-force values one to one onto the platform's, and the
    /// overload below reverses it exactly.
    /// </summary>
    public static TimeInForce Convert(this Alpaca.Markets.TimeInForce value)
    {
        return value switch
        {
            Alpaca.Markets.TimeInForce.Day => TimeInForce.Day,
            Alpaca.Markets.TimeInForce.Gtc => TimeInForce.Good_Till_Cancel,
            Alpaca.Markets.TimeInForce.Opg => TimeInForce.At_Open,
            Alpaca.Markets.TimeInForce.Cls => TimeInForce.At_Close,
            Alpaca.Markets.TimeInForce.Ioc => TimeInForce.Immediate_or_Cancel,
            Alpaca.Markets.TimeInForce.Fok => TimeInForce.Fill_or_Kill,
            _ => throw new ArgumentException(a.g.냪() + value),
        };
    }

    public static Alpaca.Markets.TimeInForce Convert(this TimeInForce value)
    {
        return value switch
        {
            TimeInForce.Day => Alpaca.Markets.TimeInForce.Day,
            TimeInForce.Good_Till_Cancel => Alpaca.Markets.TimeInForce.Gtc,
            TimeInForce.At_Open => Alpaca.Markets.TimeInForce.Opg,
            TimeInForce.At_Close => Alpaca.Markets.TimeInForce.Cls,
            TimeInForce.Immediate_or_Cancel => Alpaca.Markets.TimeInForce.Ioc,
            TimeInForce.Fill_or_Kill => Alpaca.Markets.TimeInForce.Fok,
            _ => throw new ArgumentException(a.g.냪() + value),
        };
    }

    /// <summary>
    /// Many-to-one: New, Accepted, Replaced and PendingCancel all become Opened; Fill and Filled
    /// both become Filled; Suspended and Held become Inactive. The Alpaca status therefore cannot
    /// be recovered, and no reverse overload exists. Any status not listed throws
    /// ArgumentException.
    /// </summary>
    public static OrderStatus Convert(this Alpaca.Markets.OrderStatus value)
    {
        return value switch
        {
            Alpaca.Markets.OrderStatus.New => OrderStatus.Opened,
            Alpaca.Markets.OrderStatus.PartiallyFilled => OrderStatus.PartiallyFilled,
            Alpaca.Markets.OrderStatus.Filled => OrderStatus.Filled,
            Alpaca.Markets.OrderStatus.Canceled => OrderStatus.Cancelled,
            Alpaca.Markets.OrderStatus.Replaced => OrderStatus.Opened,
            Alpaca.Markets.OrderStatus.Fill => OrderStatus.Filled,
            Alpaca.Markets.OrderStatus.Rejected => OrderStatus.Refused,
            Alpaca.Markets.OrderStatus.Accepted => OrderStatus.Opened,
            Alpaca.Markets.OrderStatus.Suspended => OrderStatus.Inactive,
            Alpaca.Markets.OrderStatus.PendingCancel => OrderStatus.Opened,
            Alpaca.Markets.OrderStatus.Held => OrderStatus.Inactive,
            Alpaca.Markets.OrderStatus.PendingNew => OrderStatus.Unspecified,
            _ => throw new ArgumentException(a.g.냟() + value),
        };
    }

    /// <summary>
    /// One-way only: Long becomes Buy and Short becomes Sell.
    /// </summary>
    public static Side Convert(this PositionSide value) => value switch
    {
        PositionSide.Long => Side.Buy,
        PositionSide.Short => Side.Sell,
        _ => throw new ArgumentException(a.g.넑() + value),
    };

    /// <summary>
    /// Unlike the other methods, this throws a plain Exception, so callers catching only
    /// ArgumentException will not catch an unknown asset class.
    /// </summary>
    public static SymbolType Convert(this AssetClass value)
    {
        return value switch
        {
            AssetClass.UsEquity => SymbolType.Equities,
            AssetClass.UsOption => SymbolType.Options,
            AssetClass.Crypto => SymbolType.Crypto,
            _ => throw new Exception(a.g.낵() + value),
        };
    }
}
