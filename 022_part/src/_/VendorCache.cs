/*
 * Holds per-connection Binance state in memory: exchange metadata, market-data snapshots keyed by
 * symbol, account, order and position data, leverage and margin settings, and per-symbol trade
 * storages. Most collections are created once in the constructor and only emptied by Dispose, so
 * callers share and mutate the same dictionary instances. Setting ExchangeInfo rebuilds the
 * Symbols and Assets lookups from it. Ticker and symbol-price data come from loader delegates
 * wrapped in updatable data sources. Plain Dictionary instances are used everywhere except
 * OpenInterest and LastStorages, which are concurrent.
 */
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

namespace 낙
{
    internal class VendorCache : IDisposable
    {
        private BinanceExchangeInfo exchangeInfo;
        public BinanceExchangeInfo ExchangeInfo
        {
            get => exchangeInfo;
            // Assigning null stores null but leaves the previous Symbols and Assets dictionaries
            // as they were.
            set
            {
                exchangeInfo = value;

                if (exchangeInfo is null)
                    return;

                // ToDictionary throws on duplicate symbol names, and the exception leaves the
                // setter after exchangeInfo has already been replaced.
                Symbols = exchangeInfo.Symbols.ToDictionary(symbol => symbol.Name, symbol => symbol);
                // Every symbol contributes its base and quote asset. Distinct by name keeps the
                // first occurrence, so if an asset appears as the base with precision 8 in an
                // earlier symbol and as the quote with precision 2 in a later one, precision 8 is
                // kept.
                Assets = exchangeInfo.Symbols.SelectMany(symbol =>
                    new BinanceAsset[]
                    {
                        new BinanceAsset() {Name = symbol.BaseAsset, Precision = symbol.BaseAssetPrecision},
                        new BinanceAsset() {Name = symbol.QuoteAsset, Precision = symbol.QuoteAssetPrecision}
                    })
                    .Distinct(BinanceAsset.NameEqualityComparer)
                    .ToDictionary(asset => asset.Name, asset => asset);
            }
        }

        private IDictionary<string, BinanceSymbol> symbols;
        public IDictionary<string, BinanceSymbol> Symbols
        {
            get => symbols;
            private set => symbols = value;
        }

        private IDictionary<string, BinanceAsset> assets;
        public IDictionary<string, BinanceAsset> Assets
        {
            get => assets;
            private set => assets = value;
        }

        private readonly SubscriptionsCache subscriptions;
        public SubscriptionsCache Subscriptions => subscriptions;

        private readonly UpdatableDataSource<BinanceTicker[]> tickerSource;
        public UpdatableDataSource<BinanceTicker[]> TickerSource => tickerSource;

        private readonly UpdatableDataSource<BinanceSymbolPriceTicker[]> symbolPriceSource;
        public UpdatableDataSource<BinanceSymbolPriceTicker[]> SymbolPriceSource => symbolPriceSource;

        private readonly IDictionary<string, BinanceTicker> tickers;
        public IDictionary<string, BinanceTicker> Tickers => tickers;

        private readonly IDictionary<string, BinanceTrade> lastTrade;
        public IDictionary<string, BinanceTrade> LastTrade => lastTrade;

        private readonly IDictionary<string, BinancePremiumIndex> premiumIndices;
        public IDictionary<string, BinancePremiumIndex> PremiumIndices => premiumIndices;

        private CrossRateCache crossRate;
        /// <summary>
        /// Created on first access and reused on later reads.
        /// </summary>
        public CrossRateCache CrossRate => crossRate ?? (crossRate = new CrossRateCache());


        private BinanceListenKey listenKey;
        public BinanceListenKey ListenKey
        {
            get => listenKey;
            set => listenKey = value;
        }

        private BinanceAccountInformation accountInfo;
        public BinanceAccountInformation AccountInfo
        {
            get => accountInfo;
            set => accountInfo = value;
        }

