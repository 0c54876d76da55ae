/*
 * Holds shared pieces of the vendor: relative REST paths, two request throttles, and spot limit
 * and market order types. A caller runs RateLimiter.Wait before a request; it counts calls per
 * time window and blocks the thread once the count passes the limit. The order types build a new
 * order's settings list from the platform base list, adding options based on the symbol looked up
 * through the spot REST API.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using KuCoinVendor.Spot;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Common;

internal class Endpoints
{
    internal const string Balance = "/account/balance";
    internal const string TradeOrders = "/spotMarket/tradeOrders";
    internal const string AdvancedOrders = "/spotMarket/advancedOrders";
}

internal class RateLimits
{
    public RateLimiter FillsHistory => fillsHistory;

    public RateLimiter OrderHistory => orderHistory;

    /// <summary>
    /// Each limiter keeps its own count and window, so fills and order history requests are
    /// throttled separately.
    /// </summary>
    readonly RateLimiter fillsHistory = new(9, TimeSpan.FromSeconds(3));
    readonly RateLimiter orderHistory = new(30, TimeSpan.FromSeconds(3));
}

class RateLimiter
{
    readonly int requestLimit;
    readonly TimeSpan timeLimit;

    int requestCount;
    DateTime windowStart;
    readonly object syncRoot = new();

    public RateLimiter(int requestLimit, TimeSpan timeLimit)
    {
        this.requestLimit = requestLimit;
        this.timeLimit = timeLimit;
    }

    /// <summary>
    /// The sleep happens inside the lock, so every other caller of this limiter waits behind it.
    /// Trace for limit 9 over 3 s: the first call finds windowStart far in the past and resets; ten
    /// calls bring the count to 10; the eleventh sees 10 &gt; 9, sleeps until 3 s after
    /// windowStart, then opens a new window counting itself as 1.
    /// </summary>
    public void Wait(CancellationToken ct)
    {
        lock (syncRoot)
        {
            DateTime now = Core.Instance.TimeUtils.DateTimeUtcNow;

            if (requestCount > requestLimit)
            {
                TimeSpan passed = now - windowStart;

                if (passed < timeLimit)
                    Task.Delay(timeLimit - passed).Wait(ct);

                requestCount = 0;
                // The clock is read again because now is stale after the sleep.
                windowStart = Core.Instance.TimeUtils.DateTimeUtcNow;
            }
            else if (now - windowStart > timeLimit)
            {
                requestCount = 0;
                windowStart = now;
            }

            requestCount++;
        }
    }
}

class SpotLimitOrderType : LimitOrderType
{
    readonly SpotRestApi api;

    public SpotLimitOrderType(SpotRestApi api, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        Usage = OrderTypeUsage.ManualTrading | OrderTypeUsage.AlgoStrategy;
        this.api = api;
    }

    public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
    {
        IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);

        // Post-only and trade mode need a resolved symbol; hidden, iceberg and remark are added
        // either way.
        if (((ISymbolProvider)api).TryGetSymbol(parameters.SymbolId, out SymbolInfoBase symbol))
        {
            if (parameters.Symbol.SymbolType != SymbolType.Swap)
                OrderSettingsHelper.AddPostOnly(settings, false);


            if (api.IsMarginAvailable(symbol))
                OrderSettingsHelper.AddTradeMode(settings, SettingNames.TradeMode);
        }


        OrderSettingsHelper.AddHidden(settings, false);
        OrderSettingsHelper.AddIceberg(settings, false, 0d);
        OrderSettingsHelper.AddRemark(settings);

        return settings;
    }
}

class SpotMarketOrderType : MarketOrderType
{
    readonly SpotRestApi api;

    public SpotMarketOrderType(SpotRestApi api, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        Usage = OrderTypeUsage.ManualTrading | OrderTypeUsage.AlgoStrategy;
        this.api = api;
    }

    public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
    {
        IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);

        if (((ISymbolProvider)api).TryGetSymbol(parameters.SymbolId, out SymbolInfoBase symbol))
        {
            if (api.IsMarginAvailable(symbol))
                OrderSettingsHelper.AddTradeMode(settings, SettingNames.TradeMode);
        }

        OrderSettingsHelper.AddRemark(settings);
        return settings;
    }
}
