/*
 * Maps Delta Exchange contract, side, order, time-in-force and candle values to and from the
 * trading platform's enums, and converts Delta timestamps to UTC DateTime. Each switch mapping
 * throws NotSupportedException on a value it does not handle, except ToAggressorFlag, which falls
 * back to AggressorFlag.None. Order type and status are derived from several DeltaOrder fields in
 * a fixed order of checks. DeltaMessages builds vendor info and error messages and lists the
 * DeltaChannel values.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 심볼분류 = TradingPlatform.BusinessLayer.SymbolType;

namespace DeltaVendor;

internal class DeltaConstants {
    internal const string Exchange = "Exchange", VendorName = "Delta Exchange", Name = "Name", Info = "Info", Trading = "Trading", ConnectionType = "Connection type",
        ApiKey = "apiKey", SecretKey = "secretKey", GeneralGroup = "#10.General", TradingInfoGroup = "#20.Trading info", CrossLeverageGroup = "#30.Cross leverage", IsolatedLeverageGroup = "#30.Isolated leverage", MarginGroup = "#20.Margin", AccountActivityGroup = "#40.Account activity", InfoGroup = "#80.Info",
        AssetName = "AssetName", TransactionType = "TransactionType";
    internal const int DefaultId = 0;
}

internal static class DeltaExtensions {
    /// <summary>
    /// Spot contracts map to 심볼분류.Crypto, perpetual futures to Swap and spreads to CFD; any other
    /// contract type throws.
    /// </summary>
    internal static 심볼분류 ToSymbolType(this DeltaContractType contractType) => contractType switch {
        DeltaContractType.Futures => 심볼분류.Futures,
        DeltaContractType.Spot => 심볼분류.Crypto,
        DeltaContractType.PerpetualFutures => 심볼분류.Swap,
        DeltaContractType.Spreads => 심볼분류.CFD,
        DeltaContractType.Options => 심볼분류.Options,
        _ => throw new NotSupportedException($"{nameof(DeltaExtensions)}.{nameof(ToSymbolType)}: {contractType}")
    };
    /// <summary>
    /// Divides the period's Ticks by 600,000,000 with integer truncation and casts the quotient
    /// straight to DeltaResolution. At 100 ns per tick that is one minute, so a 5-minute period of
    /// 3,000,000,000 ticks gives 5. A quotient with no matching enum member still casts without
    /// error.
    /// </summary>
    internal static DeltaResolution ToResolution(this Period period)
        => (DeltaResolution)(int)(period.Ticks / 600000000L);

    internal static DeltaCandleSource ToCandleSource(this HistoryType historyType) => historyType switch {
        HistoryType.Last => DeltaCandleSource.Trades,
        HistoryType.Mark => DeltaCandleSource.MarkPrice,
        _ => throw new NotSupportedException($"{nameof(DeltaExtensions)}.{nameof(ToCandleSource)}: {historyType}")
    };

    /// <summary>
    /// DeltaSide.None becomes NotSet, while any value outside the listed cases becomes
    /// AggressorFlag.None rather than throwing.
    /// </summary>
    internal static AggressorFlag ToAggressorFlag(this DeltaSide side) => side switch {
        DeltaSide.None => AggressorFlag.NotSet,
        DeltaSide.Buy => AggressorFlag.Buy,
        DeltaSide.Sell => AggressorFlag.Sell,
        _ => AggressorFlag.None
    };

    /// <summary>
    /// Integer division by 1000 turns microseconds into milliseconds and drops the remainder, so
    /// 1,700,000,000,123,456 becomes 1,700,000,000,123 ms.
    /// </summary>
    internal static DateTime ToDateTime(this long microseconds) => DateTimeOffset.FromUnixTimeMilliseconds(microseconds / 1000L).UtcDateTime;

    /// <summary>
    /// Checks run in order: without a stop type the order is plain market or limit; with a stop
    /// type but no bracket it is stop market or stop limit. Bracket orders are tested as trailing,
    /// then take profit, then stop loss, and the last two pick limit or market by whether
    /// LimitPrice is null.
    /// </summary>
    internal static string ToOrderTypeId(this DeltaOrder order) {
        if (order.StopOrderType == DeltaStopOrderType.None)
            return order.OrderType switch {
                DeltaOrderType.Market => VendorStrings.Market(),
                DeltaOrderType.Limit => VendorStrings.Limit(),
                _ => throw UnsupportedOrderType(order)
            };
        if (!order.IsBracketOrder)
            return order.OrderType switch {
                DeltaOrderType.Market => VendorStrings.StopMarket(),
                DeltaOrderType.Limit => VendorStrings.StopLimit(),
                _ => throw UnsupportedOrderType(order)
            };

        if (order.IsTrailing) return VendorStrings.TrailingStop();
        if (order.IsTakeProfit) return order.LimitPrice == null ? VendorStrings.TakeProfitMarket() : VendorStrings.TakeProfitLimit();
        if (order.IsStopLoss) return order.LimitPrice == null ? VendorStrings.StopLossMarket() : VendorStrings.StopLossLimit();
        throw UnsupportedOrderType(order);
    }

    /// <summary>
    /// The message gets the bracket label only for bracket orders; otherwise it ends with a
    /// trailing space.
    /// </summary>
    private static NotSupportedException UnsupportedOrderType(DeltaOrder order)
        => new($"{order.ProductSymbol} {order.OrderTypeName} {(order.IsBracketOrder ? VendorStrings.Bracket() : string.Empty)}");

    internal static OrderStatus ToOrderStatus(this DeltaOrder order) {
        // A partial fill takes precedence over State, so Size 10 with UnfilledSize 4 reports
        // PartiallyFilled even when the state is Closed or Cancelled. A zero Size or UnfilledSize
        // skips this check.
        if (order.UnfilledSize > 0 && order.Size > 0 && order.UnfilledSize != order.Size) return OrderStatus.PartiallyFilled;
        return order.State switch {
            DeltaOrderState.Open or DeltaOrderState.Pending => OrderStatus.Opened,
            DeltaOrderState.Closed => OrderStatus.Filled,
            DeltaOrderState.Cancelled => OrderStatus.Cancelled,
            _ => throw new NotSupportedException(nameof(ToOrderStatus) + order.StateName),
        };
    }

    internal static Side ToSide(this DeltaSide side) => side switch {
        DeltaSide.Buy => Side.Buy,
        DeltaSide.Sell => Side.Sell,
        _ => throw new NotSupportedException(nameof(ToSide) + side)
    };

    internal static TimeInForce ToTimeInForce(this DeltaOrder order) => order.TIF switch {
        DeltaTimeInForce.Ioc => TimeInForce.IOC,
        DeltaTimeInForce.Gtc => TimeInForce.GTC,
        DeltaTimeInForce.Fok => TimeInForce.FOK,
        _ => throw new NotSupportedException(nameof(ToTimeInForce) + order.TimeInForceName)
    };

    internal static DeltaSide ToDeltaSide(this Side side) => side switch {
        Side.Buy => DeltaSide.Buy,
        Side.Sell => DeltaSide.Sell,
        _ => throw new NotSupportedException($"{nameof(DeltaExtensions)}.{nameof(ToDeltaSide)}: {side}")
    };

    /// <summary>
    /// TimeInForce.Default is sent to Delta as IOC.
    /// </summary>
    internal static DeltaTimeInForce ToDeltaTimeInForce(this TimeInForce timeInForce, string symbol) => (timeInForce switch {
        TimeInForce.Default => DeltaTimeInForce.Ioc,
        TimeInForce.GTC => DeltaTimeInForce.Gtc,
        TimeInForce.IOC => DeltaTimeInForce.Ioc,
        TimeInForce.FOK => DeltaTimeInForce.Fok,
        _ => throw new NotSupportedException(nameof(ToDeltaTimeInForce) + timeInForce)
    });
}

internal class DeltaMessages {
    internal static Messaging.VendorMessage Info(string text) => Info(string.Empty, string.Empty, text);
    /// <summary>
    /// Info messages pass false and error messages pass true for the same constructor flag.
    /// </summary>
    internal static Messaging.VendorMessage Info(string caption, string details, string text) => new(VendorStrings.InfoSource(), VendorStrings.InfoCategory(), caption, details, false, text);
    internal static Messaging.VendorMessage Error(string text) => Error(string.Empty, string.Empty, text);
    internal static Messaging.VendorMessage Error(string caption, string details, string text) => new(VendorStrings.ErrorSource(), VendorStrings.ErrorCategory(), caption, details, true, text);

    internal static IEnumerable<DeltaChannel> GetChannels() {
        // Each enum name is parsed back to its value and yielded lazily, so names that share a
        // value yield that value more than once.
        foreach (var name in Enum.GetNames(typeof(DeltaChannel))) {
            if (!Enum.TryParse<DeltaChannel>(name, out var parsed)) continue;
            yield return parsed;
        }
    }
}
