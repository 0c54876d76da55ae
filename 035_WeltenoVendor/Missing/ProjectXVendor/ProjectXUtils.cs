using System;
using System.Collections.Generic;
using ProjectXVendor.API;
using ProjectXVendor.API.REST.Models;
using ProjectXVendor.API.REST.Requests;
using TradingPlatform.BusinessLayer;

namespace ProjectXVendor;

/// <summary>
/// The gateway's servers and the conversions between its values and the core's, written from ProjectXVendor's and
/// ProjectXClient's callers.
/// </summary>
internal static class ProjectXUtils
{
    /// <summary>A gateway the "Server" setting offers: its REST address and its market and user hubs.</summary>
    internal sealed record ProjectXServer(string Name, string RestEndpoint, string MarketRTD, string UserRTD);

    /// <summary>
    /// The servers of the "Server" setting. The repository holds neither their names beyond those the vendor's rules
    /// name nor their addresses, so the addresses are placeholders; a setting (the tests) adds a server.
    /// </summary>
    internal static readonly List<ProjectXServer> AvailableServers = new()
    {
        new ProjectXServer("ProjectX", "https://api.projectx.example", "https://rtc.projectx.example/hubs/market", "https://rtc.projectx.example/hubs/user"),
        new ProjectXServer("LorbezaX", "https://api.lorbezax.example", "https://rtc.lorbezax.example/hubs/market", "https://rtc.lorbezax.example/hubs/user"),
        new ProjectXServer("ZenvoMex", "https://api.zenvomex.example", "https://rtc.zenvomex.example/hubs/market", "https://rtc.zenvomex.example/hubs/user"),
        new ProjectXServer("TelviFen", "https://api.telvifen.example", "https://rtc.telvifen.example/hubs/market", "https://rtc.telvifen.example/hubs/user"),
    };

    internal static ProjectXClientSettings CreateClientSettings(string restEndpoint, string marketRtd, string userRtd)
        => new(restEndpoint, marketRtd, userRtd);

    internal static OrderStatus GetOrderStatus(this ProjectXOrderStatus status) => status switch
    {
        ProjectXOrderStatus.Open or ProjectXOrderStatus.Pending => OrderStatus.Opened,
        ProjectXOrderStatus.Filled => OrderStatus.Filled,
        ProjectXOrderStatus.Cancelled or ProjectXOrderStatus.Expired => OrderStatus.Cancelled,
        ProjectXOrderStatus.Rejected => OrderStatus.Refused,
        _ => OrderStatus.Unspecified
    };

    /// <summary>The core's order type of a gateway order type (the ids PlaceOrder reads back).</summary>
    internal static string GetOrderTypeId(this ProjectXOrderType orderType) => orderType switch
    {
        ProjectXOrderType.Limit or ProjectXOrderType.JoinBid or ProjectXOrderType.JoinAsk => "Limit",
        ProjectXOrderType.Stop or ProjectXOrderType.StopLimit => "Stop",
        ProjectXOrderType.TrailingStop => "Tr.stop",
        _ => "Market"
    };

    /// <summary>
    /// The bar unit and count of the history request: 1 second, 2 minute, 3 hour, 4 day, 5 week, 6 month; tick
    /// aggregations and other periods ask one-minute bars.
    /// </summary>
    internal static (int unit, int unitNumber) GetAggregationData(this HistoryAggregation aggregation)
    {
        var period = aggregation.GetPeriod;
        return period.BasePeriod switch
        {
            BasePeriod.Second => (1, period.PeriodMultiplier),
            BasePeriod.Minute => (2, period.PeriodMultiplier),
            BasePeriod.Hour => (3, period.PeriodMultiplier),
            BasePeriod.Day => (4, period.PeriodMultiplier),
            BasePeriod.Week => (5, period.PeriodMultiplier),
            BasePeriod.Month => (6, period.PeriodMultiplier),
            _ => (2, 1)
        };
    }
}
