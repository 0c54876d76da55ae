/*
 * Simulates a market-data vendor: it loads a snapshot of symbols and day bars from an XML file on
 * connect, streams random order-book quotes for each subscribed symbol, and serves history from a
 * local storage. The first history request for a symbol fills that storage with five days of
 * generated DOM ticks, synthetic trades, and minute and day bars. Later bar requests rebuild gaps
 * from stored ticks, or generate bars for gaps that have none. Connect must run before any history
 * request, because it creates the cancellation source that background generation uses, and
 * Disconnect cancels it.
 */
using EmulatorBasedHelper;
using EmulatorVendor.RandomHistoryGenerator;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using TradingEmulator;
using TradingEmulator.CrosssRates;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using PointDouble = EmulatorVendor.RandomHistoryGenerator.PointDouble;

namespace EmulatorVendor
{
    /// <summary>
    /// Builds on the self-quote-generating emulator base, which drives the simulation loop and
    /// calls the Save*ToDb and delay overrides shown here.
    /// </summary>
    public sealed class EmulatorVendor : TradeServerEmulatorVendorSelfQuoteGenerator
    {
        protected override string VendorName => $"Emulator";

        protected override bool UseRandomQuoteGenerator => true;

        /// <summary>
        /// Describes the vendor to the platform: one default connection marked as favourite, and
        /// one integer connection setting, the timer interval, which defaults to 1000 in the
        /// settings dialog.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
            {
                VendorName = "Emulator",
                VendorDescription = loc.key("Provides simulated data, allowing to test platform’s functionality"),
                GetDefaultConnections = () =>
                {
                    var @default = Vendor.CreateDefaultConnectionInfo(typeof(EmulatorVendor).Assembly, "Emulator", "Emulator", "emulator.svg");
                    @default.IsFavourite = true;

                    var defaultConnections = new List<ConnectionInfo>
                    {
                        @default
                    };
                    return defaultConnections;
                },
                GetConnectionParameters = () =>
                {
                    return new List<SettingItem>
                    {
                        new SettingItemInteger(TIMER_CHANGE, 1000)
                    };
                }
            };
        }

        /// <summary>
        /// Key of the connection setting that Connect reads into timerChange; it is also the period
        /// used to scale generated history.
        /// </summary>
        private const string TIMER_CHANGE = "TimerChange";

        //not a ConcurrentDictionary because we need these objects to use as locks and there's no good way to lock a ConcurrentDictionary 
        private readonly Dictionary<string, object> historyRequestSyncObjects = new Dictionary<string, object>();
        /// <summary>
        /// Symbols whose five-day history has already been generated; the set is only added to, so
        /// generation runs at most once per symbol for the vendor instance.
        /// </summary>
        private readonly HashSet<string> preprocessedHistoryForInstrument = new HashSet<string>();
        /// <summary>
        /// Created in Connect and cancelled in Disconnect; its token, not the request's token,
        /// governs GenerateSyncHistory, so a cancelled client request does not stop a generation
        /// that is already running.
        /// </summary>
        private CancellationTokenSource? generateSyncHistoryCTS;
        /// <summary>
        /// Interval in milliseconds between simulation passes, and the scale for generated tick
        /// spacing and bar volatility; zero or less disables the delay.
        /// </summary>
        private int timerChange;

