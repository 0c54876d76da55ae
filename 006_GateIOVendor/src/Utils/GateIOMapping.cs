/*
 * Translates between platform trading types and the exchange's request and response types in both
 * directions: candle periods, history types, sides, order types, time in force and order statuses.
 * Most mappings are switch expressions that throw ArgumentException for a value they do not
 * handle, with that value appended to the message. The two order-status mappings instead fall back
 * to Unspecified. Periods go through one shared map, so the list of allowed periods and the period
 * conversion stay in step.
 */
using GateIOVendor.API;
using GateIOVendor.API.REST;
using GateIOVendor.API.REST.Models;
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using 냎;

namespace GateIOVendor.Utils;

internal static class GateIOMapping
{
    //MAPS
    private static readonly Map<Period, GateIOCandlePeriod> PeriodMap = new Map<Period, GateIOCandlePeriod>
    {
        { Period.MIN1, GateIOCandlePeriod.Min1 },
        { Period.MIN5, GateIOCandlePeriod.Min5 },
        { Period.MIN15, GateIOCandlePeriod.Min15 },
        { Period.MIN30, GateIOCandlePeriod.Min30 },
        { Period.HOUR1, GateIOCandlePeriod.Hour1 },
        { Period.HOUR4, GateIOCandlePeriod.Hour4 },
        { Period.DAY1, GateIOCandlePeriod.Day1 },
        { Period.MONTH1, GateIOCandlePeriod.Month1 }
    };
    /// <summary>
    /// Lists the keys of the period map, so a period added to the map becomes both allowed and
    /// convertible at once.
    /// </summary>
    public static Period[] GetAllowedPeriods() => PeriodMap.Select(pair => pair.Key).ToArray();
    public static GateIOCandlePeriod ToGateIO(this Period period)
    {
        // Looks the period up in the forward direction of the map; any period not among its eight
        // entries throws.
        if (PeriodMap.TryGetDirect(period, out var candlePeriod)) return candlePeriod;
        throw new ArgumentException(a.ac.냯() + period);
    }

    public static GateIOHistoryType ToGateIO(this HistoryType historyType)
        => historyType switch
        {
            HistoryType.Last => GateIOHistoryType.Last,
            HistoryType.Mark => GateIOHistoryType.Mark,
            _ => throw new ArgumentException(a.ac.냬() + historyType),
        };

    /// <summary>
    /// A missing side gives NotSet instead of an error, so a trade reported without a side still
    /// maps.
    /// </summary>
    public static AggressorFlag ToAggressorFlag(this GateIOSide? side)
        => side switch
        {
            null => AggressorFlag.NotSet,
            GateIOSide.buy => AggressorFlag.Buy,
            GateIOSide.sell => AggressorFlag.Sell,

            _ => throw new ArgumentException(a.ac.납() + side),
        };

    /// <summary>
    /// Compares the platform order type id with two fixed ids; GetOrderTypeId below maps the
    /// exchange order type back to the same two ids, so the pair round-trips.
    /// </summary>
    public static GateIOOrderType ToGateIO(this PlaceOrderRequestParameters parameters)
    {
        if (parameters.OrderTypeId == a.ac.낷()) return GateIOOrderType.limit;
        if (parameters.OrderTypeId == a.ac.냂()) return GateIOOrderType.market;
        throw new ArgumentException(a.ac.낤() + parameters.OrderTypeId);
    }

    public static GateIOOrderTimeInForce ToGateIO(this TimeInForce timeInForce)
        => timeInForce switch
        {
            TimeInForce.GTC => GateIOOrderTimeInForce.gtc,
            TimeInForce.IOC => GateIOOrderTimeInForce.ioc,
            TimeInForce.FOK => GateIOOrderTimeInForce.fok,
            _ => throw new ArgumentException(a.ac.냭() + timeInForce),
        };

    public static GateIOSide ToGateIO(this Side side)
        => side switch
        {
            Side.Buy => GateIOSide.buy,
            Side.Sell => GateIOSide.sell,
            _ => throw new ArgumentException(a.ac.너() + side),
        };
    /// <summary>
    /// Reverses the side mapping above and reuses its error message.
    /// </summary>
    public static Side ToPlatform(this GateIOSide side)
        => side switch
        {
            GateIOSide.buy => Side.Buy,
            GateIOSide.sell => Side.Sell,
            _ => throw new ArgumentException(a.ac.너() + side),
        };

    //rest

    public static string GetOrderTypeId(this 낰.낰넏 request)
        => request.OrderType switch
        {
            GateIOOrderType.limit => a.ac.낷(),
            GateIOOrderType.market => a.ac.냂(),
            _ => throw new ArgumentException(a.ac.낤() + request.OrderType),
        };

    public static TimeInForce ToPlatform(this GateIOOrderTimeInForce timeInForce)
        => timeInForce switch
        {
            GateIOOrderTimeInForce.gtc => TimeInForce.GTC,
            GateIOOrderTimeInForce.ioc => TimeInForce.IOC,
            GateIOOrderTimeInForce.fok => TimeInForce.FOK,
            _ => throw new ArgumentException(a.ac.낤() + timeInForce),
        };

    /// <summary>
    /// Closed spot orders are reported as filled; any status other than open, closed or cancelled
    /// becomes Unspecified rather than throwing.
    /// </summary>
    public static OrderStatus ToPlatform(this GateIOSpotOrderStatus status)
        => status switch
        {
            GateIOSpotOrderStatus.open => OrderStatus.Opened,
            GateIOSpotOrderStatus.closed => OrderStatus.Filled,
            GateIOSpotOrderStatus.cancelled => OrderStatus.Cancelled,
            _ => OrderStatus.Unspecified,
        };

    /// <summary>
    /// Futures orders have no separate cancelled case here, so every finished order is reported as
    /// Filled and any other status as Unspecified.
    /// </summary>
    public static OrderStatus ToPlatform(this GateIOFuturesOrderStatus status)
        => status switch
        {
            GateIOFuturesOrderStatus.open => OrderStatus.Opened,
            GateIOFuturesOrderStatus.finished => OrderStatus.Filled,
            _ => OrderStatus.Unspecified,
        };

}
