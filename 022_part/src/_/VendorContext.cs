/*
 * Bundles what one vendor connection needs: its name, a VendorCache built from the given ticker
 * and symbol-price loaders, connection and vendor settings, a user activity observer, a
 * cancellation token and a debug logger. Dispose releases the cache and, when possible, the
 * logger.
 */
using StreamConnectionManager.Abstractions;
using System;
using System.Threading;

namespace 낙
{
    internal class VendorContext : IDisposable
    {
        private string vendorName;
        public string VendorName
        {
            get => vendorName;
            set => vendorName = value;
        }

        private readonly VendorCache cache;

        public VendorCache Cache { get => cache; }


        private readonly BinanceConnectionInfo connectionSettings;
        public BinanceConnectionInfo ConnectionSettings
        {
            get => connectionSettings;
            init => connectionSettings = value;
        }

        private readonly BinanceVendorSettings settings;
        public BinanceVendorSettings Settings
        {
            get => settings;
            init => settings = value;
        }


        private UserActivityObserver userActivityObserver;
        public UserActivityObserver UserActivityObserver
        {
            get => userActivityObserver;
            set => userActivityObserver = value;
        }

        private CancellationToken connectionCancellation;
        public CancellationToken ConnectionCancellation { get => connectionCancellation; set => connectionCancellation = value; }

        private IDebugLogger logger;
        public IDebugLogger Logger { get => logger; set => logger = value; }

        /// <summary>
        /// True only when rebate info has been loaded and reports both a new user and working
        /// rebates; missing info gives false.
        /// </summary>
        public bool IsRebateWorking
        {
            get
            {
                var userInfo = Cache.RebatesInfo;
                return userInfo != null && userInfo.IsNewUser && userInfo.IsRebateWorking;
            }
        }

        public VendorContext(
            Func<CancellationToken, BinanceAPI.Models.MarketData.BinanceTicker[]> tickerLoader,
            Func<CancellationToken, BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[]> symbolPriceLoader)
        {
            cache = new(tickerLoader, symbolPriceLoader);
            // Default settings are set here, but an object initializer can still replace them
            // through the init accessor, because initializers run after the constructor.
            // ConnectionSettings gets no default and stays null unless initialized.
            Settings = new();
        }

        public void Dispose()
        {
            // The logger is disposed only if its runtime type implements IDisposable.
            Cache.Dispose();
            (Logger as IDisposable)?.Dispose();
        }
    }
}
