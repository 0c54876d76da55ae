/*
 * Bridges a market-data feed connection to the trading platform's Vendor API. Instrument profiles
 * are turned into platform symbols, cached in symbolsCache, and any new exchanges and assets are
 * announced as they are seen. History requests become candle symbols and time-split candle or
 * time-and-sale queries; live subscriptions go to the same connection, whose callbacks are
 * converted into DayBar, Quote, DOM, Level2 and Last messages. Sizes and volumes are divided by
 * per-symbol lotSizes, and every outgoing message passes through PublishMessage.
 * instrumentProfileProvider and candleSymbolFactory are not assigned in the constructor, so they
 * must be set before any symbol or history method runs.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using com.dxfeed.ipf;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using DxFeedVendor.API.REST;
using DxFeedVendor.Utils;

namespace 낙
{
    /// <summary>
    /// Base vendor holding the shared caches and registration sets; CreateSymbols,
    /// RegisterExchangesAndAssets, GetAvailableDerivatives and RegisterUnderlyingSymbol are
    /// virtual, so derived vendors can change how profiles become symbols.
    /// </summary>
    internal class DxFeedVendorBase : Vendor, 냡.냡냓
    {
        public bool ApplyStocksLotSize { get; set; } = true;

        /// <summary>
        /// Only applied to candle symbols whose period is a day or longer; LoadCandles passes null
        /// for shorter periods.
        /// </summary>
        internal 낙낤 CandleClosePriceType { get; set; }
        /// <summary>
        /// Combined with the cached symbol in SubscribeSymbol to choose the exchange for a Level2
        /// subscription; when that choice yields null, no book subscription is made.
        /// </summary>
        internal 낙냭 DomAggregationType { get; set; }

        /// <summary>
        /// When true, GetHistoryMetadata advertises two history aggregations instead of three,
        /// leaving out the middle one.
        /// </summary>
        internal bool UseTick1DataforNTicksBars { get; set; }

        /// <summary>
        /// Raised by PublishMessage before the base PushMessage, so these listeners see each
        /// message first; if a listener throws, the base push for that message is skipped and the
        /// exception is only logged.
        /// </summary>
        public event Action<Message> PushMessage2;

        /// <summary>
        /// Created once in the constructor with all feed callbacks attached; readonly, so
        /// reconnecting reuses the same object.
        /// </summary>
        protected readonly 냡.냡냳 connection;
        protected System.Net.NetworkInformation.Ping ping;
        /// <summary>
        /// Source of instrument profiles for every lookup and search here; it has to be assigned
        /// before GetNonFixedSymbol, SearchSymbols, FindSymbol and the option or futures methods
        /// are used.
        /// </summary>
        protected 냡.냡냨 instrumentProfileProvider;
        /// <summary>
        /// Turns symbol ids plus period and history-type attributes into the feed's candle symbols
        /// for history and subscriptions.
        /// </summary>
        protected 냡.냡낱 candleSymbolFactory;

        /// <summary>
        /// Exchange ids already announced; RegisterExchangesAndAssets adds to it so each exchange
        /// is published once.
        /// </summary>
        protected readonly HashSet<string> knownExchangeIds;
        /// <summary>
        /// Asset (currency) ids already announced; works the same way as knownExchangeIds.
        /// </summary>
        protected readonly HashSet<string> knownAssetIds;
        /// <summary>
        /// Symbols for which SubscribeSymbol shows the one-time underlying-asset notice; filled by
        /// RegisterUnderlyingSymbol.
        /// </summary>
        protected readonly HashSet<string> underlyingAssetSymbolIds;
        /// <summary>
        /// Symbols for which SubscribeSymbol shows the one-time options-underlying notice; filled
        /// by RegisterUnderlyingSymbol.
        /// </summary>
        protected readonly HashSet<string> optionsUnderlyingAssetSymbolIds;
        /// <summary>
        /// Ids created by LoadFuturesSymbols; the summary handler uses them to choose between
        /// previous close and previous settlement.
        /// </summary>
        protected readonly HashSet<string> futuresSymbolIds;
        /// <summary>
        /// Symbols that have produced order-book events; once a symbol is here, the quote handler
        /// stops publishing its synthetic one-level DOM. Nothing in this class removes entries.
        /// </summary>
        protected readonly HashSet<string> symbolsWithOrderBook;

        /// <summary>
        /// Keyed by symbol id; every creation path overwrites the entry, so the latest created
        /// symbol for an id wins.
        /// </summary>
        protected readonly Dictionary<string, MessageSymbol> symbolsCache;
        /// <summary>
        /// Divisor applied to sizes and volumes. History looks it up by symbol.Name and live events
        /// by symbolId; CreateSymbol sets Name to the id, so both keys agree. A missing entry means
        /// 1.0, or no division at all in the quote and trade paths.
        /// </summary>
        protected readonly Dictionary<string, double> lotSizes;
        /// <summary>
        /// Each notice flag is cleared after its first display, so the notice appears once per
        /// vendor instance and not once per symbol.
        /// </summary>
        protected bool showUnderlyingAssetNotice = true;
        protected bool showOptionsUnderlyingAssetNotice = true;

        /// <summary>
        /// Last Last-message time published per symbol, used to keep live trade times strictly
        /// increasing.
        /// </summary>
        private readonly Dictionary<string, DateTime> lastTradeTimes;

        private const string EuSuffix = "_EU";


        /// <summary>
        /// Attaches the OnFeedEvent overloads to the connection; each cast picks the matching
        /// connection overload and, through the delegate type, the matching OnFeedEvent signature.
        /// </summary>
        public DxFeedVendorBase()
        {
            this.connection = new 냡.냡냳();
            this.connection.낿((냡.냡냔)this.OnFeedEvent);
            this.connection.낿((냡.냡냦)this.OnFeedEvent);
            this.connection.낿((Action<string, IDxQuote>)this.OnFeedEvent);
            this.connection.낿((냡.냡넃)this.OnFeedEvent);
            this.connection.낿((Action<string, IDxTimeAndSale>)this.OnFeedEvent);
            this.ping = new Ping();
            this.symbolsCache = new Dictionary<string, MessageSymbol>();
            this.lotSizes = new Dictionary<string, double>();

            this.knownExchangeIds = new HashSet<string>();
            this.knownAssetIds = new HashSet<string>();
            this.underlyingAssetSymbolIds = new HashSet<string>();
            this.optionsUnderlyingAssetSymbolIds = new HashSet<string>();
            this.futuresSymbolIds = new HashSet<string>();
            this.symbolsWithOrderBook = new HashSet<string>();

            this.lastTradeTimes = new Dictionary<string, DateTime>();
        }

        /// <summary>
        /// Reports only the connection's own state and round-trip time; no network ping is sent
        /// here.
        /// </summary>
        public override PingResult Ping()
        {
            return new PingResult()
            {
                State = this.connection.IsConnected ? PingEnum.Ok : PingEnum.Fail,
                RoundTripTime = this.connection.RoundtripTime
            };
        }

        /// <summary>
        /// Detaches the feed callbacks before the connection's own disconnect call, then lets the
        /// base class finish.
        /// </summary>
        public override void Disconnect()
        {
            if (this.connection != null)
            {
                this.connection.낒((냡.냡냔)this.OnFeedEvent);
                this.connection.낒((냡.냡냦)this.OnFeedEvent);
                this.connection.낒((Action<string, IDxQuote>)this.OnFeedEvent);
                this.connection.낒((Action<string, IDxTimeAndSale>)this.OnFeedEvent);
                this.connection.낿();
            }

            base.Disconnect();
        }


        /// <summary>
        /// Two fixed platform rules: the first is disabled and the second carries the value 16.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var result = new List<MessageRule> { new MessageRule { Name = a.z.낚낵(), Value = false }};
            result.Add(new MessageRule
            {
                Name = a.z.낚났(),
                Value = 16
            });

            return result;
        }

        /// <summary>
        /// Market, limit and stop orders are offered, each with IOC as the only time-in-force.
        /// </summary>
        public override IList<TradingPlatform.BusinessLayer.OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            IList<TradingPlatform.BusinessLayer.OrderType> result = new List<TradingPlatform.BusinessLayer.OrderType>();
            result.Add(new MarketOrderType(new[] { TimeInForce.IOC }));
            result.Add(new LimitOrderType(new[] { TimeInForce.IOC }));
            result.Add(new StopOrderType(new[] { TimeInForce.IOC }));
            return result;
        }

        /// <summary>
        /// Loads every contract for the single requested root and returns the MessageSymbol results
        /// as MessageSymbolInfo.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            var result = new List<MessageSymbolInfo>();
            result.AddRange(this.LoadFuturesSymbols(new[] { requestParameters.Root }, true, requestParameters.CancellationToken));
            return result;
        }

        /// <summary>
        /// Fetches the profiles for the given roots, copies multipliers into future options, builds
        /// symbols, caches them, registers exchanges and assets, links options to their root
        /// future, and records every id in futuresSymbolIds.
        /// </summary>
        protected IList<MessageSymbol> LoadFuturesSymbols(string[] roots, bool loadAll, CancellationToken token)
        {
            var result = new List<MessageSymbol>();
            var futuresAndOptions = this.instrumentProfileProvider.낿(roots, loadAll, token);
            // Groups profiles by product, with a null product treated as empty. A future option
            // then finds the group whose product equals its own symbol. GroupBy keys are unique,
            // so ToDictionary cannot hit a duplicate key.
            var ipfGroupByKey = futuresAndOptions.GroupBy(x => x.GetProduct() ?? string.Empty).ToDictionary(x => x.Key);
            foreach (var instrumentProfile in futuresAndOptions)
            {
                // If symbol is future option -> retrieve multiplier from corresponding future contract.
                if (instrumentProfile.GetTypeName() == a.z.낺낦() && ipfGroupByKey.TryGetValue(instrumentProfile.GetSymbol(), out var group))
                {
                    // Only the first profile in the group is used, and the multiplier is changed
                    // before CreateSymbols runs, so it affects the quoting type and the multiplier
                    // info entry.
                    var ipf = group.FirstOrDefault();
                    if (ipf != null)
                        instrumentProfile.SetMultiplier(ipf.GetMultiplier());
                }


                foreach (var symbol in this.CreateSymbols(instrumentProfile))
                {
                    this.symbolsCache[symbol.Id] = symbol;
                    // Runs once per created symbol for the same profile; the known-id sets prevent
                    // duplicate announcements.
                    this.RegisterExchangesAndAssets(instrumentProfile);
                    if (symbol.FutureContractType == FutureContractType.Options)
                    {
                        // An option-type future is linked to the symbol found for its root;
                        // FindSymbol also caches and registers that symbol.
                        var optionFuture = FindSymbol(symbol.Root, token);
                        if (optionFuture is { })
                        {
                            냡.냡냥.낿(symbol, optionFuture.Id);
                        }
                    }
                    result.Add(symbol);
                    this.futuresSymbolIds.Add(symbol.Id);
                }
            }
            return result;
        }

        /// <summary>
        /// Serves from the cache first. Otherwise the id is parsed as a candle symbol so that any
        /// attributes are stripped, and the profile is fetched by base symbol. The symbol whose id
        /// matches exactly is chosen, and the first created symbol is used when none does. If no
        /// profile is found, the base implementation is used.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            if (this.symbolsCache.ContainsKey(requestParameters.SymbolId))
                return this.symbolsCache[requestParameters.SymbolId];

            var candleSymbol = CandleSymbol.ValueOf(requestParameters.SymbolId);
            var futuresOrOption = this.instrumentProfileProvider.낒(candleSymbol.BaseSymbol, requestParameters.CancellationToken);
            if (futuresOrOption != null)
            {
                var symbols = this.CreateSymbols(futuresOrOption);
                // CreateSymbols can return several exchange variants of one profile; the exact id
                // keeps a request for one variant from resolving to another.
                var symbolInfo = symbols.FirstOrDefault(x => x.Id == requestParameters.SymbolId) ?? symbols.FirstOrDefault();
                this.symbolsCache[symbolInfo.Id] = symbolInfo;
                this.RegisterExchangesAndAssets(futuresOrOption);
                // Besides caching, this path marks underlying symbols for the subscription
                // notices, which LoadFuturesSymbols does not do.
                this.RegisterUnderlyingSymbol(symbolInfo);
                if (symbolInfo.FutureContractType == FutureContractType.Options)
                {
                    var optionFuture = FindSymbol(symbolInfo.Root, requestParameters.CancellationToken);
                    if (optionFuture is { })
                    {
                        냡.냡냥.낿(symbolInfo, optionFuture.Id);
                    }
                }

                return symbolInfo;
            }
            
            return base.GetNonFixedSymbol(requestParameters);
        }

        /// <summary>
        /// Runs two provider searches, one with the raw filter and one with a fixed prefix in front
        /// of it, and merges them. An empty filter returns no results without querying. Matching
        /// symbols are returned but not added to symbolsCache.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var result = new List<MessageSymbolInfo>();

            if (string.IsNullOrEmpty(requestParameters.FilterName))
                return result;

            var futuresOrOption = this.instrumentProfileProvider.낿(requestParameters.FilterName, requestParameters.ExchangeIds.ToArray(), requestParameters.CancellationToken);
            futuresOrOption.AddRange(this.instrumentProfileProvider.낿(a.z.넌납() + requestParameters.FilterName, requestParameters.ExchangeIds.ToArray(), requestParameters.CancellationToken));
            foreach (var ipf in futuresOrOption)
            {
                var symbolType = 냡.냡냥.낿(ipf);
                // Cancellation is polled only while the result count is a multiple of 100. At
                // count 0 it is checked on every profile until the first symbol is added, and then
                // again near 100, 200 and so on. A profile that adds several symbols can step past
                // a multiple, so the next check may be later.
                if (result.Count % 100 == 0)
                {
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                    {
                        // A cancelled search returns an empty list rather than the partial
                        // results.
                        result.Clear();
                        break;
                    }
                }

                // The type filter runs before registration, so profiles of unrequested types
                // announce no exchanges or assets.
                if (!requestParameters.SymbolTypes.Contains(symbolType))
                    continue;

                this.RegisterExchangesAndAssets(ipf);

                foreach (var symbol in this.CreateSymbols(ipf))
                {
                    result.Add(symbol);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns the strikes of one expiration. The series id carrying the put marker selects put
        /// instruments, and any other id selects all non-put instruments. This matches the id
        /// shapes built in GetOptionSeries.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            var strikes = new List<MessageSymbolInfo>();
            var instruments = this.instrumentProfileProvider.낿(requestParameters.UnderlierId, requestParameters.ExpirationDate, requestParameters.CancellationToken);
            bool isPut = requestParameters.SerieId.Contains(a.z.낚낡());
            foreach (var ipf in instruments)
            {
                var isCorrect = true;
                var instrumentType = 냡.냡냥.낰(ipf);
                if (isPut)
                    isCorrect = instrumentType == 낙너.낒넃넀;
                else
                    isCorrect = instrumentType != 낙너.낒넃넀;

                if (isCorrect)
                {
                    this.RegisterExchangesAndAssets(ipf);
                    // Symbols already cached are reused; newly created ones are returned and
                    // marked as underlyings but are not added to symbolsCache here.
                    if (!this.symbolsCache.TryGetValue(ipf.GetSymbol(), out var messageSymbol))
                    {
                        foreach (var symbol in this.CreateSymbols(ipf))
                        {
                            strikes.Add(symbol);
                            this.RegisterUnderlyingSymbol(symbol);
                        }
                    }
                    else
                    {
                        strikes.Add(messageSymbol);
                        this.RegisterUnderlyingSymbol(messageSymbol);
                    }
                }
            }

            return strikes;
        }

        /// <summary>
        /// For each expiration, emits up to two series: one with the put marker and a name when any
        /// put exists, and one without a marker when any non-put exists. An expiration with both
        /// kinds yields two entries.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            var availableSeries = new List<MessageOptionSerie>();
            var instruments = this.instrumentProfileProvider.낿(requestParameters.UnderlierId, requestParameters.ExchangeId, requestParameters.CancellationToken);
            foreach (var instrument in instruments)
            {
                if (instrument.Instruments.Any(z => 냡.냡냥.낰(z) == 낙너.낒넃넀))
                {
                    availableSeries.Add(new MessageOptionSerie()
                    {
                        ExchangeId = requestParameters.ExchangeId,
                        ExpirationDate = instrument.Date,
                        Id = requestParameters.UnderlierId + a.z.낚낲() + instrument.Date + a.z.낚낡(),
                        UnderlierId = requestParameters.UnderlierId,
                        Name = a.z.낚낕()
                    });
                }

                if (instrument.Instruments.Any(z => 냡.냡냥.낰(z) != 낙너.낒넃넀))
                {
                    availableSeries.Add(new MessageOptionSerie()
                    {
                        ExchangeId = requestParameters.ExchangeId,
                        ExpirationDate = instrument.Date,
                        Id = requestParameters.UnderlierId + a.z.낚낲() + instrument.Date,
                        UnderlierId = requestParameters.UnderlierId,
                    });
                }
            }
            
            return availableSeries;
        }

        public override bool AllowNonFixedList => true;

        /// <summary>
        /// Adds the same fixed exchange id that CreateSymbols assigns to the composite variant, so
        /// those symbols have a matching exchange.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            var exchanges = base.GetExchanges(token);
            exchanges.Add(CreateExchange(a.z.낚낢()));
            return exchanges;
        }

        /// <summary>
        /// Looks up one profile by id, keeps only the first symbol CreateSymbols builds, then
        /// caches and registers it. Returns null when no profile exists.
        /// </summary>
        public MessageSymbolInfo FindSymbol(string symbolId, CancellationToken token)
        {
            var ipf = instrumentProfileProvider.낿(symbolId, token);
            if (ipf == null)
                return null;

            var symbolInfo = this.CreateSymbols(ipf)?.FirstOrDefault();
            if (symbolInfo != null)
            {
                this.symbolsCache[symbolInfo.Id] = symbolInfo;
                this.RegisterExchangesAndAssets(ipf);
                this.RegisterUnderlyingSymbol(symbolInfo);
            }

            return symbolInfo;
        }

        /// <summary>
        /// Describes history capabilities: aggregation names, allowed periods and history types,
        /// and download chunk sizes of 1 day for ticks, 60 days for minutes and 1000 days for days.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var result = new HistoryMetadata();

            result.AllowedAggregations = UseTick1DataforNTicksBars
                ? new[] { a.z.낚낶(), a.z.낚낓() }
                : new[] { a.z.낚낶(), a.z.낚낾(), a.z.낚낓() };
            result.AllowedPeriodsHistoryAggregationTime = 냡.냡낝.낿().ToArray();
            result.AllowedHistoryTypesHistoryAggregationTime = new[] 
            {
                HistoryType.Last,
                HistoryType.Ask, 
                HistoryType.Bid 
            };
            result.AllowedHistoryTypesHistoryAggregationTick = new[]
            {
                HistoryType.Last,
                HistoryType.BidAsk
            };                      

            result.DownloadingStep_Tick = TimeSpan.FromDays(1);
            result.DownloadingStep_Minute = TimeSpan.FromDays(60);
            result.DownloadingStep_Day = TimeSpan.FromDays(1000);

            // Shifts every bar time forward by ten hours and always reports success; a bar at
            // 00:00 becomes 10:00 the same day.
            result.BarTimeCorrectionHandler = (Symbol symbol, DateTime time, out DateTime correctedTime) =>
            {
                correctedTime = time.AddHours(10);
                return true;
            };

            return result;
        }

        /// <summary>
        /// Only symbols already in symbolsCache can load history; an unknown id returns an empty
        /// list. Each aggregation branch builds items and divides volumes by the lot size, which is
        /// 1.0 when no lot size is known.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var result = new List<IHistoryItem>();
            if (!this.symbolsCache.TryGetValue(requestParameters.SymbolId, out var symbol))
                return result;

            var lotSize = this.lotSizes.GetValueOrDefault(symbol.Name, 1.0);
            switch (requestParameters.Aggregation)
            {
                // Tick history of trades: streams time-and-sale records for a tick-1 candle symbol
                // and keeps only valid trades whose price is not NaN.
                case HistoryAggregationTick tick when tick.HistoryType == HistoryType.Last:
                    {
                        var lastCandleSymbolAttribute = 냡.냡냥.낿(tick.HistoryType);
                        var tickCandleSymbolAttribute = 냡.냡냥.낿(Period.TICK1);
                        long lastTicks = 0;
                        var candleSymbol = this.candleSymbolFactory.낿(new 낙넎(requestParameters.SymbolId, symbol.SymbolType,
                            tickCandleSymbolAttribute, lastCandleSymbolAttribute)
                            {IsXNAS = symbol.ExchangeId.Equals(a.z.냔())});
                        foreach (var timeAndSale in this.connection.낭(candleSymbol, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken))
                        {
                            if (timeAndSale.IsValidTrade && !double.IsNaN(timeAndSale.Price))
                            {
                                // A NaN size becomes 0, so such trades still appear, with zero
                                // volume.
                                var size = double.IsNaN(timeAndSale.Size) ? 0.0 : timeAndSale.Size;
                                var item = new HistoryItemLast
                                {
                                    Price = timeAndSale.Price,
                                    Volume = size / lotSize,
                                    TicksLeft = timeAndSale.Time.Ticks,
                                    AggressorFlag = 냡.냡냥.낿(timeAndSale.AggressorFlag)
                                };
                                if (timeAndSale.OpenInterest.HasValue)
                                    item.OpenInterest = timeAndSale.OpenInterest.Value;
                                if (timeAndSale is 냡.냡널 trade)
                                {
                                    // Buyer and seller codes are replaced through the connection's
                                    // lookup table when a match exists; otherwise the raw value,
                                    // including null, is kept.
                                    if (trade.Buyer != null && 냡.냡냰.낒냾냔.TryGetValue(trade.Buyer, out string newBuyer))
                                        item.Buyer = newBuyer;
                                    else
                                        item.Buyer = trade.Buyer;
                                    if (trade.Seller != null && 냡.냡냰.낒냾냔.TryGetValue(trade.Seller, out string newSeller))
                                        item.Seller = newSeller;
                                    else
                                        item.Seller = trade.Seller;
                                }
                                // Tick times are forced to increase strictly. Three trades at tick
                                // T come out as T, T+1 and T+2, and a later trade at T+1 becomes
                                // T+3.
                                if (item.TicksLeft <= lastTicks)
                                    item.TicksLeft = lastTicks + 1;
                                lastTicks = item.TicksLeft;

                                result.Add(item);
                            }
                        }
                        break;
                    }

                // Bid/ask tick history is served only when the request's exchange maps to one
                // particular kind; any other exchange returns an empty list.
                case HistoryAggregationTick tick when tick.HistoryType == HistoryType.BidAsk:
                    {
                        if (냡.냡냥.낿(requestParameters.Symbol.ExchangeId) != 낙냬.낒넃냦)
                            return result;

                        // Bid and ask are loaded as two separate tick-1 candle series and paired
                        // by position. An empty series or a count mismatch is logged and yields no
                        // items at all, because pairing misaligned lists would mix quotes from
                        // different ticks.
                        var bidItems = this.LoadCandles(symbol, requestParameters.Interval, TradingPlatform.BusinessLayer.Period.TICK1, HistoryType.Bid, requestParameters.CancellationToken);
                        if (bidItems.Count == 0)
                        {
                            Core.Instance.Loggers.Log(a.z.낚낻(),
                                LoggingLevel.Error,
                                a.z.냕());
                            return result;
                        }
                        var askItems = this.LoadCandles(symbol, requestParameters.Interval, TradingPlatform.BusinessLayer.Period.TICK1, HistoryType.Ask, requestParameters.CancellationToken);
                        if (askItems.Count == 0)
                        {
                            Core.Instance.Loggers.Log(a.z.낚냐(),
                                LoggingLevel.Error,
                                a.z.냕());
                            return result;
                        }

                        if (askItems.Count != bidItems.Count)
                        {
                            Core.Instance.Loggers.Log(a.z.낚냝(),
                                    LoggingLevel.Error,
                                    a.z.냕());
                            return result;
                        }

                        for (var index = 0; index < askItems.Count; index++)
                        {
                            var ask = askItems[index];
                            var bid = bidItems[index];
                            // Each pair takes its time from the ask candle; bid times are not
                            // compared.
                            result.Add(new HistoryItemTick
                            {
                                Ask = ask.Close,
                                AskSize = ask.Volume / lotSize,
                                Bid = bid.Close,
                                BidSize = bid.Volume / lotSize,
                                TicksLeft = ask.Time.Ticks
                            });
                        }
                        break;
                    }

                case HistoryAggregationTime time:
                    {
                        // For daily bars requested up to within one hour of now, ToTime is moved
                        // five days ahead on the request object itself. This widens the time
                        // filter below, while candles are still loaded for
                        // requestParameters.Interval.
                        if (time.Period.BasePeriod == BasePeriod.Day && Math.Abs(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - requestParameters.ToTime.Ticks) <= TimeSpan.FromHours(1).Ticks)
                            requestParameters.ToTime = requestParameters.ToTime.AddDays(5);

                        foreach (var candle in this.LoadCandles(symbol, requestParameters.Interval, time.Period, time.HistoryType, requestParameters.CancellationToken).Where(x => x.Time >= requestParameters.FromTime && x.Time <= requestParameters.ToTime).ToArray())
                        {
                            // Bars with any NaN-or-default price are dropped instead of being
                            // published as broken bars.
                            if (candle.Open.IsNanOrDefault()
                                || candle.High.IsNanOrDefault()
                                || candle.Low.IsNanOrDefault()
                                || candle.Close.IsNanOrDefault())
                                continue;

                            result.Add(ToHistoryItemBar(candle, lotSize));
                        }
                        break;
                    }

                // Tick bars use a tick period of the requested count. Unlike the time branch, the
                // loaded candles are not filtered by FromTime or ToTime.
                case HistoryAggregationTickBars tick:
                    {
                        var candles = this.LoadCandles(symbol, requestParameters.Interval, new Period(BasePeriod.Tick, tick.TicksCount), tick.HistoryType, requestParameters.CancellationToken);
                        for (var i = 0; i < candles.Count; i++)
                        {
                            var candle = candles[i];
                            if (candle.Open.IsNanOrDefault()
                                || candle.High.IsNanOrDefault()
                                || candle.Low.IsNanOrDefault()
                                || candle.Close.IsNanOrDefault())
                                continue;

                            // Built inline with the same field mapping as ToHistoryItemBar.
                            result.Add(new HistoryItemBar
                            {
                                TicksLeft = candle.Time.Ticks,
                                Open = candle.Open,
                                Close = candle.Close,
                                High = candle.High,
                                Low = candle.Low,
                                Volume = candle.Volume / lotSize,
                                Ticks = candle.Count,
                                OpenInterest = candle.OpenInterest ?? 0
                            });
                        }
                        break;
                    }

                // Any other aggregation type is unsupported and returns an empty list.
                default:
                    return new List<IHistoryItem>();
            }

            return result;
        }

        /// <summary>
        /// Maps one candle to a bar: volume divided by lot size (a lot size of 10 turns 250 into
        /// 25), tick count from the candle count, and a missing open interest stored as 0.
        /// </summary>
        internal static HistoryItemBar ToHistoryItemBar(DxFeedCandlePriceLevel candle, double lotSize)
        {
            return new HistoryItemBar
            {
                TicksLeft = candle.Time.Ticks,
                Open = candle.Open,
                Close = candle.Close,
                High = candle.High,
                Low = candle.Low,
                Volume = candle.Volume / lotSize,
                Ticks = candle.Count,
                OpenInterest = candle.OpenInterest ?? 0
            };
        }

        /// <summary>
        /// Builds one candle symbol for the period and history type, splits the interval into
        /// chunks for that period and concatenates each chunk's candles in order. Nothing is
        /// deduplicated across chunk boundaries.
        /// </summary>
        private IList<DxFeedCandlePriceLevel> LoadCandles(MessageSymbol symbolInfo, Interval<DateTime> interval, Period period,
            HistoryType historyType, CancellationToken token)
        {
            var result = new List<DxFeedCandlePriceLevel>();

            var compression = 냡.냡냥.낿(period);
            var histoytypeAttribute = 냡.냡냥.낿(historyType);
            var symbol = candleSymbolFactory.낿(
                new 낙넎(symbolInfo.Id, symbolInfo.SymbolType, compression, histoytypeAttribute)
                { 
                    IsXNAS = symbolInfo.ExchangeId.Equals(a.z.냔()),
                    CandleClosePriceType = period.BasePeriod >= BasePeriod.Day ? (낙낤?)CandleClosePriceType : null
                });
            foreach (var range in 냡.냡낝.낿(period, interval.From, interval.To))
            {
                var prices = this.connection.낒(symbol, range.From, range.To, token);
                result.AddRange(prices);
            }

            return result;
        }
        
        /// <summary>
        /// Shows each one-time notice when its symbol is first subscribed, then routes the
        /// subscription by type. The candle symbol is built from the id alone, with no period or
        /// history attributes.
        /// </summary>
        public override void SubscribeSymbol(TradingPlatform.BusinessLayer.SubscribeQuotesParameters parameters)
        {
            if (this.showUnderlyingAssetNotice && this.underlyingAssetSymbolIds.Contains(parameters.SymbolId))
            {
                this.PublishMessage(MessageDealTicket.CreateInfoDealTicket(a.z.낚냜(),
                    a.z.낚냻()));
                this.showUnderlyingAssetNotice = false;
            }

            if (this.showOptionsUnderlyingAssetNotice && this.optionsUnderlyingAssetSymbolIds.Contains(parameters.SymbolId))
            {
                this.PublishMessage(MessageDealTicket.CreateInfoDealTicket(a.z.낚냁(),
                    a.z.낚냱()));
                this.showOptionsUnderlyingAssetNotice = false;
            }
                       
            var symbol = this.candleSymbolFactory.낿(new 낙넎(parameters.SymbolId));
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    this.connection.낿(symbol);
                    break;

                case SubscribeQuoteType.Level2:
                    // A Level2 subscription needs the symbol in symbolsCache, which is where the
                    // exchange choice comes from; an uncached symbol is skipped without any
                    // message.
                    if (!this.symbolsCache.TryGetValue(parameters.SymbolId, out var messageSymbol))
                        break;

                    var exchange = 냡.냡냥.낿(messageSymbol, DomAggregationType);
                    if (exchange != null)
                    {
                        this.connection.낿(symbol, exchange);
                        break;
                    }
                    break;

                case SubscribeQuoteType.Last:
                    this.connection.낒(symbol);
                    break;
            }
        }

        /// <summary>
        /// Unsubscribes by subscription type. Unlike SubscribeSymbol, Level2 does not check the
        /// cache, so the request goes to the connection even for symbols that were never
        /// subscribed.
        /// </summary>
        public override void UnSubscribeSymbol(TradingPlatform.BusinessLayer.SubscribeQuotesParameters parameters)
        {                       
            var symbol = this.candleSymbolFactory.낿(new 낙넎(parameters.SymbolId));
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    this.connection.넌(symbol);
                    break;

                case SubscribeQuoteType.Level2:
                    this.connection.냶(symbol);
                    break;

                case SubscribeQuoteType.Last:
                    this.connection.냎(symbol);
                    break;
            }
        }

        #region Push Message Methods
        /// <summary>
        /// Merges whichever of trade, quote, summary and profile are present into one DayBar. Its
        /// time comes from the trade first, then from the quote, and otherwise from the current UTC
        /// time.
        /// </summary>
        private void OnFeedEvent(string symbolId, IDxTradeBase trade, IDxQuote quote, IDxSummary summary, IDxProfile profile, bool updateLast = false)
        {
            DayBar dayBar = null;

            if (trade != null)
            {
                dayBar ??= new DayBar(symbolId, trade.Time);

                // Last price and size are written only when the caller asks, so an update can
                // change day statistics without moving Last.
                if (updateLast)
                {
                    dayBar.Last = trade.Price;
                    dayBar.LastSize = trade.Size;
                }

                dayBar.Change = trade.Change;

                // The day volume is divided only when a lot size is known. With a lot size of 100,
                // a day volume of 5000 becomes 50.
                dayBar.Volume = trade.DayVolume;

                if (this.lotSizes.TryGetValue(symbolId, out var val))
                    dayBar.Volume /= val;

            }

            if (quote != null)
            {
                dayBar ??= new DayBar(symbolId, 냡.냡냥.낿(quote));

                double bidS = quote.BidSize;
                double askS = quote.AskSize;

                if (this.lotSizes.TryGetValue(symbolId, out var val))
                {
                    bidS /= val;
                    askS /= val;
                }

                dayBar.Ask = quote.AskPrice;
                dayBar.AskSize = askS;
                dayBar.Bid = quote.BidPrice;
                dayBar.BidSize = bidS;
            }           

            if (summary != null)
            {
                dayBar ??= new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow);
                
                // For futures, the previous-close price type decides the field: regular or
                // indicative go to PreviousClose, preliminary or final go to PrevSettlementPrice,
                // and any other type sets neither. Non-futures always take PreviousClose.
                if (this.futuresSymbolIds.Contains(symbolId))
                {
                    if (summary.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Regular || summary.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Indicative)
                        dayBar.PreviousClose = summary.PrevDayClosePrice;
                    if (summary.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Preliminary || summary.PrevDayClosePriceType == com.dxfeed.api.data.PriceType.Final)
                        dayBar.PrevSettlementPrice = summary.PrevDayClosePrice;
                }
                else                
                    dayBar.PreviousClose = summary.PrevDayClosePrice;
                
                dayBar.High = summary.DayHighPrice;
                dayBar.Low = summary.DayLowPrice;
                dayBar.Open = summary.DayOpenPrice;
                dayBar.OpenInterest = summary.OpenInterest;
            }

            if (profile != null)
            {
                dayBar ??= new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow);

                dayBar.TopPriceLimit = profile.HighLimitPrice;
                dayBar.BottomPriceLimit = profile.LowLimitPrice;
            }

            this.PublishMessage(dayBar);
        }

        /// <summary>
        /// Publishes the top-of-book quote with sizes divided by the lot size. It also publishes a
        /// one-level DOM built from the same bid and ask until the symbol has produced real
        /// order-book events.
        /// </summary>
        private void OnFeedEvent(string symbolId, IDxQuote quote)
        {
            double bidS = quote.BidSize;
            double askS = quote.AskSize;

            if (this.lotSizes.TryGetValue(symbolId, out var val))
            {
                bidS /= val;
                askS /= val;
            }

            // Quote
            this.PublishMessage(new Quote(symbolId, quote.BidPrice, bidS, quote.AskPrice, askS, 냡.냡냥.낿(quote)));

            if (!this.symbolsWithOrderBook.Contains(symbolId))
            {
                var time = quote.Time;
                // Both levels share one fixed level id, so each quote replaces the previous
                // synthetic level instead of adding new ones.
                this.PublishMessage(new DOMQuote(symbolId, time)
                {
                    Asks = new List<Level2Quote>
                    {
                        new Level2Quote(QuotePriceType.Ask, symbolId, a.z.낚냠(), quote.AskPrice, askS, time)
                    },
                    Bids = new List<Level2Quote>
                    {
                        new Level2Quote(QuotePriceType.Bid, symbolId, a.z.낚냠(), quote.BidPrice, bidS, time)
                    },
                });
            }
        }

        /// <summary>
        /// Applies one order event to the book. Level ids are order indexes, so a later event with
        /// the same index updates or closes that level.
        /// </summary>
        private void OnFeedEvent(string symbolId, IDxOrder order, bool closeAsk, bool closeBid, bool skipUpdate)
        {
            this.symbolsWithOrderBook.Add(symbolId);

            var lotSize = this.lotSizes.GetValueOrDefault(symbolId, 1.0);
            if (closeAsk)
            {
                // A close flag publishes a closed level with zero price and size for this index,
                // replacing any normal update on that side. Both sides can be closed in one call.
                this.PublishMessage(new Level2Quote(QuotePriceType.Ask, symbolId, order.Index.ToString(), 0.0, 0.0, default)
                {
                    Closed = true,
                    NumberOrders = (int)order.Count,
                });
            }
            else
            {
                // Without a close, sell orders update the ask side and buy orders the bid side;
                // skipUpdate suppresses both updates but not the closes.
                if (!skipUpdate && order.Side == com.dxfeed.api.data.Side.Sell)
                {
                    this.PublishMessage(new Level2Quote(QuotePriceType.Ask, symbolId, order.Index.ToString(), order.Price, order.Size / lotSize, order.Time)
                    {
                        Broker = order.MarketMaker,
                        NumberOrders = (int)order.Count
                    });
                }
            }

            if (closeBid)
            {
                this.PublishMessage(new Level2Quote(QuotePriceType.Bid, symbolId, order.Index.ToString(), 0.0, 0.0, default)
                {
                    Closed = true,
                    NumberOrders = (int)order.Count
                });
            }
            else
            {
                if (!skipUpdate && order.Side == com.dxfeed.api.data.Side.Buy)
                {
                    this.PublishMessage(new Level2Quote(QuotePriceType.Bid, symbolId, order.Index.ToString(), order.Price, order.Size / lotSize, order.Time)
                    {
                        Broker = order.MarketMaker,
                        NumberOrders = (int)order.Count
                    });
                }
            }
        }

        /// <summary>
        /// Publishes a full book snapshot. The DOM time is the current UTC time rather than any
        /// order time, and each level keeps its own order time and index.
        /// </summary>
        private void OnFeedEvent(string symbolId, IEnumerable<IDxOrder> asks, IEnumerable<IDxOrder> bids)
        {
            this.symbolsWithOrderBook.Add(symbolId);

            var lotSize = this.lotSizes.GetValueOrDefault(symbolId, 1.0);
            this.PublishMessage(new DOMQuote(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                Asks = asks.Select(x => new Level2Quote(QuotePriceType.Ask, symbolId, x.Index.ToString(), x.Price, x.Size / lotSize, x.Time)
                {
                    Broker = x.MarketMaker,
                    NumberOrders = (int)x.Count
                }).ToList(),
                Bids = bids.Select(x => new Level2Quote(QuotePriceType.Bid, symbolId, x.Index.ToString(), x.Price, x.Size / lotSize, x.Time)
                {
                    Broker = x.MarketMaker,
                    NumberOrders = (int)x.Count
                }).ToList()
            });
        }

        /// <summary>
        /// Converts a live time-and-sale into a Last message. Invalid ticks and events flagged for
        /// removal are dropped.
        /// </summary>
        private void OnFeedEvent(string symbolId, IDxTimeAndSale timeAndSale)
        {
            if (!timeAndSale.IsValidTick || timeAndSale.EventFlags.HasFlag(com.dxfeed.api.data.EventFlag.RemoveEvent))
                return;

            string newBuyer = null;
            // Codes with no entry in the lookup table, and null codes, pass through unchanged.
            if (timeAndSale.Buyer == null || !냡.냡냰.낒냾냔.TryGetValue(timeAndSale.Buyer, out newBuyer))
                newBuyer = timeAndSale.Buyer;

            string newSeller = null;
            if (timeAndSale.Seller == null || !냡.냡냰.낒냾냔.TryGetValue(timeAndSale.Seller, out newSeller))
                newSeller = timeAndSale.Seller;

            var lotSize = this.lotSizes.GetValueOrDefault(symbolId, 1.0);
            // A NaN size becomes 0; any other size is divided by the lot size.
            var size = double.IsNaN(timeAndSale.Size) ? 0.0 : timeAndSale.Size / lotSize;
            var now = timeAndSale.Time;
            // Prevent time equal or less previous time (For smooth chart line rendering)                                                           
            if (this.lastTradeTimes.TryGetValue(symbolId, out var prev) && now <= prev)            
                now = prev.AddTicks(1);
            
            // Stored per symbol and kept across calls. A trade at 12:00:00 arriving after a
            // published 12:00:01 is moved to one tick after 12:00:01.
            this.lastTradeTimes[symbolId] = now;

            this.PublishMessage(new Last(symbolId, timeAndSale.Price, size, now)
            {
                AggressorFlag = 냡.냡냥.낿(timeAndSale.AggressorSide),
                Buyer = newBuyer,
                Seller = newSeller
            });
        }
        #endregion

        #region Convert
        /// <summary>
        /// Builds one platform symbol from a profile under the given id and exchange. Common fields
        /// come first, then type-specific handling for futures, forex and options, then optional
        /// additional-info entries.
        /// </summary>
        protected MessageSymbol CreateSymbol(InstrumentProfile profile, string symbolId, string exchangeId)
        {
            var commonSymbolType = 냡.냡냥.낿(profile);
            var multiplier = profile.GetMultiplier();
            var cfi = profile.GetCFI();
            // When the profile gives no usable tick list, a single default entry is used, so
            // VariableTickList is never left empty.
            if (!냡.냡냥.낿(profile, out var variableTickList))
                variableTickList = new List<VariableTick> { new VariableTick(0.000001, 1.0) };

            var result = new MessageSymbol(symbolId)
            {
                ExchangeId = exchangeId,
                SymbolType = commonSymbolType,
                Name = symbolId,
                HistoryType = HistoryType.Last,
                QuotingType = SymbolQuotingType.NotRequired,
                MinLot = 1,
                LotSize = 1,
                DeltaCalculationType = DeltaCalculationType.AdjustNotRequired,
                Description = profile.GetDescription(),
                QuotingCurrencyAssetID = profile.GetCurrency(),
                VariableTickList = variableTickList
            };

            var expiration = profile.GetExpiration();
            // A non-positive expiration or last-trade value leaves the date unset.
            if (expiration > 0)
                result.ExpirationDate = 냡.냡냥.낿(expiration);

            var lastTrade = profile.GetLastTrade();
            if (lastTrade > 0)
                result.LastTradingDate = 냡.냡냥.낿(lastTrade);

            var mmy = profile.GetMMY();
            // The maturity text is tried against two formats with the invariant culture and
            // adjusted to UTC; if both fail, MaturityDate stays unset.
            if (!string.IsNullOrEmpty(mmy) && DateTime.TryParseExact(mmy,
                new[] { a.z.낚낔(), a.z.낚냩() }, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var maturityDate))
            {
                result.MaturityDate = maturityDate;
            }

            result.AvailableOptions = this.GetAvailableDerivatives(profile);
            result.NettingType = NettingType.OneWay;

            // Futures
            if (commonSymbolType == SymbolType.Futures)
            {
                // For this profile type the root is the profile's own symbol, and the contract is
                // marked as an option-type future; LoadFuturesSymbols later links such symbols to
                // their root future.
                if (profile.GetTypeName() == a.z.낺낦())
                {
                    result.Root = profile.GetSymbol();
                    result.FutureContractType = FutureContractType.Options;
                }
                else
                {
                    result.Root = profile.GetProduct();
                }

                // This type name marks a calendar contract; any future not yet classified falls
                // back to Base.
                if (profile.GetTypeName() == a.z.낺낸())
                {
                    result.FutureContractType = FutureContractType.Calendar;
                }

                if (result.FutureContractType is null)
                    result.FutureContractType = FutureContractType.Base;

                // Futures with a positive multiplier are priced by multiplier.
                result.QuotingType = multiplier > 0 ? SymbolQuotingType.Multiplicator : SymbolQuotingType.NotRequired;
            }
            // Forex
            else if (commonSymbolType == SymbolType.Forex)
            {
                // Forex symbols take their product asset from the base currency and chart bid
                // history by default.
                result.ProductAssetId = profile.GetBaseCurrency();
                result.HistoryType = HistoryType.Bid;
            }
            // Option
            else if (commonSymbolType == SymbolType.Options)
            {
                var isPut = 냡.냡냥.낰(profile) == 낙너.낒넃넀;
                var product = profile.GetProduct();
                if (!string.IsNullOrEmpty(product))
                    result.Root = product;

                // The underlying is taken from the cache or resolved through GetNonFixedSymbol,
                // which can fetch, create and cache it. Building one option can therefore create
                // its underlying symbol as a side effect.
                if (!this.symbolsCache.TryGetValue(profile.GetUnderlying(), out var underlying))
                    underlying = this.GetNonFixedSymbol(new GetSymbolRequestParameters
                    {
                        SymbolId = profile.GetUnderlying(),
                    });

                result.UnderlierId = underlying.Id;
                // Built in the same pattern as the series ids in GetOptionSeries, with the put
                // marker only for puts.
                result.OptionSerieId = result.UnderlierId + a.z.낚낲() + result.ExpirationDate.Date + (isPut ? a.z.낚낡() : string.Empty);
                result.StrikePrice = profile.GetStrike();
                result.OptionType = 냡.냡냥.낒(profile);
            }
            // Each additional-info entry is added only when its value is present, or positive for
            // numbers. SortIndex orders entries within their group: 100 to 170 in the first group
            // and 100 to 130 in the second.
            result.SymbolAdditionalInfo = [];

            var localSymbol = profile.GetLocalSymbol();
            if (!string.IsNullOrEmpty(localSymbol))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냗(),
                    NameKey = a.z.낚냿(),
                    DataType = ComparingType.Text,
                    GroupInfo = a.z.낚냂(),
                    Value = localSymbol,
                    SortIndex = 100
                });
            }

            var country = profile.GetCountry();
            if (!string.IsNullOrEmpty(country))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚낫(),
                    NameKey = a.z.낚넊(),
                    DataType = ComparingType.Text,
                    GroupInfo = a.z.낚냂(),
                    Value = country,
                    SortIndex = 110
                });
            }

            if (!string.IsNullOrEmpty(cfi))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냃(),
                    NameKey = a.z.낚냒(),
                    GroupInfo = a.z.낚냂(),
                    DataType = ComparingType.Text,
                    Value = cfi,
                    SortIndex = 120
                });
            }

            var isin = profile.GetISIN();
            if (!string.IsNullOrEmpty(isin))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚넇(),
                    NameKey = a.z.낚냾(),
                    GroupInfo = a.z.낚냂(),
                    DataType = ComparingType.Text,
                    Value = isin,
                    SortIndex = 130
                });
            }

            var sedol = profile.GetSEDOL();
            if (!string.IsNullOrEmpty(sedol))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚낖(),
                    NameKey = a.z.낚넃(),
                    GroupInfo = a.z.낚냂(),
                    DataType = ComparingType.Text,
                    Value = sedol,
                    SortIndex = 140
                });
            }

            var cusip = profile.GetCUSIP();
            if (!string.IsNullOrEmpty(cusip))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냔(),
                    NameKey = a.z.낚냔(),
                    GroupInfo = a.z.낚냂(),
                    DataType = ComparingType.Text,
                    Value = cusip,
                    SortIndex = 150
                });
            }

            var icb = profile.GetICB();
            if (icb > 0)
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냦(),
                    NameKey = a.z.낚냳(),
                    GroupInfo = a.z.낚냂(),
                    DataType = ComparingType.Number,
                    Value = icb,
                    SortIndex = 160
                });
            }

            var sic = profile.GetSIC();
            if (sic > 0)
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚넋(),
                    NameKey = a.z.낚냍(),
                    GroupInfo = a.z.낚냂(),
                    DataType = ComparingType.Number,
                    Value = sic,
                    SortIndex = 170
                });
            }

            if (multiplier > 0)
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냉(),
                    NameKey = a.z.낚냰(),
                    DataType = ComparingType.Decimal,
                    GroupInfo = a.z.낚넆(),
                    Value = multiplier,
                    SortIndex = 100
                });
            }

            var spc = profile.GetSPC();
            if (spc > 0)
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냨(),
                    NameKey = a.z.낚냺(),
                    DataType = ComparingType.Decimal,
                    GroupInfo = a.z.낚넆(),
                    Value = spc,
                    SortIndex = 110
                });
            }

            var expirationStyle = profile.GetExpirationStyle();
            if (!string.IsNullOrEmpty(expirationStyle))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚낳(),
                    NameKey = a.z.낚냈(),
                    DataType = ComparingType.Text,
                    GroupInfo = a.z.낚넆(),
                    Value = expirationStyle,
                    SortIndex = 120
                });
            }

            var settlementStyle = profile.GetSettlementStyle();
            if (!string.IsNullOrEmpty(settlementStyle))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚낛(),
                    NameKey = a.z.낚냫(),
                    DataType = ComparingType.Text,
                    GroupInfo = a.z.낚넆(),
                    Value = settlementStyle,
                    SortIndex = 130
                });
            }

            // The two hidden flag entries are neither shown nor sorted; they only carry a true
            // value under fixed ids for other code to read.
            if (냡.냡냥.냶(profile))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚넀(),
                    DataType = ComparingType.Text,
                    Value = true,
                    Hidden = true,
                    Visible = false
                });
            }

            if (냡.냡냥.냎(profile))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚냹(),
                    DataType = ComparingType.Text,
                    Value = true,
                    Hidden = true,
                    Visible = false
                });
            }

            // Trading hours are kept in the second group but marked not visible.
            var tradingHours = profile.GetTradingHours();
            if (tradingHours != null && !string.IsNullOrEmpty(tradingHours))
            {
                result.SymbolAdditionalInfo.Add(new()
                {
                    Id = a.z.낚넉(),
                    NameKey = a.z.낚낥(),
                    DataType = ComparingType.Text,
                    GroupInfo = a.z.낚넆(),
                    Value = tradingHours,
                    SortIndex = 130,
                    Visible = false
                });
            }

            // Crypto symbols get a lot size, lot step and minimum lot of 1.
            if (result.SymbolType == SymbolType.Crypto)
            {
                result.LotSize = 1;
                result.LotStep = 1;
                result.MinLot = 1;
            }

            return result;
        }

        /// <summary>
        /// Builds up to three exchange variants for a profile listed on several exchanges, each
        /// gated by a capability flag of candleSymbolFactory. When symbolId is given, only a
        /// variant whose key matches is built. If no variant results, a single symbol is built from
        /// the profile symbol and its first exchange, even when symbolId matched nothing.
        /// </summary>
        protected virtual MessageSymbol[] CreateSymbols(InstrumentProfile profile, string symbolId = null)
        {
            var result = new List<MessageSymbol>();
            var exchanges = 냡.냡냥.넌(profile);
            if (exchanges.Length > 1)
            {
                if (exchanges.Contains(a.z.냔()))
                {
                    if (this.candleSymbolFactory.HasCTAUTP)
                    {
                        // The composite variant's key is the plain candle-symbol string, and its
                        // exchange is the fixed id that GetExchanges adds.
                        var key = CandleSymbol.ValueOf(profile.GetSymbol()).ToString();
                        if (symbolId is null || symbolId == key)
                        {
                            var symbol = this.CreateSymbol(profile, key, a.z.낚낢());
                            if (symbol != null)
                            {
                                result.Add(symbol);
                            }
                        }
                    }

                    if (this.candleSymbolFactory.HasNTV || this.candleSymbolFactory.HasNBASIC)
                    {
                        // The exchange-specific key adds an exchange attribute from the
                        // DxFeedConst table, so it differs from the composite key for the same
                        // profile.
                        var key = CandleSymbol.ValueOf(profile.GetSymbol(), CandleSymbolAttributes.Exchange.NewExchange(DxFeedConst.낒낖넏[a.z.냔()].Code)).ToString();
                        if (symbolId is null || symbolId == key)
                        {
                            var symbol = this.CreateSymbol(profile, key, a.z.냔());
                            if (symbol != null)
                            {
                                result.Add(symbol);
                            }
                        }
                    }
                }
                
                if (exchanges.Contains(a.z.냉()) && this.candleSymbolFactory.HasEDGXfod)
                {
                    var key = CandleSymbol.ValueOf(profile.GetSymbol(), CandleSymbolAttributes.Exchange.NewExchange(DxFeedConst.낒낖넏[a.z.냉()].Code)).ToString();
                    if (symbolId is null || symbolId == key)
                    {
                        var symbol = this.CreateSymbol(profile, key, a.z.냉());
                        if (symbol != null)
                        {
                            result.Add(symbol);
                        }
                    }
                }
            }

            if (result.Count == 0)
            {
                // With no exchanges, FirstOrDefault gives null, so the fallback symbol has a null
                // ExchangeId.
                var sym = this.CreateSymbol(profile, profile.GetSymbol(), exchanges.FirstOrDefault());
                if (sym != null)
                {
                    result.Add(sym);
                }
            }

            return result.ToArray();
        }

        /// <summary>
        /// The exchange's name is its id.
        /// </summary>
        protected MessageExchange CreateExchange(string exchangeId)
        {
            return new MessageExchange { Id = exchangeId, ExchangeName = exchangeId };
        }

        /// <summary>
        /// Every asset gets a fixed minimum change of 0.01.
        /// </summary>
        protected MessageAsset CreateAsset(string assetId)
        {
            return new MessageAsset { Id = assetId, Name = assetId, MinimumChange = 0.01 };
        }

        /// <summary>
        /// Exchange ids from the profile go into knownExchangeIds, and base and quote currencies
        /// into knownAssetIds. Each is published only the first time it is seen and only when push
        /// is true. A registration with push false still marks ids as known, so later calls never
        /// publish them.
        /// </summary>
        protected virtual void RegisterExchangesAndAssets(InstrumentProfile profile, bool push = true)
        {
            var (universalCurrenciesSet, productCurrenciesSet) = this.GetAssetAndExchangeIds(profile);

            foreach (var currencyId in productCurrenciesSet)
            {
                if (!string.IsNullOrEmpty(currencyId)
                    && !this.knownExchangeIds.Contains(currencyId))
                {
                    this.knownExchangeIds.Add(currencyId);
                    if (push)
                    {
                        this.PublishMessage(CreateExchange(currencyId));
                    }
                }
            }

            foreach (var cfiUnderlyingId in universalCurrenciesSet)
            {
                if (!this.knownAssetIds.Contains(cfiUnderlyingId))
                {
                    this.knownAssetIds.Add(cfiUnderlyingId);
                    if (push)
                    {
                        this.PublishMessage(CreateAsset(cfiUnderlyingId));
                    }
                }
            }
        }

        /// <summary>
        /// Derivatives are offered for every profile except forex, options and the same profile
        /// type CreateSymbol marks as calendar.
        /// </summary>
        protected virtual AvailableDerivatives GetAvailableDerivatives(InstrumentProfile profile)
        {
            var symbolType = 냡.냡냥.낿(profile);
            if (profile.GetTypeName() != a.z.낺낸() && symbolType != SymbolType.Forex && symbolType != SymbolType.Options)
            {
                return AvailableDerivatives.All;
            }

            return AvailableDerivatives.None;
        }

        /// <summary>
        /// Despite the tuple names, the second set holds the profile's non-empty exchange codes and
        /// the first holds its base and quote currencies, skipping whitespace-only values.
        /// </summary>
        protected (HashSet<string> UniversalCurrenciesSet, HashSet<string> ProductCurrenciesSet) GetAssetAndExchangeIds(InstrumentProfile profile)
        {
            var universalCurrenciesSet = new HashSet<string>();
            var productCurrenciesSet = new HashSet<string>();

            foreach (var p in 냡.냡냥.넌(profile))
            {
                if (!string.IsNullOrEmpty(p))
                    productCurrenciesSet.Add(p);
            }

            string value;
            value = profile.GetBaseCurrency();
            if (!string.IsNullOrWhiteSpace(value))
                universalCurrenciesSet.Add(value);

            value = profile.GetCurrency();
            if (!string.IsNullOrWhiteSpace(value))
                universalCurrenciesSet.Add(value);

            return (universalCurrenciesSet, productCurrenciesSet);
        }

        /// <summary>
        /// Marks a symbol for the one-time subscription notices; one symbol can land in both sets.
        /// </summary>
        protected virtual void RegisterUnderlyingSymbol(MessageSymbol symbol)
        {
            if (냡.냡냥.낿(symbol))
            {
                this.underlyingAssetSymbolIds.Add(symbol.Id);
            }

            if (냡.냡냥.낒(symbol))
            {
                this.optionsUnderlyingAssetSymbolIds.Add(symbol.Id);
            }
        }
        #endregion

        /// <summary>
        /// Sends one message to PushMessage2 listeners and then to the base vendor. Any exception
        /// from either is caught and logged at System level with the message text, so a failing
        /// listener does not break the feed callback that called this.
        /// </summary>
        protected void PublishMessage(Message message)
        {
            try
            {
                PushMessage2?.Invoke(message);
                base.PushMessage(message);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(a.z.낚낼() + ex.Message, LoggingLevel.System);
            }
        }
    }
}
