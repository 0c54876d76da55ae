/*
 * Supplies futures market data to the trading platform on top of a market data vendor base class.
 * Connecting seeds a cache with premium indices, then starts repeating jobs for open interest and
 * for polled Level1 quotes. Subscribing and unsubscribing turn the Level1, Level2 and Last quote
 * types into lists of stream data types, and a subscription registry in the cache decides when the
 * per-symbol ticker and mark streams open or close. History loading takes bars from the base class
 * and adds open interest and funding rates fetched with paged requests. Premium index messages
 * from streams keep the cached premium indices and funding rates current.
 */
namespace 낗
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using BinanceAPI.Clients.Abstractions;
    using BinanceAPI.Clients.Models.ApiLimits;
    using BinanceAPI.Enums;
    using BinanceAPI.Models;
    using BinanceAPI.Models.MarketData;
    using BinanceAPI.QueryParams;
    using StreamConnectionManager.Models;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;
    using 낙;
    using 낙.낭낭;
    using 낒낳낒;

    /// <summary>
    /// Vendor service instance.
    /// </summary>
    internal class FuturesMarketDataVendor : MarketDataVendorBase
    {
        /// <summary>
        /// Symbols with subscribed <see cref="SubscribeQuoteType.Last"/>, and OpenInterest.
        /// </summary>
        private readonly List<string> openInterestSymbols;

        /// <summary>
        /// Lock for <see cref="openInterestSymbols"/>.
        /// </summary>
        private readonly object openInterestSymbolsLock;

        /// <summary>
        /// Need to load OpenInterest for subscribed symbols.
        /// </summary>
        private bool needLoadOpenInterest;

        /// <summary>
        /// Binance API client.
        /// </summary>
        private IBinanceFuturesMarketDataClient marketDataClient;

        /// <summary>
        /// Periods for open interest.
        /// </summary>
        private readonly string[] openInterestPeriods =
        {
            낙.낭낭낁.낭낆낌,
            낙.낭낭낁.낭낈낓,
            낙.낭낭낁.낭낌낍,
            a.co.낭냏(),
            a.co.낭널(),
            낙.낭낭낁.낭낆낅,
            낙.낭낭낁.낭낌낝,
            낙.낭낭낁.낭낌낛,
            낙.낭낭낁.낭낅낝,
        };

        /// <inheritdoc />
        public FuturesMarketDataVendor(StreamConnectionManagerConfig config)
            : base(config)
        {
            // Filled by SubscribeSymbol for Last subscriptions and emptied by
            // LoadPendingOpenInterest, so it holds only symbols still waiting for their first open
            // interest value; every access goes through the lock created next.
            this.openInterestSymbols = new List<string>();
            this.openInterestSymbolsLock = new object();
        }

        /// <inheritdoc />
        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            // Connection fails unless the API client implements the futures interface, because the
            // open interest and funding rate requests in this class go through that field.
            this.marketDataClient = this.ApiClient as IBinanceFuturesMarketDataClient;
            if (this.marketDataClient == null)
            {
                return ConnectionResult.CreateFail(낙.낭낭낄.낭낁낉, null);
            }

            var cancellationToken = parameters.CancellationToken;
            // The async request is waited on here; a non-null error ends the connect with the
            // error text before cancellation is checked.
            BinancePremiumIndex[] premiumIndices = this.marketDataClient.GetPremiumIndicesAsync(BinanceRequestPriority.Low, cancellationToken).GetResult(out BinanceError error);
            if (error != null)
            {
                return ConnectionResult.CreateFail(error.ToString(), null);
            }

            // Cancellation is checked only after the request returns, so a cancelled token still
            // waits for that one request.
            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(낙.낭낭낄.낭낁넄);
            }

            if (premiumIndices == null)
            {
                return ConnectionResult.CreateFail(낙.낭낭낄.낭낅낟, null);
            }

            // The cache is keyed by symbol, so a later entry for the same symbol overwrites an
            // earlier one; ProcessPremiumIndex keeps these entries current afterwards.
            foreach (var premiumIndex in premiumIndices)
            {
                this.Context.Cache.PremiumIndices[premiumIndex.Symbol] = premiumIndex;
            }

            // The base connect runs only after the cache is seeded; each failure above returns
            // without calling it.
            return base.Connect(parameters);
        }

        /// <inheritdoc />
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            // Both open interest jobs are skipped on testnet or when the mode is Disabled.
            // LoadPendingOpenInterest polls every 5 seconds for symbols queued by SubscribeSymbol,
            // while UpdateSubscribedOpenInterest refreshes every Last subscription at the
            // configured period.
            if (!this.Context.Settings.IsTestnet && this.Context.Settings.OpenInterestMode != 낙.OpenInterestMode.Disabled)
            {
                this.ActionRepeater.BeginRepeat(this.LoadPendingOpenInterest, TimeSpan.FromSeconds(5));
                this.ActionRepeater.BeginRepeat(this.UpdateSubscribedOpenInterest, this.Context.Settings.OpenInterestUpdatePeriod);
            }

            // Under this frequency Level1 data comes from UpdateLevel1Quotes, which is why
            // SubscribeSymbol and UnSubscribeSymbol add no Level1 stream for it.
            if (this.Context.Settings.Level1UpdateFrequency == 낙.Level1UpdateFrequency.낒냰냪)
            {
                this.ActionRepeater.BeginRepeat(this.UpdateLevel1Quotes, this.Context.Settings.Level1UpdatePeriod);
            }
        }

        /// <inheritdoc />
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes
            {
                SymbolTypes = this.Context.Cache.Symbols.Values.Select(Factory.낿).Distinct().ToList(),
            };
        }

        /// <inheritdoc />
        public override IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token)
        {
            // Null groups are dropped and only the first group for each Id is kept, so many
            // symbols sharing a group give one entry.
            return this.Context.Cache.Symbols.Values
                .Select(Factory.낒)
                .Where(r => r != null)
                .DistinctBy(r => r.Id)
                .ToList();
        }

        /// <inheritdoc />
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            var result = base.GetExchanges(token);
            // When no cached symbol matches the BinanceSymbolInfo.난 test, the base list comes back
            // unchanged; otherwise the first base exchange is renamed and a second exchange is
            // added whose Id and name are the same string.
            if (!this.Context.Cache.Symbols.Values.Any(BinanceSymbolInfo.난))
            {
                return result;
            }

            result[0].ExchangeName = 낙.낭낭낄.낭낁낆;
            result.Add(new MessageExchange
            {
                Id = 낙.낭낭낄.낭낁낊,
                ExchangeName = 낙.낭낭낄.낭낁낊,
            });

            return result;
        }

        /// <inheritdoc />
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // Adds one asset to the base list with a minimum change of 10^-4, that is 0.0001.
            var result = base.GetAssets(token);
            result.Add(new MessageAsset
            {
                Id = 낙.낭낭낁.낭낆낒,
                Name = 낙.낭낭낁.낭낆낒,
                MinimumChange = Math.Pow(10, -4),
            });

            return result;
        }

        /// <inheritdoc/>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Stream data types are collected here and opened in one call at the end; the list may
            // stay empty, and then no stream request is made.
            var dataTypes = new List<string>();
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level1:
                {
                    // With the polled frequency nothing is added; any other frequency picks one of
                    // two stream types.
                    if (this.Context.Settings.Level1UpdateFrequency != 낙.Level1UpdateFrequency.낒냰냪)
                    {
                        dataTypes.Add(this.Context.Settings.Level1UpdateFrequency == 낙.Level1UpdateFrequency.낒낓 ? 낙.낭낭낁.낭낆낋 : 낙.낭낭낁.낭낄낌);
                    }

                    break;
                }

                case SubscribeQuoteType.Level2:
                {
                    dataTypes.Add(낙.낭낭낁.낭낅낓);
                    this.StartOrderBook(parameters.SymbolId);
                    break;
                }

                case SubscribeQuoteType.Last:
                {
                    // The trades source chooses one of two stream types or an external vendor; for
                    // the first stream type and for the external vendor a last-trade storage is
                    // created in the cache, which UnSubscribeSymbol removes again.
                    switch (this.Context.Settings.RealtimeTradesSource)
                    {
                        case 낙.RealtimeTradesSource.낒냰낓:
                            dataTypes.Add(낙.낭낭낁.낭낅낒);
                            this.Context.Cache.AddLastStorage(parameters.SymbolId);
                            break;
                        case 낙.RealtimeTradesSource.낒냰냐:
                            dataTypes.Add(낙.낭낭낁.낭낄낙);
                            break;
                        case 낙.RealtimeTradesSource.낒냰낻:
                            // An exception from the external vendor is pushed as a refusal message
                            // instead of being thrown, and the storage isn't added then; a null
                            // external vendor skips the call but still adds the storage.
                            try
                            {
                                this.ExternalMarketDataVendor?.SubscribeSymbol(new SubscribeQuotesParameters(parameters.SymbolId, SubscribeQuoteType.Last));
                                this.Context.Cache.AddLastStorage(parameters.SymbolId);
                            }
                            catch (Exception ex)
                            {
                                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(ex.GetMessageRecursive()));
                            }

                            break;
                    }

                    // The symbol is queued under the lock and the flag is raised after the lock is
                    // released; LoadPendingOpenInterest copies the list under the same lock on its
                    // next run.
                    if (this.Context.Settings.OpenInterestMode != 낙.OpenInterestMode.Disabled)
                    {
                        lock (this.openInterestSymbolsLock)
                        {
                            this.openInterestSymbols.Add(parameters.SymbolId);
                        }

                        this.needLoadOpenInterest = true;
                    }

                    break;
                }
            }

            // Checked before any subscription is recorded below, so this holds only when the
            // symbol has no subscription of any type yet: the ticker stream is added and, when a
            // ticker for the symbol is found, a snapshot quote is pushed at once.
            if (!this.Context.Cache.Subscriptions.HasAnySubscription(parameters.SymbolId))
            {
                // If ticker data can't be obtained, the ticker stream isn't requested either.
                if (this.Context.Cache.TickerSource.TryGetData(out var tickers, parameters.CancellationToken))
                {
                    dataTypes.Add(낙.낭낭낁.낭낆낄);

                    var ticker = tickers.FirstOrDefault(r => r.Symbol == parameters.SymbolId);
                    if (ticker != null)
                    {
                        var quote = Factory.낿(ticker, isSnapshot: true);
                        this.PushMessage(quote);
                    }
                }
            }

            // Every subscription type also records a Mark entry; the mark stream is added only
            // when that call returns true.
            bool isNewSubscription = this.Context.Cache.Subscriptions.AddSubscription(SubscribeQuoteType.Mark, parameters.SymbolId);
            if (isNewSubscription)
            {
                dataTypes.Add(낙.낭낭낁.낭낆낑);
            }

            // The requested type is recorded last, after the first-subscription check above has
            // run.
            this.Context.Cache.Subscriptions.AddSubscription(parameters.SubscribeType, parameters.SymbolId);

            if (dataTypes.Any())
            {
                this.SubscribeSymbolStreams(parameters.SymbolId, dataTypes.ToArray());
            }
        }

        /// <inheritdoc/>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Mirrors SubscribeSymbol, collecting the stream types to close and closing them in
            // one call at the end.
            var dataTypes = new List<string>();
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level1:
                {
                    if (this.Context.Settings.Level1UpdateFrequency != 낙.Level1UpdateFrequency.낒냰냪)
                    {
                        dataTypes.Add(this.Context.Settings.Level1UpdateFrequency == 낙.Level1UpdateFrequency.낒낓 ? 낙.낭낭낁.낭낆낋 : 낙.낭낭낁.낭낄낌);
                    }

                    break;
                }

                case SubscribeQuoteType.Level2:
                {
                    dataTypes.Add(낙.낭낭낁.낭낅낓);
                    this.StopOrderBook(parameters.SymbolId);
                    break;
                }

                case SubscribeQuoteType.Last:
                {
                    switch (this.Context.Settings.RealtimeTradesSource)
                    {
                        case 낙.RealtimeTradesSource.낒냰낓:
                            dataTypes.Add(낙.낭낭낁.낭낅낒);
                            // TryRemove does nothing when the symbol has no storage.
                            this.Context.Cache.LastStorages.TryRemove(parameters.SymbolId, out _);
                            break;
                        case 낙.RealtimeTradesSource.낒냰냐:
                            dataTypes.Add(낙.낭낭낁.낭낄낙);
                            break;
                        case 낙.RealtimeTradesSource.낒냰낻:
                            this.ExternalMarketDataVendor?.UnSubscribeSymbol(new SubscribeQuotesParameters(parameters.SymbolId, SubscribeQuoteType.Last));
                            this.Context.Cache.LastStorages.TryRemove(parameters.SymbolId, out _);
                            break;
                    }

                    // The cached open interest is dropped for every trades source, so
                    // LoadOpenInterest has to fetch it again after a new subscription.
                    this.Context.Cache.OpenInterest.TryRemove(parameters.SymbolId, out _);
                    break;
                }
            }

            // The requested type is removed first so the Mark removal and the HasAnySubscription
            // check below see what remains.
            this.Context.Cache.Subscriptions.RemoveSubscription(parameters.SubscribeType, parameters.SymbolId);

            // The mark stream is closed only when this removal returns true.
            bool isLastSubscription = this.Context.Cache.Subscriptions.RemoveSubscription(SubscribeQuoteType.Mark, parameters.SymbolId);
            if (isLastSubscription)
            {
                dataTypes.Add(낙.낭낭낁.낭낆낑);
            }

            // Once no subscription of any type remains, the ticker stream that the first
            // subscription requested is closed as well.
            if (!this.Context.Cache.Subscriptions.HasAnySubscription(parameters.SymbolId))
            {
                dataTypes.Add(낙.낭낭낁.낭낆낄);
            }

            if (dataTypes.Any())
            {
                this.UnsubscribeSymbolStreams(parameters.SymbolId, dataTypes.ToArray());
            }
        }

        /// <inheritdoc />
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation)
        {
            var metadata = base.GetHistoryMetadata(cancellation);
            // Replaces the base list with eleven periods from one minute to one month.
            metadata.AllowedPeriodsHistoryAggregationTime = new[]
            {
                Period.MIN1,
                Period.MIN5,
                Period.MIN15,
                Period.MIN30,
                Period.HOUR1,
                Period.HOUR2,
                Period.HOUR4,
                Period.HOUR6,
                Period.HOUR12,
                Period.DAY1,
                Period.MONTH1,
            };

            return metadata;
        }

        /// <inheritdoc />
        protected override void LoadBars(List<IHistoryItem> historyItems, DateTime historyFrom, DateTime historyTo, HistoryRequestParameters requestParameters,
            string aggregation, CancellationToken cancellationToken)
        {
            // Bars come from the base class first; open interest and then funding rates are
            // written into those same bar objects, so both fills need the list already filled.
            base.LoadBars(historyItems, historyFrom, historyTo, requestParameters, aggregation, cancellationToken);

            this.FillOpenInterest(historyItems, requestParameters.SymbolId, historyFrom, historyTo, aggregation, cancellationToken);
            this.FillFundingRates(historyItems, requestParameters.SymbolId, historyFrom, historyTo, cancellationToken);
        }

        private void FillOpenInterest(IEnumerable<IHistoryItem> historyItems, string symbolId, DateTime historyFrom, DateTime historyTo,
            string aggregation, CancellationToken cancellationToken)
        {
            // Runs only off testnet and only in one open interest mode, a narrower condition than
            // the Disabled check used for realtime data.
            if (this.Context.Settings.IsTestnet || this.Context.Settings.OpenInterestMode != 낙.OpenInterestMode.낒냰낵)
            {
                return;
            }

            // Open interest history is used only from one month before now plus one day; requests
            // ending before that return at once and earlier starts are clamped to it.
            DateTime openInterestStart = Core.Instance.TimeUtils.DateTimeUtcNow.AddMonths(-1).AddDays(1);
            if (historyTo < openInterestStart)
            {
                return;
            }

            if (historyFrom < openInterestStart)
            {
                historyFrom = openInterestStart;
            }

            // Only the aggregations in openInterestPeriods, plus one extra value handled below,
            // get open interest; any other returns without a request.
            if (aggregation != 낙.낭낭낁.낭낆낇 && !this.openInterestPeriods.Contains(aggregation))
            {
                return;
            }

            var barItems = historyItems.OfType<HistoryItemBar>().ToArray();
            if (!barItems.Any())
            {
                return;
            }

            // That extra aggregation is requested with the first period of openInterestPeriods,
            // the same period LoadOpenInterest uses.
            var aggregationAsInterval = aggregation;
            if (aggregation == 낙.낭낭낁.낭낆낇)
            {
                aggregationAsInterval = 낙.낭낭낁.낭낆낌;
            }

            var openInterestItems = this.LoadOpenInterestHistory(symbolId, historyFrom, historyTo, aggregationAsInterval, cancellationToken);
            if (!openInterestItems.Any())
            {
                return;
            }

            // Both arrays are walked backwards, assuming ascending time order as
            // LoadOpenInterestHistory builds it: items later than the bar's left time are skipped,
            // and each bar takes the latest item at or before it. Example: bars at minutes 0, 60,
            // 120 and items every 5 minutes up to 125: bar 120 skips 125 and takes 120, bar 60
            // skips 115 down to 65 and takes 60.
            if (aggregation == 낙.낭낭낁.낭낆낇)
            {
                int barIndex = barItems.Length - 1;
                int openInterestIndex = openInterestItems.Count - 1;
                while (barIndex >= 0 && openInterestIndex >= 0)
                {
                    var bar = barItems[barIndex];
                    var openInterest = openInterestItems[openInterestIndex];

                    if (openInterest.Timestamp.AsUnixMillisecondsToDateTime() > bar.TimeLeft)
                    {
                        openInterestIndex--;
                        continue;
                    }

                    bar.OpenInterest = openInterest.SumOpenInterestValue;
                    barIndex--;
                }
            }
            else
            {
                // Other aggregations match exactly: a bar gets a value only when an item's
                // timestamp equals its left time in ticks, and ToDictionary throws if two bars or
                // two items share a time.
                var barDictionary = barItems.ToDictionary(r => r.TicksLeft, r => r);
                var openInterestDictionary = openInterestItems.ToDictionary(r => r.Timestamp.AsUnixMillisecondsToDateTime().Ticks, r => r);
                foreach (var (ticksLeft, bar) in barDictionary)
                {
                    if (openInterestDictionary.TryGetValue(ticksLeft, out var openInterest))
                    {
                        bar.OpenInterest = openInterest.SumOpenInterestValue;
                    }
                }
            }
        }

        /// <summary>
        /// Pages backwards from historyTo: each request asks for up to 500 items ending at endTime,
        /// then endTime moves to one millisecond before the page's first timestamp. Example: 1200
        /// items in range come as pages of 500, 500 and 200, and the short page ends the loop.
        /// </summary>
        private IList<BinanceOpenInterestStatistics> LoadOpenInterestHistory(string symbolId, DateTime historyFrom, DateTime historyTo, string period,
            CancellationToken cancellationToken)
        {
            var items = new List<BinanceOpenInterestStatistics>();
            long startTime = historyFrom.ToUnixMilliseconds();
            long endTime = historyTo.ToUnixMilliseconds();
            var stack = new Stack<BinanceOpenInterestStatistics[]>();
            while (true)
            {
                // The symbol is looked up on each pass; if it is missing from the cache the loop
                // stops with the pages gathered so far, possibly none.
                if (!this.Context.Cache.Symbols.TryGetValue(symbolId, out var symbol))
                {
                    break;
                }

                var queryParams = new BinanceOpenInterestHistoryQueryParams
                {
                    StartTime = startTime,
                    EndTime = endTime,
                    Period = period,
                    Limit = 500,
                    ContractType = symbol.ContractType,
                    Pair = symbol.Pair,
                    Symbol = symbol.Name,
                };

                var result = this.marketDataClient.GetOpenInterestHistoryAsync(queryParams, BinanceRequestPriority.Medium, cancellationToken).GetResult(out var error);
                // An error is pushed as a refusal message but doesn't stop the loop by itself; a
                // null result stops it through the check below.
                if (error != null)
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
                }

                if (result != null)
                {
                    stack.Push(result);

                    var firstItem = result.FirstOrDefault();
                    if (firstItem != null)
                    {
                        // Moving endTime below the first item keeps the next page from repeating
                        // it; the first item of a page is taken as its earliest.
                        endTime = firstItem.Timestamp - 1;
                    }
                }

                // Paging stops when the window is used up, when the request returned null, or when
                // a page holds other than 500 items.
                if (startTime >= endTime || result == null || result.Length != 500)
                {
                    break;
                }
            }

            // Pages were fetched newest first; popping them reverses that, giving the ascending
            // list that the backward walk in FillOpenInterest expects.
            while (stack.Count > 0)
            {
                var poppedArray = stack.Pop();
                items.AddRange(poppedArray);
            }

            return items;
        }

        /// <summary>
        /// Polls one book ticker request for all Level1 symbols that have no Level2 subscription;
        /// errors, a null reply and exceptions are logged and end the run, leaving the next period
        /// to try again.
        /// </summary>
        private void UpdateLevel1Quotes(CancellationToken token)
        {
            try
            {
                string[] symbolIds = this.Context.Cache.Subscriptions.FindSubscribedSymbols(SubscribeQuoteType.Level1);
                string[] symbolIds2 = this.Context.Cache.Subscriptions.FindSubscribedSymbols(SubscribeQuoteType.Level2);
                string[] filteredSymbols = symbolIds.Except(symbolIds2).ToArray();
                if (!filteredSymbols.Any())
                {
                    return;
                }

                var quotes = this.ApiClient.GetBookTickersAsync(BinanceRequestPriority.Low, token).GetResult(out BinanceError error);
                if (error != null)
                {
                    Core.Instance.Loggers.Log($"{낙.낭낭낄.낭낁낌}: {error}", LoggingLevel.Error);
                    return;
                }

                if (quotes == null)
                {
                    Core.Instance.Loggers.Log(낙.낭낭낄.낭낁낏, LoggingLevel.Error);
                    return;
                }

                // Symbols without an entry in the reply are skipped, and every quote pushed in one
                // run carries the same timestamp.
                var quotesDictionary = quotes.ToDictionary(r => r.Symbol, r => r);
                var now = Core.Instance.TimeUtils.DateTimeUtcNow;
                foreach (string symbolId in filteredSymbols)
                {
                    if (quotesDictionary.TryGetValue(symbolId, out var quote))
                    {
                        var l1 = Factory.낿(quote, now);
                        this.PushMessage(l1);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Refreshes open interest for every symbol with a Last subscription, one request at a
        /// time; cancellation is checked between symbols, so a stop waits for the current request.
        /// </summary>
        private void UpdateSubscribedOpenInterest(CancellationToken token)
        {
            try
            {
                string[] symbolIds = this.Context.Cache.Subscriptions.FindSubscribedSymbols(SubscribeQuoteType.Last);
                foreach (string symbolId in symbolIds)
                {
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    this.LoadOpenInterest(symbolId, token);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Asks for only the latest item of the first period, with no time range; request errors
        /// are discarded and a null or empty reply leaves the cache unchanged.
        /// </summary>
        private void LoadOpenInterest(string symbolId, CancellationToken cancellationToken)
        {
            try
            {
                if (!this.Context.Cache.Symbols.TryGetValue(symbolId, out var symbol))
                {
                    return;
                }

                var queryParams = new BinanceOpenInterestHistoryQueryParams
                {
                    Period = 낙.낭낭낁.낭낆낌,
                    Limit = 1,
                    ContractType = symbol.ContractType,
                    Pair = symbol.Pair,
                    Symbol = symbol.Name,
                };

                var result = this.marketDataClient.GetOpenInterestHistoryAsync(queryParams, BinanceRequestPriority.Medium, cancellationToken).GetResult(out var _);
                var lastItem = result?.LastOrDefault();
                if (lastItem != null)
                {
                    double lastBarValue = lastItem.SumOpenInterestValue;
                    // AddOrUpdate replaces any earlier value; the pushed day bar carries this open
                    // interest at the current time.
                    this.Context.Cache.OpenInterest.AddOrUpdate(symbolId, lastBarValue, (_, current) => lastBarValue);
                    var barLast = new DayBar(symbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
                    {
                        OpenInterest = lastBarValue,
                    };

                    this.PushMessage(barLast);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void LoadPendingOpenInterest(CancellationToken cancellationToken)
        {
            // The flag is cleared before the list is drained; a symbol queued later raises it
            // again and is handled on a later run.
            if (!this.needLoadOpenInterest)
            {
                return;
            }

            this.needLoadOpenInterest = false;

            try
            {
                string[] symbols;
                lock (this.openInterestSymbolsLock)
                {
                    // Copying and clearing under one lock hands each queued symbol to a single
                    // run; a symbol queued twice is loaded twice.
                    symbols = this.openInterestSymbols.ToArray();
                    this.openInterestSymbols.Clear();
                }

                if (!symbols.Any())
                {
                    return;
                }

                foreach (string symbol in symbols)
                {
                    this.LoadOpenInterest(symbol, cancellationToken);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void FillFundingRates(IEnumerable<IHistoryItem> historyItems, string symbolId, DateTime historyFrom, DateTime historyTo,
            CancellationToken cancellationToken)
        {
            // Runs only off testnet and when funding rate loading is enabled in settings.
            if (this.Context.Settings.IsTestnet || !this.Context.Settings.LoadFundingRatesEnabled)
            {
                return;
            }

            var barItems = historyItems.OfType<HistoryItemBar>().ToArray();
            if (!barItems.Any())
            {
                return;
            }

            // When historyTo is less than one funding period before now, the cached rate set by
            // ProcessPremiumIndex, timed at the next funding time, is appended after the loaded
            // history so the newest bars can show it.
            var fundingRates = this.LoadFundingRateHistory(symbolId, historyFrom, historyTo, cancellationToken);
            if (Core.Instance.TimeUtils.DateTimeUtcNow - historyTo < 낙.VendorConstants.Perpetual.FundingPeriod && this.Context.Cache.FundingRate.TryGetValue(symbolId, out var lastFundingRate))
            {
                fundingRates.Add(lastFundingRate);
            }

            if (!fundingRates.Any())
            {
                return;
            }

            // Walks bars and rates forward together, both in ascending time; a rate at or before
            // the bar's left time is skipped, and the rate index advances while the rate is
            // earlier than the next bar. Example: hourly bars with rates at 8:00 and 16:00 give
            // bars 0:00 to 7:00 the 8:00 rate and bars 8:00 to 15:00 the 16:00 rate.
            int barIndex = 0;
            int fundingRateIndex = 0;
            while (barIndex < barItems.Length && fundingRateIndex < fundingRates.Count)
            {
                var bar = barItems[barIndex];
                var fundingRate = fundingRates[fundingRateIndex];
                var timestamp = fundingRate.FundingTime.AsUnixMillisecondsToDateTime();
                if (timestamp <= bar.TimeLeft)
                {
                    fundingRateIndex++;
                    continue;
                }

                var nextBar = barIndex < barItems.Length - 1 ? barItems[barIndex + 1] : null;
                var previousTime = fundingRateIndex > 0 ? fundingRates[fundingRateIndex - 1].FundingTime.AsUnixMillisecondsToDateTime() : DateTime.MinValue;
                // A bar that already holds a rate from its own span keeps it.
                if (nextBar == null || timestamp <= nextBar.TimeLeft || previousTime <= bar.TimeLeft)
                {
                    bar.FundingRate = fundingRate.Value;
                }
                if (nextBar != null && timestamp < nextBar.TimeLeft)
                {
                    fundingRateIndex++;
                    continue;
                }

                barIndex++;
            }
        }

        /// <summary>
        /// Pages forward from historyFrom in requests of up to 1000 items, moving startTime one
        /// millisecond past the last funding time; errors are discarded and items stay in request
        /// order.
        /// </summary>
        private IList<BinanceFundingRate> LoadFundingRateHistory(string symbolId, DateTime historyFrom, DateTime historyTo, CancellationToken cancellationToken)
        {
            var items = new List<BinanceFundingRate>();
            long startTime = historyFrom.ToUnixMilliseconds();
            long endTime = historyTo.ToUnixMilliseconds();
            while (!cancellationToken.IsCancellationRequested)
            {
                var queryParams = new BinanceFundingRateHistoryQueryParams
                {
                    Symbol = symbolId,
                    StartTime = startTime,
                    EndTime = endTime,
                    Limit = 1000,
                };

                var result = this.marketDataClient.GetFundingRateHistoryAsync(queryParams, BinanceRequestPriority.Medium, cancellationToken).GetResult(out _);
                if (result == null)
                {
                    break;
                }

                items.AddRange(result);

                // A page shorter than 1000 items ends the loop, as do a null reply, cancellation,
                // or startTime reaching endTime.
                if (result.Length < 1000)
                {
                    break;
                }

                startTime = result.Last().FundingTime + 1;
                if (startTime >= endTime)
                {
                    break;
                }
            }

            return items;
        }

        /// <inheritdoc/>
        public override void OnMessage(StreamMetadata stream, object message)
        {
            // Premium index messages are handled here and aren't passed to the base class; every
            // other message goes to the base.
            if (message is BinancePremiumIndex premiumIndexMessage)
            {
                this.ProcessPremiumIndex(premiumIndexMessage);
                return;
            }

            base.OnMessage(stream, message);
        }

        private void ProcessPremiumIndex(BinancePremiumIndex premiumIndex)
        {
            this.Context.Cache.PremiumIndices[premiumIndex.Symbol] = premiumIndex;

            var mark = Factory.낒(premiumIndex);
            this.PushMessage(mark);

            // Stores the funding rate with the next funding time as its time; FillFundingRates
            // appends this entry for recent history, and the decimal rate is converted to double
            // here.
            this.Context.Cache.FundingRate[premiumIndex.Symbol] = new BinanceFundingRate
            {
                Symbol = premiumIndex.Symbol,
                FundingTime = premiumIndex.NextFundingTime,
                Value = (double)premiumIndex.FundingRate,
            };

            var quote = Factory.낿(premiumIndex);
            this.PushMessage(quote);
        }
    }
}