        private IDictionary<string, BinanceOrder> orders;
        public IDictionary<string, BinanceOrder> Orders
        {
            get => orders;
            set => orders = value;
        }

        private readonly IDictionary<string, BinancePosition> positions;
        public IDictionary<string, BinancePosition> Positions => positions;

        /// <summary>
        /// Filters Positions with 낙넉.낒 and builds a new array on each read; the collection
        /// expression yields an empty array when Positions is null.
        /// </summary>
        public BinancePosition[] OpenedPositions => Positions?.Values.Where(p => 낙넉.낒(p)).ToArray() ?? [];

        private readonly IDictionary<string, int> currentLeverage;
        public IDictionary<string, int> CurrentLeverage => currentLeverage;

        private readonly IDictionary<string, string> currentMarginType;
        public IDictionary<string, string> CurrentMarginType => currentMarginType;

        private readonly IDictionary<string, BinanceLeverageInfo> leverageInfo;
        public IDictionary<string, BinanceLeverageInfo> LeverageInfo => leverageInfo;

        private BinanceUserRebatesInfo rebatesInfo;
        public BinanceUserRebatesInfo RebatesInfo
        {
            get => rebatesInfo;
            set => rebatesInfo = value;
        }

        /// <summary>
        /// A concurrent dictionary, unlike most maps here, so it can be written from several
        /// threads without external locking.
        /// </summary>
        private readonly ConcurrentDictionary<string, double> openInterest;
        public ConcurrentDictionary<string, double> OpenInterest => openInterest;

        private readonly IDictionary<string, BinanceFundingRate> fundingRate;
        public IDictionary<string, BinanceFundingRate> FundingRate => fundingRate;

        private NettingType nettingType;
        public NettingType NettingType
        {
            get => nettingType;
            set => nettingType = value;
        }

        private string marginMode;
        public string MarginMode
        {
            get => marginMode;
            set => marginMode = value;
        }

        private IDictionary<string, BinanceAssetIndex> assetIndices;
        public IDictionary<string, BinanceAssetIndex> AssetIndices
        {
            get => assetIndices;
            set => assetIndices = value;
        }

        private HashSet<string> crossMarginPairs;
        public HashSet<string> CrossMarginPairs
        {
            get => crossMarginPairs;
            set => crossMarginPairs = value;
        }

        private BinanceIsolatedMarginAccountInformation isolatedMarginAccountInformation;
        public BinanceIsolatedMarginAccountInformation IsolatedMarginAccountInformation
        {
            get => isolatedMarginAccountInformation;
            set => isolatedMarginAccountInformation = value;
        }

        private IDictionary<string, BinanceIsolatedMarginSymbol> isolatedMarginSymbols;
        public IDictionary<string, BinanceIsolatedMarginSymbol> IsolatedMarginSymbols
        {
            get => isolatedMarginSymbols;
            set => isolatedMarginSymbols = value;
        }

        private readonly IDictionary<string, Level1Quote> level1;
        public IDictionary<string, Level1Quote> Level1 => level1;

        private readonly IDictionary<string, BinanceBar> lastBar;
        public IDictionary<string, BinanceBar> LastBar => lastBar;

        private readonly IDictionary<string, DateTime> lastGeneratedTradeTime;
        public IDictionary<string, DateTime> LastGeneratedTradeTime => lastGeneratedTradeTime;

        private readonly IDictionary<long, string> positionIdByOrderId;
        public IDictionary<long, string> PositionIdByOrderId => positionIdByOrderId;

        /// <summary>
        /// One quote storage per symbol, added through AddLastStorage.
        /// </summary>
        private readonly ConcurrentDictionary<string, QuotesInMemoryStorage<Last>> lastStorages;
        public ConcurrentDictionary<string, QuotesInMemoryStorage<Last>> LastStorages => lastStorages;

        private IDictionary<string, BinanceSymbolConfiguration> symbolsConfiguration;
        public IDictionary<string, BinanceSymbolConfiguration> SymbolsConfiguration
        {
            get => symbolsConfiguration;
            set => symbolsConfiguration = value;
        }

