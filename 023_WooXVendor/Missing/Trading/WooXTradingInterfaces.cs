using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace WooXVendor.API
{
    // The private stream's handlers (WooXApiClient.Subscribe/Unsubscribe take them).
    internal delegate void WooXExecutionReportHandler(WooXExecutionReport report);
    internal delegate void WooXAlgoOrderHandler(Models.WooXAlgoOrder algoOrder);
    internal delegate void WooXPositionHandler(WooXPositionUpdate position);
    internal delegate void WooXBalanceUpdateHandler(WooXBalanceUpdate balanceUpdate);
    internal delegate void WooXAccountInfoHandler(global::WooXVendor.API.Models.WooXAccountInfo accountInfo);

    /// <summary>The balances the vendor's balance calculators read.</summary>
    internal interface IWooXBalanceProvider
    {
        double? GetAvailableBalance(Asset asset, OrderRequestParameters parameters);
    }

    /// <summary>The vendor's caches the balance calculators read (tokens, positions, open orders).</summary>
    internal interface IWooXTradingCache
    {
        bool TryGetTokenInfo(string token, out WooXTokenInfo tokenInfo);

        IEnumerable<global::WooXVendor.Models.Private.WooXPosition> GetPositions(WooXTokenInfo tokenInfo);

        WooXCachedValue<global::WooXVendor.Models.Private.WooXPositionInfo[]> GetPositionsSnapshot();

        IEnumerable<MessageOpenOrder> GetOpenOrders(WooXTokenInfo tokenInfo);
    }

    /// <summary>A value with the time it was taken.</summary>
    internal class WooXCachedValue<T>
    {
        public WooXCachedValue(T value, DateTime time)
        {
            this.Value = value;
            this.Time = time;
        }

        public T Value { get; }
        public DateTime Time { get; }
    }

    /// <summary>The symbols' tickers (close and mark prices), read on the vendor's timer.</summary>
    internal interface IWooXTickersProvider
    {
        WooXTickerInfo[] GetTickers(CancellationToken token, out string error);
    }

    /// <summary>
    /// The balance calculator of a futures symbol's order (created by the vendor's private CreateBalanceCalculator,
    /// which nothing in the part calls): it holds the vendor's balances; the core's calculator defaults do the rest.
    /// </summary>
    internal class WooXFuturesBalanceCalculator : IBalanceCalculator
    {
        protected readonly IWooXBalanceProvider Provider;

        public WooXFuturesBalanceCalculator(IWooXBalanceProvider provider) => this.Provider = provider;

        public void Dispose()
        {
        }
    }

    /// <summary>The swap (perpetual) symbols' calculator: as the futures one.</summary>
    internal class WooXSwapBalanceCalculator : WooXFuturesBalanceCalculator
    {
        public WooXSwapBalanceCalculator(IWooXBalanceProvider provider) : base(provider)
        {
        }
    }
}