        public EmulatorVendor()
        {
            // The cross-rates holder is set before any connection so the base class has it
            // available from the start.
            this.crossRatesHolder = new CrossRatesHolder();
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {

            var settings = new SettingsHolder(connectRequestParameters.ConnectionSettings);

            // The fallback of 500 ms only applies when the setting is missing; the settings dialog
            // itself offers 1000.
            timerChange = 500;
            if (settings.TryGetValue(TIMER_CHANGE, out var timerChangeSetting))
            {
                timerChange = (int)timerChangeSetting.Value;
            }

            // Reads SnapShot.xml from an EmulatorVendor folder beside the executing assembly;
            // FileShare.ReadWrite lets the open succeed while another process holds the file open
            // for writing.
            using (var stream = new FileStream(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)!, "EmulatorVendor", "SnapShot.xml"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // Every XML node is materialised as a SnapshotData, and only the first result is
                // passed on to the data source.
                var tmp = Serializer.DeserializeXML(stream, out var _, (node) => new SnapshotData());
                var snapshotData = tmp.FirstOrDefault() as SnapshotData;
                this.dataSource.Reload(snapshotData);
            }

            // A fresh source on each connect, so history generation works again after a reconnect
            // that follows a cancelled run.
            this.generateSyncHistoryCTS = new CancellationTokenSource();

            return base.Connect(connectRequestParameters);
        }

        public override void Disconnect()
        {
            // Cancelling first stops any running GenerateSyncHistory before the quote generators
            // are disposed and the base disconnects.
            this.generateSyncHistoryCTS!.Cancel();

            foreach (var generator in this.quoteGeneratorsCache.Values)
            {
                generator.Dispose();
            }
            base.Disconnect();
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var metadata = new HistoryMetadata();
            // Only Tick and Time aggregations are offered, matching the two branches in
            // LoadHistory; time bars exist only as MIN1 and DAY1 because those are the only
            // periods GenerateSyncHistory pre-builds.
            metadata.AllowedAggregations = new[] { "Tick", "Time" };
            metadata.AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.DAY1 };
            metadata.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Bid, HistoryType.Ask, HistoryType.Last };
            metadata.AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last, HistoryType.DOM_Quote };
            // The platform cache is disabled because this vendor keeps its own historyStorage and
            // serves every request from it.
            metadata.UseHistoryLocalCache = false;
            return metadata;
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var items = new List<IHistoryItem>();
            var symbol = requestParameters.SymbolId;
            // A request without a symbol returns an empty list before any lock is taken or any
            // entry is created.
            if (String.IsNullOrEmpty(symbol))
                return items;

            object? historyRequestSyncObject;
            // The outer lock only guards the dictionary long enough to find or create the
            // per-symbol lock object. Requests for one symbol are then serialised, while different
            // symbols proceed in parallel.
            lock (this.historyRequestSyncObjects)
            {
                if (!this.historyRequestSyncObjects.TryGetValue(symbol, out historyRequestSyncObject))
                {
                    historyRequestSyncObject = new object();
                    this.historyRequestSyncObjects[symbol] = historyRequestSyncObject;
                }
            }

            // Holding the per-symbol lock across generation makes a second request for the same
            // symbol wait until the first request's five-day history is stored, instead of reading
            // a half-filled storage.
            lock (historyRequestSyncObject)
            {
                var cancellationToken = requestParameters.CancellationToken;
                if (cancellationToken.IsCancellationRequested)
                {
                    return items;
                }

                bool needsGeneration;
                lock (this.preprocessedHistoryForInstrument)
                {
                    // HashSet.Add returns true only for the first caller, so exactly one request
                    // per symbol triggers generation. The symbol is marked before generation runs,
                    // so a cancelled or failed generation is not attempted again.
                    needsGeneration = this.preprocessedHistoryForInstrument.Add(symbol);
                }
                if (needsGeneration)
                {
                    this.GenerateSyncHistory(requestParameters);
                }

                switch (requestParameters.Aggregation)
                {
                    case HistoryAggregationTick historyAggregationTick:
                        // Tick requests are split by type: Last returns stored trades, DOM_Quote
                        // returns stored bid/ask ticks, and any other tick type returns the empty
                        // list.
                        return historyAggregationTick.HistoryType switch
                        {
                            TradingPlatform.BusinessLayer.HistoryType.Last => this.LoadLastHistory(requestParameters),
                            TradingPlatform.BusinessLayer.HistoryType.DOM_Quote => this.LoadTickHistory(requestParameters),
                            _ => items,
                        };

                    case HistoryAggregationTime historyAggregationTime:
                        // Every time-aggregated request goes to LoadBarHistory, which also fills
                        // gaps that storage cannot answer.
                        return this.LoadBarHistory(requestParameters);

                    default:
                        return items;
                }
            }
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // The base subscription runs on every call, even when a generator for the symbol
            // already exists.
            base.SubscribeSymbol(parameters);

            // One generator per symbol: repeated subscriptions reuse the cached one, so its price
            // state carries on.
            if (quoteGeneratorsCache.ContainsKey(parameters.SymbolId)) return;

            // A symbol that is not in the snapshot, or that has no day bar, gets no generator and
            // so never receives simulated quotes.
            if (!dataSource.MessageSymbolDictionary.TryGetValue(parameters.SymbolId, out var messageSymbol)) return;
            if (!dataSource.DayBarsDictionary.TryGetValue(messageSymbol.Id, out var dayBar)) return;

            // Starts from the mid of the day bar's bid and ask, or from the fixed fallback when
            // either side is NaN. For example, bid 1.1000 and ask 1.1002 give 1.1001.
            var midPrice = (dayBar.Bid + dayBar.Ask) / 2;
            if (double.IsNaN(midPrice)) midPrice = 1.11123;

            // Takes the first entry of the variable tick list as the tick size, or 0.00001 when
            // there is none. With 0.00001 and a mid of 1.2, price steps range from 0.00001 to
            // 0.0002, the ceiling is 10 + 1.2 = 11.2, and the floor is one tick.
            var tickSize = messageSymbol.VariableTickList?.FirstOrDefault()?.TickSize ?? 0.00001;

            var generator = new RandomQuoteGenerator(messageSymbol, new RandomGenerationSettings
            {
                MinPriceChange = tickSize,
                MaxPriceChange = 20 * tickSize,
                PriceSupremum = 1000000 * tickSize + midPrice,
                PriceInfinum = tickSize,
                MinVolume = messageSymbol.MinLot,
                MaxVolume = messageSymbol.MaxLot,
            })
            {
                BasePrice = midPrice,
                Level2LevelsCount = 20,
            };

            // The entry is added only after the generator is fully built, so the simulation loop
            // never sees a half-initialised generator.
            this.quoteGeneratorsCache[parameters.SymbolId] = generator;
        }

        protected override void MainSimulationLoopProcess(CancellationToken token)
        {
            try
            {
                // Enumerating the ConcurrentDictionary tolerates subscriptions added during the
                // pass; a new symbol may or may not be included until the next pass.
                foreach (var generator in quoteGeneratorsCache.Values)
                {
                    var doms = generator.GenerateDom();
                    foreach (var dom in doms)
                    {
                        // Each generated DOM goes through the base pipeline, which is what
                        // eventually reaches SaveQuote1ToDb and SaveQuote3ToDb.
                        base.ProcessNewDom(dom);
                    }
                }
            }
            catch (Exception e)
            {
                // An exception is logged and swallowed so the loop keeps running, but the
                // generators after the failing one are skipped for this pass only.
                Core.Instance.Loggers.Log(e);
            }
        }

        protected override void DelayMainSimulationLoopProcess(CancellationToken token)
        {
            if (timerChange > 0)
            {
                // Waiting on the delay with the loop token makes cancellation end the pause at
                // once with an OperationCanceledException, rather than after the full interval.
                Task.Delay(timerChange, token).Wait(token);
            }
        }

        protected override void SaveQuote1ToDb(Quote q1)
        {
            try
            {
                // Each save covers the span from the end of the previous save for this symbol to
                // one tick past this quote, so consecutive saves form contiguous intervals. For
                // example, a first quote at T stores [T-1 tick, T+1 tick], and a next quote at T2
                // stores [T+1 tick, T2+1 tick].
                if (!this.latestSavedQ1DateTime.TryGetValue(q1.SymbolId, out var startTime))
                {
                    startTime = q1.Time.AddTicks(-1);
                }
                var endTime = q1.Time.AddTicks(1);

                this.historyStorage?.Save(new HistoryInterval()
                {
                    Description = new HistoryDescription(q1.SymbolId, new HistoryAggregationTick(TradingPlatform.BusinessLayer.HistoryType.DOM_Quote)),
                    History = new List<IHistoryItem>
                    {
                        new HistoryItemTick()
                        {
                            Bid = q1.Bid,
                            Ask = q1.Ask,
                            BidSize = q1.BidSize,
                            AskSize = q1.AskSize,
                            TicksLeft = q1.Time.Ticks,
                        }
                    },
                    Interval = new TradingPlatform.BusinessLayer.Utils.Interval<DateTime>(startTime, endTime),
                }, false);
                // The end time is recorded only after a successful save; if the save throws, the
                // next quote reuses the old start and so covers the gap.
                this.latestSavedQ1DateTime[q1.SymbolId] = endTime;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

        }

        protected override void SaveQuote3ToDb(Last q3)
        {
            try
            {
                // Same contiguous-interval scheme as SaveQuote1ToDb, but tracked in its own
                // dictionary because trades and quotes are stored under different history
                // descriptions.
                if (!this.latestSavedLastDateTime.TryGetValue(q3.SymbolId, out var startTime))
                {
                    startTime = q3.Time.AddTicks(-1);
                }
                var endTime = q3.Time.AddTicks(1);

                this.historyStorage?.Save(new HistoryInterval()
                {
                    Description = new HistoryDescription(q3.SymbolId, new HistoryAggregationTick(TradingPlatform.BusinessLayer.HistoryType.Last)),
                    History = new List<IHistoryItem>
                    {
                        new HistoryItemLast()
                        {
                            Price = q3.Price,
                            Volume = q3.Size,
                            TicksLeft = q3.Time.Ticks,
                            AggressorFlag = q3.AggressorFlag,
                        },
                    },
                    Interval = new TradingPlatform.BusinessLayer.Utils.Interval<DateTime>(startTime, endTime),
                }, false);
                this.latestSavedLastDateTime[q3.SymbolId] = endTime;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Marks are not stored, so history requests can only return quotes and trades.
        /// </summary>
        protected override void SaveMarkToDb(Mark mark)
        {
        }

        /// <summary>
        /// Generators created in SubscribeSymbol, keyed by symbol id; the simulation loop reads
        /// them and Disconnect disposes them.
        /// </summary>
        private readonly ConcurrentDictionary<string, RandomQuoteGenerator> quoteGeneratorsCache = new ConcurrentDictionary<string, RandomQuoteGenerator>();
        /// <summary>
        /// End of the last stored trade interval per symbol, which becomes the start of the next
        /// one.
        /// </summary>
        private readonly ConcurrentDictionary<string, DateTime> latestSavedLastDateTime = new ConcurrentDictionary<string, DateTime>();
        /// <summary>
        /// End of the last stored bid/ask interval per symbol, used the same way for quote ticks.
        /// </summary>
        private readonly ConcurrentDictionary<string, DateTime> latestSavedQ1DateTime = new ConcurrentDictionary<string, DateTime>();

        /// <summary>
        /// Loads history for ticks on Last.
        /// </summary>
        private IList<IHistoryItem> LoadLastHistory(HistoryRequestParameters requestParameters)
        {
            // Answers only from storage and never generates; whatever the five-day generation and
            // the live trade saves stored is all there is.
            var result = new List<IHistoryItem>();
            var requestParametersCopy = requestParameters.Copy;
            requestParametersCopy.ForceReload = false; // у нас локальная история

            // Clamps the end to the current UTC time so the request never asks storage for future
            // data. For example, a request ending tomorrow is cut to now.
            if (requestParametersCopy.ToTime > TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                requestParametersCopy.ToTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            }

            result.AddRange(this.historyStorage?.Load(requestParametersCopy, out _)?.SelectMany(i => i.History) ?? new List<IHistoryItem>(0));

            return result;
        }

        /// <summary>
        /// Loads history for ticks on DOM_Quote.
        /// </summary>
        private IList<IHistoryItem> LoadTickHistory(HistoryRequestParameters requestParameters)
        {
            // Mirrors LoadLastHistory for DOM_Quote ticks, reading the current time once so the
            // comparison and the assignment use the same value.
            var result = new List<IHistoryItem>();
            var requestParametersCopy = requestParameters.Copy;
            requestParametersCopy.ForceReload = false; // у нас локальная история

            var now = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            if (requestParametersCopy.ToTime > now)
            {
                requestParametersCopy.ToTime = now;
            }

            result.AddRange(this.historyStorage?.Load(requestParametersCopy, out _)?.SelectMany(i => i.History) ?? new List<IHistoryItem>(0));

            return result;
        }

        /// <summary>
        /// Загрузка истории с временной агрегацией
        /// </summary>
        private IList<IHistoryItem> LoadBarHistory(HistoryRequestParameters requestParameters)
        {
            var result = new List<IHistoryItem>();
            var requestParametersLocal = new HistoryRequestParameters(requestParameters) { ForceReload = false }; // у нас локальная история
            var cancellationToken = requestParametersLocal.CancellationToken;

            // The checks below return an empty list for an unknown symbol, a non-time aggregation,
            // Last bars on an instrument whose volume type is not Volume, or a symbol without a
            // day bar.
            if (!this.dataSource.MessageSymbolDictionary.TryGetValue(requestParametersLocal.SymbolId, out var instrument))
                return result;

            if (!(requestParametersLocal.Aggregation is HistoryAggregationTime aggregation))
                return result;
            if (aggregation.HistoryType == TradingPlatform.BusinessLayer.HistoryType.Last && instrument.VolumeType != SymbolVolumeType.Volume)
                return result;

            if (!this.dataSource.DayBarsDictionary.TryGetValue(requestParametersLocal.SymbolId, out var dayBar))
                return result;
            #region Make ToTime == now
            var now = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            if (requestParametersLocal.ToTime > now)
            {
                requestParametersLocal.ToTime = now;
            }
            #endregion

            // Holds the ranges still to be built; it starts as the whole clamped request and is
            // replaced by the storage's gap list when one is reported.
            var history = new List<HistoryRequestParameters> { requestParametersLocal };

            List<TradingPlatform.BusinessLayer.Utils.Interval<DateTime>> missingIntervals = null;
            // Stored bars go straight into the result; the out list names the sub-ranges that
            // storage has no bars for.
            result.AddRange(this.historyStorage?.Load(requestParametersLocal, out missingIntervals)?.SelectMany(i => i.History) ?? new List<IHistoryItem>(0));
            if (missingIntervals != null)
                history = missingIntervals.Select(i => new HistoryRequestParameters(requestParametersLocal) { FromTime = i.From, ToTime = i.To }).ToList();

            var intervalsToRemove = new List<HistoryRequestParameters>();
            foreach (var parameters in history)
            {
                // Bid and Ask bars are built from stored DOM_Quote ticks, and Last bars from
                // stored trades.
                HistoryType barHistoryType = aggregation.HistoryType != TradingPlatform.BusinessLayer.HistoryType.Last ? TradingPlatform.BusinessLayer.HistoryType.DOM_Quote : TradingPlatform.BusinessLayer.HistoryType.Last;
                var requestParametersTick = new HistoryRequestParameters(parameters)
                {
                    Aggregation = new HistoryAggregationTick(barHistoryType)
                };
                var tickHistory = this.historyStorage?.Load(requestParametersTick, out _)?.SelectMany(i => i.History).ToList();

                HistoryHolder? ticksBarHolder = null;
                // For Bid or Ask bars on an instrument with real volume, stored trades are also
                // aggregated into bars of the same period, so their volumes can be copied onto the
                // quote bars.
                if (aggregation.HistoryType != TradingPlatform.BusinessLayer.HistoryType.Last && instrument.VolumeType == SymbolVolumeType.Volume)
                {
                    var requestParametersLast = new HistoryRequestParameters(parameters)
                    {
                        Aggregation = new HistoryAggregationTick(TradingPlatform.BusinessLayer.HistoryType.Last),
                    };

                    var lastHistory = this.historyStorage?.Load(requestParametersLast, out _)?.SelectMany(i => i.History).ToList();

                    if (lastHistory != null && lastHistory.Count > 0)
                    {
                        ticksBarHolder = this.SaveHistory(requestParametersLast, new HistoryHolder(lastHistory, requestParametersLast), aggregation.Period, TradingPlatform.BusinessLayer.HistoryType.Last);
                    }
                }

                // A gap with stored ticks is answered by aggregating them, and the aggregated bars
                // are saved as well, so the next request finds them directly. The gap is then
                // marked so that no random bars are generated over it.
                if (tickHistory != null && tickHistory.Count > 0)
                {
                    var tickBarHolder = this.SaveHistory(requestParametersTick, new HistoryHolder(tickHistory, requestParametersTick), aggregation.Period, aggregation.HistoryType, ticksBarHolder?.History);
                    result.AddRange(tickBarHolder.History);
                    intervalsToRemove.Add(parameters);
                }
            }

            // Removal happens after the loop because a List cannot be changed while it is being
            // enumerated.
            foreach (var skippedInterval in intervalsToRemove)
            {
                _ = history.Remove(skippedInterval);
            }

            // Generate history for gaps

            var basePrice = GetBasePrice(dayBar, aggregation.HistoryType);
            // Same tick-size source as in SubscribeSymbol; it sets the price step of the generated
            // bars.
            var pipSize = instrument.VariableTickList?[0].TickSize ?? 0.00001;

            foreach (var parameters in history)
            {

                try
                {
                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    // Looks up to three minutes back for the last stored item before the gap, so
                    // the generated bars can end at that item's close.
                    var localLoadParamsBefore = parameters.Copy;
                    localLoadParamsBefore.FromTime -= new TimeSpan(hours: 0, minutes: 3, seconds: 0);
                    localLoadParamsBefore.ToTime = parameters.FromTime.AddTicks(-1);
                    var beforeCurrentIntervalHistoryItem = this.historyStorage?.Load(localLoadParamsBefore, out _)?.SelectMany(i => i.History).LastOrDefault();

                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    // Looks up to three minutes forward for the first stored item after the gap,
                    // whose open anchors the generated bars on the later side.
                    var localLoadParamsAfter = parameters.Copy;
                    localLoadParamsAfter.FromTime = parameters.ToTime.AddTicks(+1);
                    localLoadParamsAfter.ToTime += new TimeSpan(hours: 0, minutes: 3, seconds: 0);
                    var localLoadParametersAfter = this.historyStorage?.Load(localLoadParamsAfter, out _)?.SelectMany(i => i.History).FirstOrDefault();

                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    // start and end price for generator
                    if (((int)((parameters.ToTime - parameters.FromTime).Ticks / aggregation.Period.Ticks)) < 1)
                        continue; // нету запроса для генерации даных 

                    // The ratio of bar length to timer interval. With MIN1 and 500 ms, 600,000,000
                    // / 5,000,000 = 120 gives a maximum step of 12 pips and a tick count between
                    // 96 and 144, so bars look as volatile as live quotes over that span.
                    var period = (double)aggregation.Period.Ticks / TimeSpan.FromMilliseconds(timerChange).Ticks;
                    var barPeriodMillisecondsTicks = aggregation.Period.Ticks;
                    var historyGenerator = new RandomHistoryGenerator.RandomHistoryGenerator(new RandomGenerationSettings
                    {
                        MinPriceChange = pipSize,
                        MaxPriceChange = pipSize * period / 10,
                        PriceSupremum = 1000000 * pipSize + basePrice,
                        PriceInfinum = pipSize,
                        MinVolume = instrument.VolumeType == SymbolVolumeType.Volume ? instrument.MinLot : 0,
                        MaxVolume = instrument.VolumeType == SymbolVolumeType.Volume ? instrument.MaxLot : 0,
                        MinTicks = instrument.VolumeType != SymbolVolumeType.NotSupported ? period * 0.8 : 0,
                        MaxTicks = instrument.VolumeType != SymbolVolumeType.NotSupported ? period * 1.2 : 0,
                    })
                    {
                        // The gap's later end is pinned to the following item's open, or to the
                        // base price. The earlier end takes the preceding item's close or NaN, and
                        // the step is exactly one bar period, so each step yields one bar.
                        StartPoint = new PointDouble(parameters.ToTime.Ticks, localLoadParametersAfter is not null ? localLoadParametersAfter[PriceType.Open] : basePrice),
                        EndPoint = new PointDouble(parameters.FromTime.Ticks, beforeCurrentIntervalHistoryItem is not null ? beforeCurrentIntervalHistoryItem[PriceType.Close] : double.NaN),
                        MinXStep = barPeriodMillisecondsTicks,
                        MaxXStep = barPeriodMillisecondsTicks,
                    };
                    historyGenerator.GeneratePoints(cancellationToken);

                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    var history2 = historyGenerator.GetBar(cancellationToken);
                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    result.AddRange(history2);
                    var intervalLocal = new HistoryHolder(history2, parameters);

                    // Generated day bars also refresh the symbol's day bar, which is pushed to the
                    // platform as a message.
                    if (aggregation.Period == TradingPlatform.BusinessLayer.Period.DAY1)
                    {
                        this.UpdateDayBarForHistory(intervalLocal);
                    }

                    // Generated bars are saved, so repeating the same request returns identical
                    // data instead of a new random series.
                    this.historyStorage?.Save(intervalLocal.ToHistoryInterval(), true);
                }
                catch (Exception e)
                {
                    // A failure is confined to its gap: it is logged, and the remaining gaps are
                    // still generated.
                    Core.Instance.Loggers.Log(e);
                }
            }

            return result;
        }

        private void GenerateSyncHistory(HistoryRequestParameters requestParameters)
        {
            // A symbol not in the snapshot, or without a day bar, gets no generated history; it is
            // still marked as processed in LoadHistory.
            if (!this.dataSource.MessageSymbolDictionary.TryGetValue(requestParameters.SymbolId, out var instrument))
                return;


            if (!this.dataSource.DayBarsDictionary.TryGetValue(requestParameters.SymbolId, out var dayBar))
                return;


            // Always covers the five days up to now, whatever range the triggering request asked
            // for, and uses the vendor's own cancellation token.
            var requestParametersCopy = new HistoryRequestParameters(requestParameters)
            {
                FromTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-5),
                ToTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow,
                CancellationToken = this.generateSyncHistoryCTS!.Token,
            };

            var basePrice = GetBasePrice(dayBar, HistoryType.Last);
            var pipSize = instrument.VariableTickList?[0].TickSize ?? 0.00001;
            // Converts the timer interval to ticks. For example, 500 ms becomes 5,000,000, so
            // generated points are spaced between 2,500,000 and 7,500,000 ticks, that is 0.25 to
            // 0.75 seconds.
            var timerChange = new TimeSpan(0, 0, 0, 0, milliseconds: this.timerChange).Ticks;

            var historyGenerator = new RandomHistoryGenerator.RandomHistoryGenerator(new RandomGenerationSettings
            {
                MinPriceChange = pipSize,
                MaxPriceChange = 20 * pipSize,
                PriceSupremum = 1000000 * pipSize + basePrice,
                PriceInfinum = pipSize,
                MinVolume = instrument.MinLot,
                MaxVolume = instrument.MaxLot,
            })
            {
                // The series is anchored at the current time and base price and runs back to five
                // days ago, where the price is left as NaN.
                StartPoint = new PointDouble(requestParametersCopy.ToTime.Ticks, basePrice),
                EndPoint = new PointDouble(requestParametersCopy.FromTime.Ticks, double.NaN),
                MinXStep = timerChange / 2,
                MaxXStep = timerChange * 1.5,
            };
            historyGenerator.GeneratePoints(requestParametersCopy.CancellationToken);


            var tickRequestParameters = new HistoryRequestParameters(requestParametersCopy)
            {
                Aggregation = new HistoryAggregationTick(TradingPlatform.BusinessLayer.HistoryType.DOM_Quote)
            };
            IList<IHistoryItem> items = historyGenerator.GetTick(requestParametersCopy.CancellationToken);
            // The generated list is reversed before it is wrapped and saved. The synthetic trades
            // and every bar below are built from this reversed order.
            items = items.Reverse().ToList();
            var tickHolder = new HistoryHolder(items, tickRequestParameters);
            this.historyStorage?.Save(tickHolder.ToHistoryInterval(), true);


            HistoryHolder? tickLastHolder = null;
            // Synthetic trades are made only for instruments with real volume, and only when the
            // ask rises or the bid falls between two consecutive ticks.
            if (instrument.VolumeType == SymbolVolumeType.Volume)
            {
                var random = new Random();
                const int probabilityOfMakeLastByTickInPercents = 50;
                var lastItems = new List<IHistoryItem>();

                for (var i = 1; i < items.Count; i++)
                {
                    if (requestParametersCopy.CancellationToken.IsCancellationRequested)
                    {
                        return;
                    }

                    var previousHistoryItemTick = items[i - 1] as HistoryItemTick;
                    var currentHistoryItemTick = items[i] as HistoryItemTick;
                    var ticksLeft = currentHistoryItemTick.TicksLeft;

                    // When the ask rises, each pip of the climb is a candidate buy trade. For
                    // example, an ask going from 1.10000 to 1.10030 with a 0.00001 pip gives 30
                    // candidates.
                    if (previousHistoryItemTick.Ask < currentHistoryItemTick.Ask)
                    {
                        var price = previousHistoryItemTick.Ask;
                        var priceRange = (currentHistoryItemTick.Ask - previousHistoryItemTick.Ask) / pipSize;

                        for (var j = 0; j < priceRange; j++)
                        {
                            // A candidate becomes a trade only when random.Next returns zero. The
                            // price advances one pip only on an emitted trade, and each trade
                            // takes the next tick after the current tick's time, so trade times
                            // stay distinct.
                            if (random.Next(probabilityOfMakeLastByTickInPercents) % probabilityOfMakeLastByTickInPercents == 0)
                            {
                                var volume = random.GetRandomNumber(instrument.MinLot, instrument.MaxLot);
                                price += pipSize;

                                lastItems.Add(new HistoryItemLast
                                {
                                    TicksLeft = ticksLeft++,
                                    Price = price.RoundTo(pipSize),
                                    Volume = volume.RoundTo(instrument.MinLot),
                                    AggressorFlag = AggressorFlag.Buy,
                                });
                            }
                        }
                    }

                    // A falling bid is handled the same way, with sell trades stepping down one
                    // pip from the previous bid.
                    if (previousHistoryItemTick.Bid > currentHistoryItemTick.Bid)
                    {
                        var price = previousHistoryItemTick.Bid;
                        var priceRange = (previousHistoryItemTick.Bid - currentHistoryItemTick.Bid) / pipSize;

                        for (var j = 0; j < priceRange; j++)
                        {
                            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
                            {
                                return;
                            }

                            if (random.Next(probabilityOfMakeLastByTickInPercents) % probabilityOfMakeLastByTickInPercents == 0)
                            {
                                var volume = random.GetRandomNumber(instrument.MinLot, instrument.MaxLot);
                                price -= pipSize;

                                lastItems.Add(new HistoryItemLast
                                {
                                    TicksLeft = ticksLeft++,
                                    Price = price.RoundTo(pipSize),
                                    Volume = volume.RoundTo(instrument.MinLot),
                                    AggressorFlag = AggressorFlag.Sell,
                                });
                            }
                        }
                    }
                }

                var requestParametersLast = new HistoryRequestParameters(requestParametersCopy)
                {
                    Aggregation = new HistoryAggregationTick(TradingPlatform.BusinessLayer.HistoryType.Last)
                };
                // The trades are stored as Last tick history over the same five-day range as the
                // quote ticks.
                tickLastHolder = new HistoryHolder(lastItems, requestParametersLast);
                this.historyStorage?.Save(tickLastHolder.ToHistoryInterval(), true);
            }

            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
            {
                return;
            }

            HistoryHolder? tickLastMinHolder = null;
            if (instrument.VolumeType == SymbolVolumeType.Volume)
            {
                // Minute trade bars are built before the quote bars so their volumes can be copied
                // onto them. The null-forgiving operator holds because tickLastHolder is set under
                // the same volume-type condition.
                tickLastMinHolder = this.SaveHistory(requestParametersCopy, tickLastHolder!, Period.MIN1, HistoryType.Last);
            }

            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
            {
                return;
            }

            // Bid and Ask minute bars are both aggregated from the one set of DOM ticks, and take
            // their volume from the minute trade bars when those exist.
            _ = this.SaveHistory(requestParametersCopy, tickHolder, Period.MIN1, HistoryType.Bid, tickLastMinHolder?.History);

            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
            {
                return;
            }

            _ = this.SaveHistory(requestParametersCopy, tickHolder, Period.MIN1, HistoryType.Ask, tickLastMinHolder?.History);

            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
            {
                return;
            }

            HistoryHolder? dayLast = null;
            if (instrument.VolumeType == SymbolVolumeType.Volume)
            {
                // Day bars follow the same order, trades first and then Bid and Ask. Each result
                // updates and pushes the symbol's day bar.
                dayLast = this.SaveHistory(requestParametersCopy, tickLastHolder!, Period.DAY1, HistoryType.Last);
                this.UpdateDayBarForHistory(dayLast);
            }

            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
            {
                return;
            }

            var dayBid = this.SaveHistory(requestParametersCopy, tickHolder, Period.DAY1, HistoryType.Bid, dayLast?.History);
            this.UpdateDayBarForHistory(dayBid);

            if (requestParametersCopy.CancellationToken.IsCancellationRequested)
            {
                return;
            }

            var dayAsk = this.SaveHistory(requestParametersCopy, tickHolder, Period.DAY1, HistoryType.Ask, dayLast?.History);
            this.UpdateDayBarForHistory(dayAsk);
        }

        private HistoryHolder SaveHistory(HistoryRequestParameters requestParametersCopy, HistoryHolder baseHistoryHolder, Period period, TradingPlatform.BusinessLayer.HistoryType historyType, IList<IHistoryItem>? lastHistory = null)
        {
            // Bars of the given period and price type are aggregated from the holder's ticks by
            // the platform's processor, over the holder's time range.
            var barRequestParameters = new HistoryRequestParameters(requestParametersCopy)
            {
                Aggregation = new HistoryAggregationTime(period, historyType)
            };

            var barHistoryItems = Core.Instance.HistoryAggregations.CreateHistoryProcessor(barRequestParameters).AggregateHistory(baseHistoryHolder);

            // When a second bar list is given, each bar takes the Volume of the entry with the
            // same TicksLeft. The search resumes just after the last match, so each entry is used
            // at most once.
            if (lastHistory != null)
            {
                var lastItemIndex = 0;

                for (var i = 0; i < barHistoryItems.Count; i++)
                {
                    if (barHistoryItems[i] is not HistoryItemBar barHistoryItem) continue;

                    for (var j = lastItemIndex; j < lastHistory.Count; j++)
                    {
                        // A non-bar entry ends the search for this bar.
                        if (lastHistory[j] is not HistoryItemBar lastHistoryItem) break;

                        if (barHistoryItem.TicksLeft == lastHistoryItem.TicksLeft)
                        {
                            barHistoryItem.Volume = lastHistoryItem.Volume;
                            j++;
                            lastItemIndex = j;
                            break;
                        }

                        // An entry earlier than the bar ends the search for this bar without
                        // advancing the index, while a later entry is passed over. For example,
                        // bars at 10:02 and 10:01 matched against entries at 10:02 and 10:01 pair
                        // up in turn.
                        if (barHistoryItem.TicksLeft > lastHistoryItem.TicksLeft)
                        {
                            break;
                        }
                    }
                }
            }

            var barHolder = new HistoryHolder(barHistoryItems, barRequestParameters);
            // Every aggregation is saved, and the holder is returned so callers can pass its bars
            // on or feed them to the day-bar update.
            this.historyStorage?.Save(barHolder.ToHistoryInterval(), true);

            return barHolder;
        }

        private void UpdateDayBarForHistory(HistoryHolder historyHolder)
        {

            // A message is pushed only when the creator returns a DayBar for this history.
            if (this.dayBarMessageCreator.UpdateByHistory(historyHolder) is DayBar dayBar)
            {
                this.PushMessage(dayBar);
            }
        }

        private static double GetBasePrice(DayBar dayBar, HistoryType historyType)
        {
            // Fixed fallback used when every field the chosen type considers is NaN, and for
            // history types not listed below.
            var basePrice = 1.11123; // doesn't matter

            switch (historyType)
            {
                case HistoryType.Ask:

                    // Each type prefers its own field and then falls back to the others. For
                    // example, an Ask request with Ask NaN and Bid 1.2 returns 1.2.
                    basePrice = !double.IsNaN(dayBar.Ask) ? dayBar.Ask
                        : !double.IsNaN(dayBar.Bid) ? dayBar.Bid
                        : !double.IsNaN(dayBar.Last) ? dayBar.Last
                        : basePrice;

                    break;

                case HistoryType.Bid:

                    basePrice = !double.IsNaN(dayBar.Bid) ? dayBar.Bid
                        : !double.IsNaN(dayBar.Ask) ? dayBar.Ask
                        : !double.IsNaN(dayBar.Last) ? dayBar.Last
                        : basePrice;

                    break;

                case HistoryType.Last:
                    basePrice = !double.IsNaN(dayBar.Last) ? dayBar.Last
                        : !double.IsNaN(dayBar.Ask) ? dayBar.Ask
                        : !double.IsNaN(dayBar.Bid) ? dayBar.Bid
                        : basePrice;
                    break;

                case HistoryType.BidAsk:
                    // BidAsk uses the midpoint when both sides exist: bid 1.1000 and ask 1.1002
                    // give 1.1001. Otherwise it falls back to Ask, then Bid, then Last.
                    basePrice = !double.IsNaN(dayBar.Ask) && !double.IsNaN(dayBar.Bid) ? (dayBar.Ask + dayBar.Bid) / 2
                        : !double.IsNaN(dayBar.Ask) ? dayBar.Ask
                        : !double.IsNaN(dayBar.Bid) ? dayBar.Bid
                        : !double.IsNaN(dayBar.Last) ? dayBar.Last
                        : basePrice;

                    break;
                default:
                    break;
            }

            return basePrice;
        }
    }
}
