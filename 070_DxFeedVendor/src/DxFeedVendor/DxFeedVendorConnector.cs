/*
 * Connects to a market-data feed and turns the instrument profiles loaded after connecting into
 * platform symbols. It then answers the platform's requests for exchanges, assets, symbols, option
 * series, strikes and history. Connect must succeed first, because it loads the profile cache and
 * sets the candle symbol builder that history requests rely on. GetExchanges fills SymbolsById
 * from that cache, so it has to run before GetSymbols and the option and strike queries, which
 * only read SymbolsById. History arrives as candles from FeedClient and is converted into tick
 * items or bar items.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

using DxFeedVendor.API;
using DxFeedVendor.Utils;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.BusinessLayer.Utils;

using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using com.dxfeed.ipf;
using com.dxfeed.native;
using Instrument = com.dxfeed.ipf.InstrumentProfile;

namespace DxFeedVendor
{
    class DxFeedVendorConnector : DxFeedVendorBase
    {
        /// <summary>
        /// Every symbol built by CreateSymbols gets this value as its QuoteDelay, so quotes are
        /// marked as up to 24 hours behind.
        /// </summary>
        private const int QuoteDelayHours = 24;
        private readonly InstrumentProfileProvider profileProvider;

        public DxFeedVendorConnector()
        {
            // The same provider serves as the platform's InstrumentProvider, and it is the cache
            // that LoadSymbols later reads.
            profileProvider = new InstrumentProfileProvider(Strings.US, Strings.Settings, Strings.Settings);
            this.InstrumentProvider = profileProvider;
        }

        /// <summary>
        /// Profiles are loaded, the symbol builder is set, logging is started and the user is
        /// reported only when FeedClient.Connect succeeds. On failure the reason from the attempt
        /// result is returned, or a generic message when that result is null.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            string host = Utility.ResolveHost(Strings.dxfeed_properties, Strings.demo_dxfeed_com, DxFeedConst.FeedAddress, Strings.service_file_transport_descriptors, 1);
            ConnectionAttemptResult result;
            if (FeedClient.Connect(Strings.symbol, host, connectRequestParameters.CancellationToken, out result))
            {
                // The profile cache must be filled here, because LoadSymbols and
                // GetAvailableDerivatives read it later.
                profileProvider.Load(connectRequestParameters.CancellationToken);

                SymbolBuilder = new CandleSymbolBuilder(new[] { Strings.나스닥전산화 });
                NativeTools.InitializeLogging(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), Strings.log), true, true, false);

                // The null-conditional guards against a missing licence object as well as a
                // missing user.
                if (Core.Instance.Licences?.CurrentUser != null)
                {
                    ReportUser(Core.Instance.Licences.CurrentUser);
                }

                return ConnectionResult.CreateSuccess(Strings.Connection_is_successful);
            }

            return ConnectionResult.CreateFail(result?.Reason ?? Strings.Error_during_connection_process);
        }

        /// <summary>
        /// Fills SymbolsById from every cached profile and registers each symbol with the base
        /// class, subscribing the profile once for each symbol kept.
        /// </summary>
        private void LoadSymbols()
        {
            // ToList iterates over a copy of the cache values rather than the live collection.
            foreach (Instrument profile in profileProvider.SymbolsCache.Values.ToList())
            {
                foreach (var symbol in CreateSymbols(profile))
                {
                    if (symbol.SymbolType == SymbolType.Futures)
                    {
                        // A future expiring 320 days or more from now, for example one 400 days
                        // out, ends the inner loop. Any symbols that CreateSymbols returned after
                        // it for the same profile are then skipped as well. An unset expiration
                        // (MinValue) never triggers this.
                        if (symbol.ExpirationDate != DateTime.MinValue &&
                            (symbol.ExpirationDate - DateTime.UtcNow) >= new TimeSpan(320, 0, 0, 0))
                            break;
                    }
                    SymbolsById[symbol.Id] = symbol; // Save before subscribe.

                    // This runs once for each kept symbol, so a profile that yields several
                    // symbols is subscribed several times.
                    SubscribeProfile(profile, true);
                    base.RegisterSymbol(symbol);
                }
            }
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            // This call is the only place in this class that populates SymbolsById, so GetSymbols,
            // GetAllOptionSeries, GetOptionSeries, GetStrikes and LoadHistory find nothing until
            // GetExchanges has run.
            LoadSymbols(); // Loading Symbols before send Symbols to TP.

            List<MessageExchange> exchanges = new List<MessageExchange>();
            foreach (var initialExchange in InitialExchanges)
            {
                exchanges.Add(CreateExchange(initialExchange));
            }

            exchanges.Add(CreateExchange(Strings.NYSE));
            return exchanges;
        }

        /// <summary>
        /// Indexes is added because CreateSymbols can reclassify symbols as Indexes, and the base
        /// list would otherwise lack that type.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            MessageSymbolTypes symbolTypes = base.GetSymbolTypes(token);
            symbolTypes.SymbolTypes.Add(SymbolType.Indexes);
            return symbolTypes;
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return InitialAssets.Select(CreateAsset).ToList();
        }

        /// <summary>
        /// Returns every loaded symbol in dictionary order, except that the first symbol whose Name
        /// equals Strings.FirstListedSymbol is moved to position 0.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            IList<MessageSymbol> symbols = SymbolsById.Values.ToList();
            var symbol = symbols.FirstOrDefault(s => s.Name == Strings.FirstListedSymbol);
            if (symbol != null)
            {
                symbols.Remove(symbol);
                symbols.Insert(0, symbol);
            }

            return symbols;
        }

        /// <summary>
        /// Builds one series per distinct underlier and expiration pair found among the option
        /// symbols. For example, options on U expiring on dates A, A and B yield the two series U_A
        /// and U_B.
        /// </summary>
        public override IList<MessageOptionSerie> GetAllOptionSeries(CancellationToken token)
        {
            Dictionary<string, HashSet<DateTime>> symbolGroup = new Dictionary<string, HashSet<DateTime>>();
            foreach (var symbol in SymbolsById.Values)
            {
                if (symbol.SymbolType == SymbolType.Options)
                {
                    if (symbolGroup.TryGetValue(symbol.UnderlierId, out var times) == false)
                    {
                        symbolGroup[symbol.UnderlierId] = times = new HashSet<DateTime>();
                    }

                    if (!times.Contains(symbol.ExpirationDate))
                    {
                        times.Add(symbol.ExpirationDate);
                    }
                }
            }

            var optionSeriesList = new List<MessageOptionSerie>();
            foreach (var group in symbolGroup)
            {
                // An underlier that is not itself in SymbolsById produces no series, even if it
                // has options.
                if (SymbolsById.TryGetValue(group.Key, out var underlierSymbol))
                {
                    foreach (var time in group.Value)
                    {
                        // The Id embeds the DateTime through string interpolation, so its text
                        // follows the current culture's date format.
                        optionSeriesList.Add(new MessageOptionSerie()
                        {
                            UnderlierId = underlierSymbol.Id,
                            ExchangeId = underlierSymbol.ExchangeId,
                            ExpirationDate = time,
                            Id = $"{underlierSymbol.Id}_{time}"
                        });
                    }
                }
            }

            return optionSeriesList;
        }

        /// <summary>
        /// This works like GetAllOptionSeries for a single underlier, but it takes the UnderlierId
        /// and ExchangeId from the request instead of looking up the underlier symbol. It returns
        /// an empty list when no options match.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            Dictionary<DateTime, MessageOptionSerie> series = new Dictionary<DateTime, MessageOptionSerie>();

            foreach (var symbol in SymbolsById.Values)
            {
                if (symbol.SymbolType == SymbolType.Options && symbol.UnderlierId == requestParameters.UnderlierId &&
                    !series.ContainsKey(symbol.ExpirationDate))
                {
                    series[symbol.ExpirationDate] = new MessageOptionSerie()
                    {
                        UnderlierId = requestParameters.UnderlierId,
                        ExchangeId = requestParameters.ExchangeId,
                        ExpirationDate = symbol.ExpirationDate,
                        Id = $"{requestParameters.UnderlierId}_{symbol.ExpirationDate}"
                    };
                }
            }

            return series.Values.ToList();
        }

        /// <summary>
        /// Expiration must equal the requested DateTime exactly, including the time part, for an
        /// option to count as a strike.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> strikes = new List<MessageSymbolInfo>();

            foreach (var symbol in SymbolsById.Values)
            {
                if (symbol.SymbolType == SymbolType.Options && symbol.UnderlierId == requestParameters.UnderlierId &&
                    symbol.ExpirationDate == requestParameters.ExpirationDate)
                {
                    strikes.Add(symbol);
                }
            }

            return strikes;
        }

        /// <summary>
        /// Returns an empty list on cancellation, on an unknown symbol, for BidAsk tick history, or
        /// for an aggregation that is neither tick nor time.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            List<IHistoryItem> history = new List<IHistoryItem>();

            var token = requestParameters.CancellationToken;
            if (token.IsCancellationRequested)
                return history;

            if (!SymbolsById.TryGetValue(requestParameters.SymbolId, out var symbol))
                return history;

            if (requestParameters.Aggregation is HistoryAggregationTick tickAggregation)
            {
                if (tickAggregation.HistoryType == HistoryType.BidAsk)
                    return history;

                var historyType = dxFeedUtils.ToCandleAttribute(tickAggregation.HistoryType);
                var currentSource = dxFeedUtils.ToCandleAttribute(Period.TICK1);

                // IsXNAS is passed to the builder, so the candle symbol differs for symbols listed
                // on XNAS.
                var candleSymbol = SymbolBuilder.Build(new DxFeedSymbol(requestParameters.SymbolId, symbol.SymbolType, currentSource, historyType)
                {
                    IsXNAS = symbol.ExchangeId.Equals(Strings.XNAS)
                });

                // Holds the last timestamp emitted, which keeps the tick timestamps strictly
                // increasing.
                long lastTickUsed = 0;

                var candles = FeedClient.LoadCandles(candleSymbol, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken);
                // The candles are walked from last to first, so the output order is the reverse of
                // the list returned by LoadCandles. Candles with a NaN close or volume are
                // dropped.
                for (int i = candles.Count - 1; i >= 0; i--)
                {
                    var candle = candles[i];
                    if (double.IsNaN(candle.Close) || double.IsNaN(candle.Volume)) continue;
                    var historyItem = new HistoryItemLast()
                    {
                        Price = candle.Close,
                        Volume = candle.Volume,
                    };
                    historyItem.TicksLeft = candle.Time.Ticks;
                    // A candle with BidVolume set is marked Sell. If BidVolume is NaN, the candle
                    // is marked Buy when AskVolume is set and NotSet when both are NaN.
                    historyItem.AggressorFlag = double.IsNaN(candle.BidVolume)
                            ? (double.IsNaN(candle.AskVolume) ? AggressorFlag.NotSet : AggressorFlag.Buy)
                            : AggressorFlag.Sell;
                    // Ties are pushed forward by one tick. For example, three candles all at T
                    // become T, T+1 and T+2, and a later candle at T+1 becomes T+3.
                    if (historyItem.TicksLeft <= lastTickUsed)
                        historyItem.TicksLeft = lastTickUsed + 1;
                    lastTickUsed = historyItem.TicksLeft;
                    history.Add(historyItem);
                }
            }
            else if (requestParameters.Aggregation is HistoryAggregationTime timeAggregation)
            {
                var period = timeAggregation.Period;

                var historyType = dxFeedUtils.ToCandleAttribute(timeAggregation.HistoryType);
                var currentSource = dxFeedUtils.ToCandleAttribute(period);
                var candleSymbol = SymbolBuilder.Build(new DxFeedSymbol(requestParameters.SymbolId, symbol.SymbolType, currentSource, historyType)
                {
                    IsXNAS = symbol.ExchangeId.Equals(Strings.XNAS)
                });
                IList<IDxCandle> candles = FeedClient.LoadCandles(candleSymbol, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken);
                // Bars are reversed the same way as the ticks, but their times are not adjusted
                // and NaN values are not filtered.
                for (int i = candles.Count - 1; i >= 0; i--)
                {
                    var candle = candles[i];
                    var historyItem = CreateHistoryItemBar(candle);
                    history.Add(historyItem);
                }
            }
            return history;
        }

        /// <summary>
        /// Only profiles that the provider reports as having weekly options are offered option
        /// derivatives.
        /// </summary>
        protected override AvailableDerivatives GetAvailableDerivatives(Instrument t)
        {
            if (profileProvider.HasWeeklyOptions(t))
                return AvailableDerivatives.Options;

            return AvailableDerivatives.None;
        }

        /// <summary>
        /// Each symbol from the base class gets the fixed quote delay. Only the Strings.VIX and
        /// Strings.RUT symbols on exchange Strings.XASE are turned into indexes that use Last
        /// history.
        /// </summary>
        protected override MessageSymbol[] CreateSymbols(Instrument t, string securityName = null)
        {
            var symbols = base.CreateSymbols(t, securityName);
            foreach (var symbol in symbols)
            {
                symbol.QuoteDelay = TimeSpan.FromHours(QuoteDelayHours);
                if (symbol.ExchangeId == Strings.XASE)
                {
                    if (symbol.Name == Strings.VIX || symbol.Name == Strings.RUT)
                    {
                        symbol.SymbolType = SymbolType.Indexes; // VIX, RUT only
                        symbol.HistoryType = HistoryType.Last;
                    }
                }
            }

            return symbols;
        }

        /// <summary>
        /// Does nothing for a null user or an empty email. Otherwise it posts the email as JSON on
        /// a background task, so Connect does not wait for the request.
        /// </summary>
        private void ReportUser(UserInfo userInfo)
        {
            if (string.IsNullOrEmpty(userInfo?.Email))
            {
                return;
            }

            // Calling .Result blocks only this background task. Any exception, including the
            // 10-second timeout, is logged rather than rethrown, and the response is not
            // inspected.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    using (HttpClient client = new HttpClient())
                    {
                        client.DefaultRequestHeaders.Authorization =
                            new AuthenticationHeaderValue(Strings.AuthScheme, Strings.AuthParameter);
                        client.Timeout = TimeSpan.FromSeconds(10);

                        string requestContent = JsonConvert.SerializeObject(new UserEmailRequest(userInfo.Email));

                        var response = client.PostAsync(Strings.Firebase_RTDB, new StringContent(requestContent, System.Text.Encoding.UTF8, Strings.MediaType)).Result;
                    }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }
            });
        }

        /// <summary>
        /// Maps the candle fields one to one onto a bar, with the candle Count becoming the bar's
        /// tick count.
        /// </summary>
        internal static HistoryItemBar CreateHistoryItemBar(IDxCandle candle)
        {
            HistoryItemBar hi = new HistoryItemBar()
            {
                TicksLeft = candle.Time.Ticks,
                Open = candle.Open,
                Close = candle.Close,
                High = candle.High,
                Low = candle.Low,
                Volume = candle.Volume,
                Ticks = candle.Count,
                OpenInterest = candle.OpenInterest
            };
            return hi;
        }
    }
}
