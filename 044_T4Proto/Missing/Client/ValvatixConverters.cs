using System.Globalization;
using Google.Protobuf.WellKnownTypes;
using LorneRix.API.REST.Models;
using T4Proto.V1.Common;
using TradingPlatform.BusinessLayer;
using OrderStatus = TradingPlatform.BusinessLayer.OrderStatus;
using PriceType = T4Proto.V1.Common.PriceType;

namespace LorneRix;

// Conversions between the broker's values and the platform's (absent; written from their uses in LorneRix.cs).

internal static class ValvatixConverters
{
    public static decimal? ToDecimal(Price price) =>
        price is not null && decimal.TryParse(price.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? value : null;

    public static double? ToPrice(Price price) => ToDecimal(price) is decimal value ? (double)value : null;

    public static double? ToPrice(string price) =>
        double.TryParse(price, NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? value : null;

    public static Price ToProtoPrice(decimal value) => new() { Value = value.ToString(CultureInfo.InvariantCulture) };
}

internal static class ValvatixTypeConverters
{
    public static TradingPlatform.BusinessLayer.SymbolType ToDerivativeType(ValvatixSymbolType symbolType) => symbolType switch
    {
        ValvatixSymbolType.Future => TradingPlatform.BusinessLayer.SymbolType.Futures,
        ValvatixSymbolType.Option or ValvatixSymbolType.OptionCall or ValvatixSymbolType.OptionPut or ValvatixSymbolType.BinaryOption => TradingPlatform.BusinessLayer.SymbolType.Options,
        ValvatixSymbolType.Stock => TradingPlatform.BusinessLayer.SymbolType.Equities,
        ValvatixSymbolType.Index => TradingPlatform.BusinessLayer.SymbolType.Indexes,
        ValvatixSymbolType.FXSpot => TradingPlatform.BusinessLayer.SymbolType.Forex,
        _ => TradingPlatform.BusinessLayer.SymbolType.Synthetic
    };

    public static TimeType ToTimeType(TimeInForce timeInForce) => timeInForce switch
    {
        TimeInForce.Day => TimeType.Normal,
        TimeInForce.IOC => TimeType.ImmediateAndCancel,
        TimeInForce.FOK => TimeType.FillOrKill,
        _ => TimeType.GoodTillCancelled
    };

    public static AggressorFlag ToAggressorFlag(BidOffer atBidOrOffer) => atBidOrOffer switch
    {
        // A trade at the bid was sold into; one at the offer was bought.
        BidOffer.Bid => AggressorFlag.Sell,
        BidOffer.Offer => AggressorFlag.Buy,
        _ => AggressorFlag.NotSet
    };

    // The conversions the part's BrokerOrder (src/LorneRixClient) calls.

    /// <summary>The platform's status of an order from the broker's status and the change that made it.</summary>
    public static OrderStatus 낿(T4Proto.V1.Common.OrderStatus status, OrderChange change) => status switch
    {
        T4Proto.V1.Common.OrderStatus.Working or T4Proto.V1.Common.OrderStatus.Held => OrderStatus.Opened,
        // A finished order was filled when a trade finished it; otherwise it was pulled or expired.
        T4Proto.V1.Common.OrderStatus.Finished => change is OrderChange.Trade or OrderChange.TradeCompleted ? OrderStatus.Filled : OrderStatus.Cancelled,
        T4Proto.V1.Common.OrderStatus.Rejected => OrderStatus.Refused,
        _ => OrderStatus.Unspecified
    };

    public static string 낿(PriceType priceType) => priceType switch
    {
        PriceType.Limit => OrderType.Limit,
        PriceType.StopMarket => OrderType.Stop,
        PriceType.StopLimit => OrderType.StopLimit,
        _ => OrderType.Market
    };

    public static TimeInForce 낿(TimeType timeType) => timeType switch
    {
        TimeType.Normal => TimeInForce.Day,
        TimeType.ImmediateAndCancel => TimeInForce.IOC,
        TimeType.FillOrKill => TimeInForce.FOK,
        _ => TimeInForce.GoodTillCancel
    };
}

/// <summary>The broker works in US Central time; the platform in UTC.</summary>
internal static class ValvatixTimeUtil
{
    private static readonly TimeZoneInfo Central = FindCentral();

    private static TimeZoneInfo FindCentral()
    {
        foreach (var id in new[] { "America/Chicago", "Central Standard Time" })
        {
            try { return TimeZoneInfo.FindSystemTimeZoneById(id); }
            catch (TimeZoneNotFoundException) { }
            catch (InvalidTimeZoneException) { }
        }
        return TimeZoneInfo.CreateCustomTimeZone("CST", TimeSpan.FromHours(-6), "CST", "CST");
    }

    public static DateTime ConvertUTCtoCST(DateTime utc) =>
        TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utc, DateTimeKind.Utc), Central);

    public static DateTime ConvertCSTtoUTC(DateTime cst) =>
        TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(cst, DateTimeKind.Unspecified), Central);

    public static DateTime ProtobufTimestampToUTC(Timestamp timestamp) =>
        timestamp is null ? default : timestamp.ToDateTime();
}