        /// <summary>
        /// Static, so the set is shared by every VendorCache instance, and Dispose does not clear
        /// it.
        /// </summary>
        private static readonly HashSet<string> closedOrders = [];
        public static HashSet<string> ClosedOrders => closedOrders;

        /// <summary>
        /// Symbols, Assets and IsolatedMarginSymbols are not created here and stay null until
        /// assigned, which is why Dispose clears them with null-conditional calls.
        /// </summary>
        public VendorCache(Func<CancellationToken, BinanceTicker[]> tickerLoader,
            Func<CancellationToken, BinanceSymbolPriceTicker[]> symbolPriceLoader)
        {
            // Initialized here so Dispose can clear it without a null check, as long as no caller
            // assigns null through the public setter.
            symbolsConfiguration = new Dictionary<string, BinanceSymbolConfiguration>();

            subscriptions = new SubscriptionsCache();
            // The ticker source is given 5 seconds and the symbol-price source 15 seconds as their
            // TimeSpan arguments.
            tickerSource = new UpdatableDataSource<BinanceTicker[]>(tickerLoader, TimeSpan.FromSeconds(5d));
            symbolPriceSource = new UpdatableDataSource<BinanceSymbolPriceTicker[]>(symbolPriceLoader, TimeSpan.FromSeconds(15d));

            tickers = new Dictionary<string, BinanceTicker>();
            lastTrade = new Dictionary<string, BinanceTrade>();
            premiumIndices = new Dictionary<string, BinancePremiumIndex>();
            Orders = new Dictionary<string, BinanceOrder>();
            positions = new Dictionary<string, BinancePosition>();
            currentLeverage = new Dictionary<string, int>();
            currentMarginType = new Dictionary<string, string>();
            leverageInfo = new Dictionary<string, BinanceLeverageInfo>();
            openInterest = new ConcurrentDictionary<string, double>();
            fundingRate = new Dictionary<string, BinanceFundingRate>();
            level1 = new Dictionary<string, Level1Quote>();
            lastBar = new Dictionary<string, BinanceBar>();
            lastGeneratedTradeTime = new Dictionary<string, DateTime>();
            positionIdByOrderId = new Dictionary<long, string>();
            lastStorages = new ConcurrentDictionary<string, QuotesInMemoryStorage<Last>>();
        }

        public void AddLastStorage(string symbol)
        {
            // The check avoids allocating a storage when one already exists. TryAdd still covers
            // two callers passing the check at once: the second storage is discarded, so an
            // existing storage is never replaced.
            if (LastStorages.ContainsKey(symbol))
                return;

            // Each storage is built with a one-minute TimeSpan.
            _ = LastStorages.TryAdd(symbol,
                new QuotesInMemoryStorage<Last>(TimeSpan.FromMinutes(1d)));
        }

        /// <summary>
        /// Empties the collections and disposes Subscriptions and CrossRate, but the collection
        /// instances stay allocated for reuse. Tickers, AssetIndices, CrossMarginPairs and the
        /// static ClosedOrders are not cleared.
        /// </summary>
        public void Dispose()
        {
            Symbols?.Clear();
            Assets?.Clear();
            // Subscriptions is readonly and always set in the constructor, so unlike Symbols,
            // Assets and IsolatedMarginSymbols it needs no null check.
            Subscriptions.Dispose();
            LastTrade.Clear();
            PremiumIndices.Clear();
            CrossRate?.Dispose();
            Orders.Clear();
            Positions.Clear();
            CurrentLeverage.Clear();
            CurrentMarginType.Clear();
            LeverageInfo.Clear();
            OpenInterest.Clear();
            FundingRate.Clear();
            IsolatedMarginSymbols?.Clear();
            Level1.Clear();
            LastBar.Clear();
            LastGeneratedTradeTime.Clear();
            PositionIdByOrderId.Clear();
            LastStorages.Clear();
            SymbolsConfiguration.Clear();
        }
    }
}
