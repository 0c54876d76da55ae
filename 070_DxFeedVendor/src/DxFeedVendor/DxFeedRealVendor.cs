/*
 * Adapts a dxFeed market-data connection to the trading platform as a vendor. Connect picks a
 * token, email or login/password route from the connection settings. On success it creates the
 * screener and sessions managers, loads a fixed list of futures contracts and builds
 * trading-session containers from those symbols' trading hours, and all of these later calls
 * depend on that. History requests for volume-profile aggregation and volume-analysis requests are
 * answered by fetching per-price candles in day-sized pieces and summing them into price levels.
 * Screener requests run asynchronously and report back through pushed messages.
 */
namespace DxFeedVendor
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using AuthenticodeExaminer;
    using com.dxfeed.api;
    using com.dxfeed.api.candle;
    using com.dxfeed.ipf;
    using com.dxfeed.native;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using ScreenerDataModelsLibrary;
    using ScreenerDataModelsLibrary.Models.ScreenerOperands;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    using API.Models;
    using API.REST;
    using API.REST.Screener;

    using global::DxFeedVendor.Utils;
    using SessionsManagers;
    using SymbolsProvider;

    using ScreenerExtensions = global::DxFeedVendor.Utils.Extensions;
    using System.IO;
    using System.Reflection;
    using System.Security.Cryptography.X509Certificates;
    using System.Collections.Concurrent;


    // ReSharper disable once ArrangeNamespaceBody
    class DxFeedRealVendor : DxFeedCommonVendor
    {
        #region Fields

        /// <summary>
        /// Created only after a successful Connect with the client's access token; the screener
        /// branches of SendCustomRequest use it without a null check, so they rely on a prior
        /// successful connection.
        /// </summary>
        private DxFeedScreenerManager screenerManger;

        /// <summary>
        /// Built in Connect before symbols and sessions are loaded, because PopulateSessions,
        /// GetSessions and GetNonFixedSymbol all read its containers.
        /// </summary>
        private SessionsManagers.DxFeedSymbolSessionsManager sessionsManager;

        /// <summary>
        /// Filled once per connection by LoadSymbols and returned as is by GetSymbols.
        /// </summary>
        private readonly List<MessageSymbol> symbols = new List<MessageSymbol>();

        #endregion Fields

        #region Properties

        /// <summary>
        /// True only when the "Volume Analysis source" setting reads "Profiles (basic values)",
        /// which is also the default passed when that setting is not visible; it switches on the
        /// time-statistics aggregation and volume-analysis availability.
        /// </summary>
        public bool UseVolumeAnalysisProfiles { get; private set; }

        #endregion Properties

        #region Constructors

        /// <summary>The instrument-profile service the symbols are read from.</summary>
        internal static string IpfUrl = "https://tools.dxfeed.com/ipf";

        /// <summary>The feeds a token login connects to: the demo one and the production one.</summary>
        internal static string TokenDemoFeed = "rt14.ec2.dxfeed.com:7502";
        /// <summary>
        /// Chosen in Connect by comparing the "Enviroment" setting with Vendor.CONNECTION_DEMO; any
        /// other value, including the empty default, selects this production feed.
        /// </summary>
        internal static string TokenFeed = "get-prod-auther-rt.dxfeed.com:7920";

        public DxFeedRealVendor()
        {
            // The symbols provider is fixed at construction with the instrument-profile URL and
            // its credentials, so symbol search works independently of which login route Connect
            // later takes.
            this.symbolsProvider = new DxFeedSymbolsProvider(IpfUrl, "<IPF_LOGIN>", "<IPF_PASSWORD>");
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Returns early with a failure for each missing or empty required setting, so the client
        /// is never asked to connect with incomplete credentials.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            IList<SettingItem> settings = connectRequestParameters.ConnectionSettings;
            IProgress<string> progress = connectRequestParameters.ConnectingProgress;
            // The first argument of each GetVisibleValueOrDefault call is the default used when
            // the setting is not visible; these raw strings are only turned into vendor options
            // after the connection succeeds.
            var volumeAnalysisSource = settings.GetVisibleValueOrDefault<string>("Profiles (basic values)", path: new string[] { "AdditionalParametersGroup", "Volume Analysis source" });
            var closePriceType = settings.GetVisibleValueOrDefault<string>("Settlement price", path: new string[] { "AdditionalParametersGroup", "History candle close price" });
            this.UseTick1DataforNTicksBars = settings.GetVisibleValueOrDefault(defaultValue: false, path: new string[] { "AdditionalParametersGroup", "USE_TICK1DATA_FOR_NTICKS_BARS_SI" });
            var domAggregationString = settings.GetVisibleValueOrDefault("Full", path: new string[] { "AdditionalParametersGroup", "Orderbook aggregation" });

            // connection
            string error;
            bool response;

            // token path
            var tokenString = settings.GetItemByPath(new string[] { "ConnectionGroup", "AuthToken" })?.Value as string;
            
            // A null token means the AuthToken setting is absent or not a string, and the
            // login-based route is used; an existing but empty token is a hard failure instead.
            if (tokenString != null)
            {
                if (string.IsNullOrEmpty(tokenString))
                {
                    return ConnectionResult.CreateFail(loc._("Auth token is empty"));
                }

                var server = settings.GetVisibleValueOrDefault<string>(string.Empty, path: new string[] { "ConnectionGroup", "Enviroment" }) == Vendor.CONNECTION_DEMO ? TokenDemoFeed : TokenFeed;
                
                // In the token route, allowed subscriptions come from the settings selector rather
                // than from the client, so the manager must exist before connecting; without the
                // selector the connection is refused.
                if (settings.GetItemByPath(new string[] { "ConnectionGroup", "AllowedSubscriptions" }) is SettingItemSelector selectorItem)
                {
                    this.userActiveSubscriptionManager = new API.DxFeedUserActiveSubscriptionsManager(selectorItem.Items.ToArray());
                }
                else
                {
                    return ConnectionResult.CreateFail(loc._("Allowed subscriptions are missing"));
                }
                
                response = this.client.Connect(server, tokenString, connectRequestParameters.CancellationToken, out DxFeedError connectionError);
                error = connectionError.Reason;
            }
            else
            {
                var dataServer = string.Empty;
                var endpoint = string.Empty;

                SettingItem settingItem = settings.GetItemByPath(new string[] { "AdditionalParametersGroup", "Authorization endpoint" });

                if (settingItem != null)
                {
                    endpoint = settingItem.Value?.ToString();
                }

                if (string.IsNullOrEmpty(endpoint))
                {
                    return ConnectionResult.CreateFail(loc._("Authorization endpoint is missing"));
                }

                settingItem = settings.GetItemByPath(new string[] { "AdditionalParametersGroup", "Connection data server" });

                if (settingItem != null)
                {
                    dataServer = settingItem.Value?.ToString();
                }

                if (string.IsNullOrEmpty(dataServer))
                {
                    return ConnectionResult.CreateFail(loc._("Connection data server is missing"));
                }

                // One specific data server address is replaced by the same address that TokenFeed
                // holds before connecting.
                if (dataServer == "carema.dxfeed.com:7920")
                {
                    dataServer = "get-prod-auther-rt.dxfeed.com:7920";
                }

                // With email authentication the user's platform licence email replaces login and
                // password; a missing email fails the connection before any network call.
                if (settings.GetValueOrDefault(false, path: new string[] { "ConnectionGroup", "UseEmailAuth" }))
                {
                    var email = Core.Instance.Licences.CurrentUser?.Email;

                    if (string.IsNullOrEmpty(email))
                    {
                        return ConnectionResult.CreateFail(loc._("User email is missing."));
                    }

                    response = this.client.Connect(email, dataServer, endpoint, connectRequestParameters.CancellationToken, out DxFeedError emailConnectionError);
                    error = emailConnectionError.Reason;
                }
                else
                {
                    var login = string.Empty;
                    var password = string.Empty;

                    settingItem = settings.GetItemByPath(new string[] { "ConnectionGroup", Vendor.LOGIN_PARAMETER_USER });

                    if (settingItem != null)
                    {
                        login = settingItem.Value?.ToString();
                    }

                    if (string.IsNullOrEmpty(login))
                    {
                        return ConnectionResult.CreateFail(loc._("Login is empty"));
                    }

                    settingItem = settings.GetItemByPath(new string[] { "ConnectionGroup", Vendor.LOGIN_PARAMETER_PASSWORD });

                    if (settingItem != null)
                    {
                        // The password setting's value is cast straight to PasswordHolder, so a
                        // value of any other type would throw here rather than fail with a
                        // message.
                        password = ((PasswordHolder)settingItem.Value).Password.ToString();
                    }

                    if (string.IsNullOrEmpty(password))
                    {
                        return ConnectionResult.CreateFail(loc._("Password is empty"));
                    }

                    response = this.client.Connect(login, password, dataServer, endpoint, connectRequestParameters.CancellationToken, out DxFeedError connectionError);
                    error = connectionError.Reason;
                }

                // For login routes the subscription manager is built from what the client reports
                // after the connect attempt, and this happens whether or not the attempt
                // succeeded.
                this.userActiveSubscriptionManager = new API.DxFeedUserActiveSubscriptionsManager(this.client.ActiveSubscriptions);
            }

            if (response)
            {
                // The native library log file is placed next to this assembly, with debug and info
                // output suppressed and only errors written.
                string nativeFolderPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "dxf_client.log");

                NativeTools.InitializeLogging(
                    logPath: nativeFolderPath,
                    noDebug: true,
                    noInfo: true,
                    noError: false
                );

                this.screenerManger = new DxFeedScreenerManager(client.AccessToken, client.IsDevelopmentConnection);
                // Sessions are prepared for a window from 7 days before today's UTC date to 7 days
                // after it: today minus 7 plus 14 days.
                DateTime instrumentsDateFrom = Core.Instance.TimeUtils.DateTimeUtcNow.Date.AddDays(-7);
                DateTime instrumentsDateTo = instrumentsDateFrom.AddDays(14);
                this.sessionsManager = new SessionsManagers.DxFeedSymbolSessionsManager(instrumentsDateFrom, instrumentsDateTo);

                progress?.Report(loc._("Loading symbols..."));
                // Symbols must be loaded before PopulateSessions, because the session schedule IDs
                // are collected from the loaded symbols' trading hours.
                this.LoadSymbols(connectRequestParameters.CancellationToken);

                progress?.Report(loc._("Loading sessions..."));
                this.PopulateSessions();

                this.UseVolumeAnalysisProfiles = volumeAnalysisSource == "Profiles (basic values)";
                // Only the exact strings shown select Settlement or MarketByOrder; any other text
                // falls back to Last close prices and MarketByPrice aggregation.
                this.CandleClosePriceType = closePriceType == "Settlement price" ? DxFeedCandleClosePriceType.Settlement : DxFeedCandleClosePriceType.Last;
                this.DomAggregationType = domAggregationString == "Full" ? DxFeedDomAggregation.MarketByOrder : DxFeedDomAggregation.MarketByPrice;
                return ConnectionResult.CreateSuccess();
            }

            // When the client gives no reason, a generic message is used so the failure result
            // always has text.
            return ConnectionResult.CreateFail(error ?? "Unknown reason");
        }

        public override void Disconnect()
        {
            // Null-conditional calls let Disconnect run even when Connect failed before the
            // managers were created.
            this.sessionsManager?.Dispose();
            this.screenerManger?.Dispose();
            base.Disconnect();
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            IList<MessageRule> rules = base.GetRules(token);

            // Screener rules are added only for subscriptions that support the scanner; 'contains'
            // conditions are then explicitly reported as unavailable.
            if (this.userActiveSubscriptionManager.SupportScanner)
            {
                rules.Add(new MessageRule() { Name = "Allow screener", Value = true });
                rules.Add(new MessageRule() { Name = "Allow 'contains' screener conditions", Value = false });
            }

            return rules;
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return this.symbols;
        }

        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            return this.sessionsManager.Containers.ToList();
        }

        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            // Cache membership is checked before the base call, so isNewSymbol reflects whether
            // the symbol existed before this request and session work is done only once per
            // symbol.
            bool isNewSymbol = !this.messageSymbolCache.ContainsKey(requestParameters.SymbolId);
            var symbol = base.GetNonFixedSymbol(requestParameters);

            if (isNewSymbol && symbol.TryGetTradingHours(out string tradingHours))
            {
                // The symbol's trading-hours string is used as the key to find its sessions
                // container; when one is found, its Id links the symbol to it.
                var sessionsContainer = this.sessionsManager.GetSessionContainer(tradingHours);

                if (sessionsContainer != null)
                {
                    symbol.SessionsContainerId = sessionsContainer.Id;
                }

                this.PushMessage(sessionsContainer);
            }

            return symbol;
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var metadata = base.GetHistoryMetadata(cancelationToken);

            // With profiles enabled, "Time statistics" is added once to the allowed aggregations,
            // and its periods are limited to the listed minute, hour and daily ones.
            if (this.UseVolumeAnalysisProfiles)
            {
                var timeStatisticsAggregationList = metadata.AllowedAggregations.ToList();

                if (!timeStatisticsAggregationList.Contains("Time statistics"))
                {
                    timeStatisticsAggregationList.Add("Time statistics");
                }

                metadata.AllowedAggregations = timeStatisticsAggregationList.ToArray();

                metadata.AllowedPeriodsHistoryAggregationTimeStatistics = new[]
                {
                    Period.MIN1,
                    Period.MIN5,
                    Period.MIN10,
                    Period.MIN15,
                    Period.MIN30,
                    Period.HOUR1,
                    Period.HOUR2,
                    Period.HOUR4,
                    Period.DAY1,
                };
            }

            return metadata;
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var aggregation = requestParameters.Aggregation;

            // Only volume-profile aggregation is built here; every other aggregation goes to the
            // base implementation.
            if (aggregation is HistoryAggregationVolumeProfile ti)
            {
                // A symbol that is not in the cache yields an empty history instead of an error.
                if (!this.messageSymbolCache.TryGetValue(requestParameters.SymbolId, out MessageSymbol symbol))
                {
                    return new List<IHistoryItem>();
                }

                var list = new List<IHistoryItem>();

                var candles = new List<DxFeedCandlePriceLevel>();
                var fromTime = requestParameters.FromTime;
                var toTime = requestParameters.ToTime;

                // Candles are requested with a price-level attribute, and the code treats each
                // returned candle's Close as the price of one level within its time bucket; the
                // XNAS flag is passed through from the symbol's exchange.
                var symbolType = this.userActiveSubscriptionManager.GetCandleSymbol(
                    new GetCandleSymbolParameters(
                        symbol.Id,
                        symbol.SymbolType,
                        ti.Period.ToDxFeed(),
                        HistoryType.Last.ToDxFeed()
                        )
                    {
                        PriceLevel = CandleSymbolAttributes.PriceLevel.NewPriceLevel(0),
                        IsXNAS = symbol.ExchangeId.Equals("XNAS"),
                    });

                // The range is fetched one day at a time; subtracting a millisecond from each
                // piece's end keeps adjacent pieces from overlapping at their shared boundary.
                foreach (var internalRange in new Interval<DateTime>(fromTime, toTime).Split(TimeSpan.FromDays(1), true))
                {
                    var response = this.client.GetCandleHistory(symbolType, internalRange.From, internalRange.To.AddMilliseconds(-1), requestParameters.CancellationToken);

                    if (response is { Count: > 0 })
                    {
                        candles.AddRange(response);
                    }
                }

                // Candles with no time or a NaN close are dropped, and the rest are grouped by
                // time so that each group becomes one profile item.
                var responsesByDay = candles.Where(l => l.Time != default).Where(l => !double.IsNaN(l.Close)).GroupBy(l => l.Time).ToDictionary(i => i.Key, i => i.ToList());

                foreach (var dayCandles in responsesByDay)
                {
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    // When a sessions container is given, time buckets whose date it does not
                    // contain are skipped.
                    if (requestParameters.SessionsContainer != null)
                    {
                        if (!requestParameters.SessionsContainer.ContainsDate(dayCandles.Key.Ticks))
                        {
                            continue;
                        }
                    }

                    var dayDataItem = new HistoryItemVolumeProfile
                    {
                        TicksLeft = dayCandles.Key.Ticks
                    };

                    foreach (var candle in dayCandles.Value)
                    {
                        // Closes are rounded to the symbol's tick size before use as keys, so
                        // candles whose closes differ by less than a tick merge into one level.
                        var price = candle.Close.RoundToTicksize(symbol);

                        if (!dayDataItem.PriceLevels.TryGetValue(price, out VolumeDataItem volumeDataItem))
                        {
                            volumeDataItem = new VolumeDataItem
                            {
                                Trades = 0,
                                Volume = 0,
                                SellVolume = 0,
                                BuyVolume = 0,
                            };

                            dayDataItem.PriceLevels[price] = volumeDataItem;
                        }

                        volumeDataItem.Trades += (int)candle.Count;
                        volumeDataItem.Volume += candle.Volume;

                        // Bid volume is counted as sell volume and ask volume as buy volume; null
                        // or NaN values add nothing, while total volume and trade count are always
                        // summed.
                        if (candle.BidVolume != null)
                        {
                            if (!double.IsNaN((double)candle.BidVolume))
                            {
                                volumeDataItem.SellVolume += (double)candle.BidVolume;
                            }
                        }

                        if (candle.AskVolume != null)
                        {
                            if (!double.IsNaN((double)candle.AskVolume))
                            {
                                volumeDataItem.BuyVolume += (double)candle.AskVolume;
                            }
                        }
                    }

                    list.Add(dayDataItem);
                }

                return list;
            }

            return base.LoadHistory(requestParameters);
        }

        public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            // Availability follows UseVolumeAnalysisProfiles; each listed period is downloaded in
            // 30-day steps.
            return new VolumeAnalysisMetadata
            {
                VolumeAnalysisAvailability = this.UseVolumeAnalysisProfiles ? VolumeAnalysisAvailability.Always : VolumeAnalysisAvailability.None,
                DownloadingStepByPeriod = new Dictionary<Period, TimeSpan>
                {
                    [Period.MIN1] = TimeSpan.FromDays(30),
                    [Period.MIN5] = TimeSpan.FromDays(30),
                    [Period.MIN10] = TimeSpan.FromDays(30),
                    [Period.MIN15] = TimeSpan.FromDays(30),
                    [Period.MIN30] = TimeSpan.FromDays(30),
                    [Period.HOUR1] = TimeSpan.FromDays(30),
                    [Period.DAY1] = TimeSpan.FromDays(30),
                },
            };
        }

        public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            var symbol = requestParameters.SymbolId;
            var fromTime = requestParameters.FromTime;
            var toTime = requestParameters.ToTime;
            var period = requestParameters.Period;
            var token = requestParameters.CancellationToken;
            var data = this.PrivateVolumeAnalysis(symbol, period, fromTime, toTime, requestParameters.SessionsContainer, token);

            return data;
        }
        
        /// <summary>
        /// Mirrors the volume-profile branch of LoadHistory, but it scales volumes by the round-lot
        /// size, tracks per-bucket totals and reports the interval it actually covered.
        /// </summary>
        protected virtual VendorVolumeAnalysisByPeriodResponse PrivateVolumeAnalysis(string symbol, Period period, DateTime fromTime, DateTime toTime, ISessionsContainer sessionsContainer, CancellationToken token)
        {
            if (!this.messageSymbolCache.TryGetValue(symbol, out MessageSymbol messageSymbol))
            {
                return VendorVolumeAnalysisByPeriodResponse.CreateError("Error. Symbol not found");
            }

            var list = new List<VolumeAnalysisData>();
            var leftRepeatedInterval = default(Interval<DateTime>);

            var candles = new List<DxFeedCandlePriceLevel>();

            // For daily periods ending within an hour of now, the range is widened: a span shorter
            // than a day starts one day earlier, and the end moves 5 days ahead. For example, 12
            // hours ending now become 36 hours before now to 5 days after now.
            if (period.BasePeriod == BasePeriod.Day && Math.Abs((Core.Instance.TimeUtils.DateTimeUtcNow - toTime).Ticks) <= TimeSpan.FromHours(1).Ticks)
            {
                if (toTime - fromTime < TimeSpan.FromDays(1))
                {
                    fromTime = fromTime.AddDays(-1);
                }

                toTime = toTime.AddDays(5);
            }

            var symbolType = this.userActiveSubscriptionManager.GetCandleSymbol(
                new GetCandleSymbolParameters(
                    symbol,
                    messageSymbol.SymbolType,
                    period.ToDxFeed(),
                    HistoryType.Last.ToDxFeed()
                    )
                {
                    PriceLevel = CandleSymbolAttributes.PriceLevel.NewPriceLevel(0),
                    IsXNAS = messageSymbol.ExchangeId.Equals("XNAS"),
                });

            // Periods of a day or longer are fetched in 10-day pieces and shorter ones in 1-day
            // pieces, which lowers the request count for long daily ranges.
            var use10DaysForDaily = period >= Period.DAY1;

            var internalIntervals = new Interval<DateTime>(fromTime, toTime).Split(TimeSpan.FromDays(use10DaysForDaily ? 10 : 1), true);

            foreach (var internalRange in internalIntervals)
            {
                var response = this.client.GetCandleHistory(symbolType, internalRange.From, internalRange.To.AddMilliseconds(-1), token);

                if (response is { Count: > 0 })
                {
                    candles.AddRange(response);
                }
            }

            // Candles are grouped by their time; buckets with a default time are skipped in the
            // loop below rather than here.
            var candlesInDescendingOrder = candles.GroupBy(l => l.Time).ToDictionary(l => l.Key, l => l.ToList());

            // Symbols with no known round-lot size use 1, which leaves volumes unchanged; with a
            // lot of 100, a bid volume of 500 becomes a sell volume of 5.
            double roundLotSize = this.symbolsEquitiesRoundLotSize.GetValueOrDefault(symbol, 1);

            foreach (var candleDayItem in candlesInDescendingOrder)
            {
                if (token.IsCancellationRequested)
                {
                    break;
                }

                if (candleDayItem.Key == default)
                {
                    continue;
                }

                if (sessionsContainer != null)
                {
                    if (!sessionsContainer.ContainsDate(candleDayItem.Key.Ticks))
                    {
                        continue;
                    }
                }

                double buyVolume = default;
                double sellVolume = default;
                int allTrades = default;
                double allVolume = default;

                var volumeAnalysisData = new VolumeAnalysisData
                {
                    TimeLeft = candleDayItem.Key,
                };

                foreach (var item in candleDayItem.Value)
                {
                    // A candle with a NaN close is skipped, so it adds nothing to its level or to
                    // the bucket totals.
                    if (double.IsNaN(item.Close))
                    {
                        continue;
                    }

                    var newElement = new VolumeAnalysisItem
                    {
                        Trades = (int)item.Count,
                    };

                    if (item.BidVolume != null)
                    {
                        if (!double.IsNaN((double)item.BidVolume))
                        {
                            var sellByVolume = (double)item.BidVolume / roundLotSize;
                            sellVolume += sellByVolume;
                            newElement.SellVolume = sellByVolume;
                        }
                    }

                    if (item.AskVolume != null)
                    {
                        if (!double.IsNaN((double)item.AskVolume))
                        {
                            var buyByVolume = (double)item.AskVolume / roundLotSize;
                            buyVolume += buyByVolume;
                            newElement.BuyVolume = buyByVolume;
                        }
                    }

                    newElement.Volume = item.Volume / roundLotSize;
                    allTrades += newElement.Trades;
                    allVolume += newElement.Volume;

                    var price = item.Close.RoundToTicksize(messageSymbol);

                    // A second candle that rounds to an existing price is merged into that level
                    // with Combine instead of being added again.
                    if (volumeAnalysisData.PriceLevels.ContainsKey(price))
                    {
                        volumeAnalysisData.PriceLevels[price].Combine(newElement);
                    }
                    else
                    {
                        volumeAnalysisData.PriceLevels.Add(price, newElement);
                    }
                }

                volumeAnalysisData.Total = new VolumeAnalysisItem
                {
                    Volume = allVolume,
                    BuyVolume = buyVolume,
                    SellVolume = sellVolume,
                    Trades = allTrades,
                };

                // A bucket is returned only if it has at least one price level, so buckets where
                // every close was NaN are left out.
                if (volumeAnalysisData.PriceLevels.Count > 0)
                {
                    list.Add(volumeAnalysisData);
                }
            }

            if (list.Count != 0)
            {
                var firstElement = candlesInDescendingOrder.First().Key;
                var lastElement = candlesInDescendingOrder.Last().Key;
                // The covered interval runs from the first grouped time to the last grouped time
                // plus one period, and is cut at toTime. For example, with MIN1 and times 10:00
                // and 10:59, it is 10:00 to 11:00, or to toTime if that is earlier.
                leftRepeatedInterval = new Interval<DateTime>(firstElement, lastElement.AddTicks(period.Ticks));

                if (leftRepeatedInterval.To > toTime)
                {
                    leftRepeatedInterval = new Interval<DateTime>(leftRepeatedInterval.From, toTime);
                }

                return VendorVolumeAnalysisByPeriodResponse.CreateSuccess(list, leftRepeatedInterval);
            }

            // When no data was produced, the whole requested range is reported as covered; this is
            // the range after any daily widening above.
            return VendorVolumeAnalysisByPeriodResponse.CreateSuccess(list, new Interval<DateTime>(fromTime, toTime));
        }

        public override void SendCustomRequest(RequestParameters parameters)
        {

            // Both screener branches return right away and deliver their results later as pushed
            // messages from task continuations; base.SendCustomRequest is still called for every
            // request.
            if (parameters is GetScreenerOperandsRequest screenerOperandsrequest)
            {
                this.screenerManger.LoadOperandsAsync().ContinueWith(t =>
                {
                    var screenerOperandsMessage = new ScreenerOperandsMessage
                    {
                        Operands = t.Result?.ToArray() ?? Array.Empty<QScreenerOperand>()
                    };

                    this.PushMessage(screenerOperandsMessage);
                });
            }
            else if (parameters is GetScreenerFilterRequest screenerFiltrationRequest)
            {
                var matchedSymbols = new Dictionary<string, string>();
                var operandNames = new HashSet<string>();
                var outputsBySymbolId = new Dictionary<string, IDictionary<string, object>>();

                this.screenerManger.SendFilterRequestAsync(screenerFiltrationRequest.Expressions, screenerFiltrationRequest.ResultsLimit)
                    .ContinueWith(t =>
                    {
                        // The first pass maps each returned symbol to its cached symbol Id, or to
                        // null when it is not cached yet; a symbol repeated across results keeps
                        // one entry.
                        if (t.Result is { } results)
                        {
                            foreach (var result in results)
                            {
                                if (result.Entries is not null)
                                {
                                    foreach (var entry in result.Entries)
                                    {
                                        if (this.messageSymbolCache.TryGetValue(entry.Symbol, out var element))
                                        {
                                            matchedSymbols[entry.Symbol] = element.Id;
                                        }
                                        else
                                        {
                                            matchedSymbols[entry.Symbol] = null;
                                        }
                                    }
                                }
                            }

                            // Symbols missing from the cache are looked up through the symbols
                            // provider in chunks of 20. Each new symbol message is cached,
                            // registered with its exchange and asset, and checked, and the first
                            // created message's Id becomes the symbol's match.
                            foreach (var symbolChunk in matchedSymbols.Keys.Where(s => !this.messageSymbolCache.ContainsKey(s)).ToList().ToList().SplitList(20))
                            {
                                foreach (var element in this.symbolsProvider.SearchSymbols(symbolChunk.ToArray(), screenerFiltrationRequest.CancellationToken))
                                {
                                    var messageSymbols = this.CreateSymbolMessages(element, null);

                                    foreach (var messageSymbol in messageSymbols)
                                    {
                                        if (!this.messageSymbolCache.ContainsKey(messageSymbol.Id))
                                        {
                                            this.messageSymbolCache[messageSymbol.Id] = messageSymbol;
                                            this.UpdateExchangesAndAssets(element, true);
                                            this.CheckSymbol(messageSymbol);
                                        }
                                    }

                                    if (messageSymbols.Length != 0)
                                    {
                                        matchedSymbols[element.GetSymbol()] = messageSymbols[0].Id;
                                    }
                                }
                            }

                            // The third pass collects output values only for resolved symbols,
                            // pairing each output with the name at the same index in OutputNames;
                            // a repeated name overwrites the earlier value for that symbol.
                            foreach (var result in results)
                            {
                                if (result.Entries is not null)
                                {
                                    foreach (var entry in result.Entries)
                                    {
                                        if (matchedSymbols.TryGetValue(entry.Symbol, out var symbolId) && !string.IsNullOrEmpty(symbolId))
                                        {
                                            if (!outputsBySymbolId.TryGetValue(symbolId, out var outputsDict))
                                            {
                                                outputsBySymbolId[symbolId] = outputsDict = new Dictionary<string, object>();
                                            }

                                            for (int i = 0; i < entry.Outputs.Length; i++)
                                            {
                                                var operandName = result.OutputNames[i];
                                                var outputValue = entry.Outputs[i];
                                                outputsDict[operandName] = this.screenerManger.FormatOutputValue(operandName, outputValue);
                                                operandNames.Add(operandName);
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        // SymbolIDs holds one value per distinct returned symbol and can include
                        // nulls for symbols the search did not resolve.
                        var searcherResultMessage = new ScreenerFiltrationMessageWithOperandValues
                        {
                            RequestID = screenerFiltrationRequest.RequestId,
                            SymbolIDs = matchedSymbols.Values.ToArray(),
                            OperandNames = operandNames.ToArray(),
                            OperandValuesBySymbolId = outputsBySymbolId,
                            Progress = screenerFiltrationRequest.Progress
                        };

                        this.PushMessage(searcherResultMessage);
                    });
            }

            base.SendCustomRequest(parameters);
        }

        private void LoadSymbols(CancellationToken token)
        {
            // The symbol list is a fixed set of futures roots, each with its exchange code,
            // grouped by exchange.
            var symbols = new List<string>
            {
                // CME Group
                "/BTC:XCME", "/M6A:XCME", "/M6B:XCME", "/M2K:XCME", "/MES:XCME", "/MNQ:XCME", "/M6E:XCME", "/MJY:XCME", "/MCD:XCME",
                "/E7:XCME", "/6A:XCME", "/6B:XCME", "/6C:XCME", "/6E:XCME", "/6J:XCME", "/6N:XCME", "/6R:XCME", "/6S:XCME", "/NKD:XCME",
                "/GF:XCME", "/HE:XCME", "/LE:XCME", "/EMD:XCME", "/ES:XCME", "/NQ:XCME", "/RTY:XCME",
                // CBOT
                "/UB:XCBT", "/ZM:XCBT", "/MYM:XCBT", "/ZM:XCBT", "/YM:XCBT", "/ZB:XCBT", "/ZC:XCBT", "/ZF:XCBT", "/ZN:XCBT", "/ZS:XCBT",
                "/ZT:XCBT", "/ZW:XCBT", "/ZL:XCBT",
                // NYMEX
                "/HO:XNYM", "/RB:XNYM", "/CL:XNYM", "/NG:XNYM", "/PA:XNYM", "/PL:XNYM",
                // COMEX
                "/GC:XCEC", "/MGC:XCEC", "/HG:XCEC", "/SI:XCEC",
                // EUREX
                "/FGBL:XEUR", "/FGBM:XEUR", "/FDAX:XEUR", "/FESX:XEUR", "/FGBS:XEUR", "/FGBX:XEUR", "/FDXM:XEUR",
            };

            // A failure while resolving contracts is only logged, so Connect still succeeds with
            // whatever symbols were added before the exception.
            try
            {
                var elements = this.GetFutureContracts(symbols.ToArray(), false, token);
                this.symbols.AddRange(elements);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception.Message);
            }
        }

        private void PopulateSessions()
        {
            // Besides returning the trading-hours string as the schedule key, this function sets
            // it as the symbol's SessionsContainerId; symbols without trading hours return null
            // and are left unchanged.
            string SessionKeyFunc(MessageSymbol symbol)
            {
                if (symbol.TryGetTradingHours(out string tradingHours))
                {
                    symbol.SessionsContainerId = tradingHours;
                    return tradingHours;
                }
                return null;
            }

            // Each distinct trading-hours string becomes one schedule ID, and Populate is skipped
            // when no symbol has trading hours.
            var containers = this.symbols.Select(SessionKeyFunc).Where(s => s is not null).Distinct().ToArray();
            if (containers.Length != 0)
            {
                this.sessionsManager.Populate(scheduleIds: containers);
            }
        }
        #endregion Methods
    }
}
