/*
 * Connects to dxFeed using one of three credential styles: a full token, a user-based token, or a
 * login and password. It then preloads instruments for a fixed list of exchange codes and the
 * trading sessions those instruments reference. After that it answers the platform's requests for
 * rules, symbols, sessions, history, volume analysis and screener data. Connect must succeed
 * before the other members are used, because it creates the screener and the session processor and
 * sets the permissions object that rules, history and volume analysis read. Volume-profile history
 * and volume analysis both fetch price-level candles piece by piece, group them by candle time and
 * fold each group into per-price buckets.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using DxFeedVendor.API;
using DxFeedVendor.API.REST;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using ScreenerDataModelsLibrary;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;
using com.dxfeed.native;
using com.dxfeed.api.candle;

namespace DxFeedVendor;

internal class DataFeedVendor : DataFeedVendorBase
{
        /// <summary>
        /// Created only after a successful login in Connect. SendCustomRequest uses it for screener
        /// queries, and Disconnect disposes it.
        /// </summary>
        private Screener _screener;
        /// <summary>
        /// Created in Connect with a fourteen-day window around the current UTC date.
        /// PreloadSessions fills it, GetSessions lists its containers, and GetNonFixedSymbol looks
        /// containers up by key.
        /// </summary>
        private SessionProcessor _sessionProcessor;

        /// <summary>
        /// True only when the connection mode equals CONNECTION_MODE_QUOTES_ONLY, which is also the
        /// default when the setting is not visible. It enables the volume-profile history
        /// aggregation and data-provider volume analysis.
        /// </summary>
        public bool UseVolumeAnalysisProfiles { get; private set; } 

        /// <summary>
        /// Filled by PreloadInstruments during Connect. GetSymbols returns this same list instance.
        /// </summary>
        private readonly List<MessageSymbol> _symbols = new List<MessageSymbol>();
        public DataFeedVendor()
        {
            // The symbol reader always targets the production resource, whatever demo choice
            // Connect later makes. SendCustomRequest uses it to fetch profiles for screener
            // symbols that have not been loaded yet.
            _dxFeedSymbolReader = new DxFeedApi(LoginParameters.NETWORK_RESOURCE, LoginParameters.APP_NAME, LoginParameters.APP_VERSION);
        }

        /// <summary>
        /// Every missing credential piece returns a localized failure before any login call.
        /// Settings such as mode, candle type and DOM aggregation are read up front but applied
        /// only after a successful login.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            //Read settings
            var settings = connectRequestParameters.ConnectionSettings;
            var connectingProgress = connectRequestParameters.ConnectingProgress;

            var mode = settings.GetVisibleValueOrDefault(Vendor.CONNECTION_MODE_QUOTES_ONLY, new[] { Vendor.CONNECTION_MODE, Vendor.CONNECTION_REAL });
            var candleType = settings.GetVisibleValueOrDefault(Vendor.VOLUME_ANALYSIS_CLOSE_PRICE_TYPE_BID, new[] { Vendor.CONNECTION_MODE, Vendor.VOLUME_ANALYSIS_CLOSE_PRICE_TYPE });
            // Assigned before login, so it keeps the chosen value even when the connection then
            // fails.
            UseTick1DataforNTicksBars = settings.GetVisibleValueOrDefault(false, new[] { Vendor.CONNECTION_MODE, Vendor.USE_RAW_TICKS_DATA_FOR_N_TICKS });
            var domAggragationType = settings.GetVisibleValueOrDefault(Vendor.DOM_AGGREGATION_TYPE_DEFAULT, new[] { Vendor.CONNECTION_MODE, Vendor.DOM_AGGREGATION_TYPE });

            // Whether this setting item exists, not its content, chooses the branch. A missing
            // item, or a value that is not a string, gives null and routes to the separated
            // token/plan path.
            var fullToken = settings.GetItemByPath(new[] { Vendor.CONNECTION_MODE, Vendor.FULLTOKEN })?.Value as string;

            string failReason;
            bool isSuccess;
            if (fullToken != null) //full token given
            {
                // An item that is present but empty fails here rather than falling back to the
                // separated path.
                if (string.IsNullOrEmpty(fullToken))
                {
                    return ConnectionResult.CreateFail(loc._(Vendor.FULLTOKEN_EMPTY_ERROR));
                }

                // Demo is chosen only when the visible value equals CONNECTION_DEMO itself. The
                // empty default selects the production resource.
                var selectedNetworkResource = settings.GetVisibleValueOrDefault(string.Empty, new[] { Vendor.CONNECTION_MODE, Vendor.CONNECTION_DEMO }) == Vendor.CONNECTION_DEMO
                    ? LoginParameters.NETWORK_RESOURCE_DEMO
                    : LoginParameters.NETWORK_RESOURCE;
                // In full-token mode, permissions are built from the items of the quotes-only
                // selector setting. If that selector is missing, the method aborts before
                // attempting login.
                var selector = settings.GetItemByPath(new[] { Vendor.CONNECTION_MODE, Vendor.CONNECTION_MODE_QUOTES_ONLY }) as SettingItemSelector;
                if (selector is not null)
                {
                    _subscribedPermissions = new SettingSelectorPermission(selector.Items.ToArray());
                }
                else
                {
                    return ConnectionResult.CreateFail(loc._(Vendor.PERMISSIONS_EMPTY_ERROR));
                }

                // The result's Reason is kept so that a failed login reports the server's message,
                // or the generic text when Reason is null.
                isSuccess = DxFeedApi.Login(selectedNetworkResource, fullToken, connectRequestParameters.CancellationToken, out var result);
                failReason = result.Reason;
            } else // separated
            {
                string plan = string.Empty;
                string token = string.Empty;
                // planHolder is reused for every lookup in this branch. The token is checked
                // first, then the plan, and each gives its own error message.
                var planHolder = settings.GetItemByPath(new[] { Vendor.CONNECTION_MODE, Vendor.SERVICE_TOKEN });

                if (planHolder != null)
                {
                    token = planHolder.Value.ToString();
                }
                if (string.IsNullOrEmpty(token))
                {
                    return ConnectionResult.CreateFail(loc._(Vendor.TOKEN_EMPTY_ERROR));
                }

                planHolder = settings.GetItemByPath(new[] { Vendor.CONNECTION_MODE, Vendor.SERVICE_PLAN });

                if (planHolder != null)
                {
                    plan = planHolder.Value.ToString();
                }
                if (string.IsNullOrEmpty(plan))
                {
                    return ConnectionResult.CreateFail(loc._(Vendor.PLAN_EMPTY_ERROR));
                }

                // The standard label is translated to the CONNECTION_REAL plan name before it is
                // sent to login.
                if (plan == Vendor.CONNECTION_MODE_DATA_FEED_STANDARD_LABEL)
                {
                    plan = Vendor.CONNECTION_REAL;
                }

                // Reads the setting with GetValueOrDefault, not the visible-only variant, and
                // defaults to false. When true, the platform user's e-mail replaces a login and
                // password.
                if (settings.GetValueOrDefault(false, new[] { Vendor.CONNECTION_MODE, Vendor.USE_USER_BASED_AUTHORIZATION_MODE }))
                {
                    // The e-mail comes from the platform's current licence user. If there is no
                    // user or the address is empty, the connection fails.
                    string user = TradingPlatform.BusinessLayer.Core.Instance.Licences.CurrentUser?.Email;
                    if (string.IsNullOrEmpty(user))
                    {
                        return ConnectionResult.CreateFail(loc._(Vendor.USER_EMPTY_ERROR));
                    }
                    isSuccess = DxFeedApi.Login(user, plan, token, connectRequestParameters.CancellationToken, out var result);
                    failReason = result.Reason;
                }
                else
                {
                    string login = string.Empty;
                    string pass = string.Empty;

                    planHolder = settings.GetItemByPath(new[] { Vendor.CONNECTION_MODE, Vendor.LOGIN_PARAMETER_USER });
                    if (planHolder != null)
                    {
                        login = planHolder.Value.ToString();
                    }
                    if (string.IsNullOrEmpty(login))
                    {
                        return ConnectionResult.CreateFail(loc._(Vendor.LOGIN_EMPTY_ERROR));
                    }

                    planHolder = settings.GetItemByPath(new[] { Vendor.CONNECTION_MODE, Vendor.LOGIN_PARAMETER_PASSWORD });
                    if (planHolder != null)
                    {
                        // The value is cast to PasswordHolder and its Password converted with
                        // ToString; an empty result fails below.
                        pass = ((PasswordHolder)planHolder.Value).Password.ToString();
                    }
                    if (string.IsNullOrEmpty(pass))
                    {
                        return ConnectionResult.CreateFail(loc._(Vendor.PASSWORD_EMPTY_ERROR));
                    }
                    isSuccess = DxFeedApi.Login(login, pass, plan, token, connectRequestParameters.CancellationToken, out var result);
                    failReason = result.Reason;
                }

                // Separated mode takes permissions from the subscriptions reported by DxFeedApi
                // after the login call. This happens whether or not the login succeeded.
                _subscribedPermissions = new SettingSelectorPermission(DxFeedApi.ActiveSubscriptions);
            }

            if (isSuccess)
            {
                // Native logging writes to a DxFeed_Log path next to this assembly's location.
                NativeTools.InitializeLogging(Path.Combine(
                    Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "DxFeed_Log"), true, true, false);
                _screener = new Screener(DxFeedApi.AccessToken, DxFeedApi.IsDevelopmentConnection);

                // With today's UTC date D, the window runs from D-7 to D+7 (from plus fourteen
                // days). The session processor loads days only within that span.
                var current = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow.Date;
                var from = current.AddDays(-7);
                var to = from.AddDays(14);

                _sessionProcessor = new SessionProcessor(from, to);

                connectingProgress?.Report(loc._(Vendor.LABEL_LOADING_INSTRUMENTS));

                // Preload
                PreloadInstruments(connectRequestParameters.CancellationToken);
                connectingProgress?.Report(loc._(Vendor.LABEL_LOADING_SESSIONS));
                // Must run after PreloadInstruments, because it derives session-container ids from
                // _symbols.
                PreloadSessions();
                UseVolumeAnalysisProfiles = mode == Vendor.CONNECTION_MODE_QUOTES_ONLY;
                // Any candle type other than the BID option selects last-price closes.
                CandleClosePriceType = candleType == Vendor.VOLUME_ANALYSIS_CLOSE_PRICE_TYPE_BID ? CandleClosePriceType.CANDLE_CLOSE_PRICE_TYPE_E_BID : CandleClosePriceType.CANDLE_CLOSE_PRICE_TYPE_LAST_PRICE;
                // Any value other than the default aggregation option turns DOM aggregation off.
                DomAggregationType = domAggragationType == Vendor.DOM_AGGREGATION_TYPE_DEFAULT ? DomAggregationType.Default : DomAggregationType.NoAggregation;
                return ConnectionResult.CreateSuccess(Vendor.CONNECTED);
            }

            // Reached only when login returned false. failReason holds the login result's Reason,
            // replaced by a generic message when null.
            return ConnectionResult.CreateFail(failReason ?? Vendor.UNHANLED_EXCEPTION);
        }

        /// <summary>
        /// The null-conditional calls cover a Connect that failed before these objects were
        /// created. Both are disposed before the base disconnect runs.
        /// </summary>
        public override void Disconnect()
        {
            _sessionProcessor?.Dispose();
            _screener?.Dispose();
            base.Disconnect();
        }

        /// <summary>
        /// Starts from the base rules. When the subscribed permissions include scanner support, it
        /// shows the screener and hides the watchlist screener.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var result = base.GetRules(token);
            if (_subscribedPermissions.SupportScanner)
            {
                result.Add(new MessageRule { Name = Vendor.RULE_SHOW_SCREENER, Value = true });
                result.Add(new MessageRule { Name = Vendor.RULE_SHOW_WATCHLIST_SCREENER, Value = false });
            }
            return result;
        }

        /// <summary>
        /// Empty if Connect failed or if instrument preloading threw.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return _symbols;
        }

        /// <summary>
        /// Requests symbols for all listed exchange codes in a single Symbols call. Any exception
        /// is logged and swallowed, so Connect still succeeds with _symbols left unchanged.
        /// </summary>
        private void PreloadInstruments(CancellationToken t)
        {
            List<string> keys = new List<string>()
            {
                Vendor.EXCHANGE_CODE_ZCF, Vendor.EXCHANGE_CODE_ASE, Vendor.EXCHANGE_CODE_BTATS, Vendor.EXCHANGE_CODE_ICE, Vendor.EXCHANGE_CODE_NYMEX, Vendor.EXCHANGE_CODE_NYMEXU,
                Vendor.EXCHANGE_CODE_XNAS, Vendor.EXCHANGE_CODE_XASE, Vendor.EXCHANGE_CODE_XNYS, Vendor.EXCHANGE_CODE_CEUX, Vendor.EXCHANGE_CODE_CBOE, Vendor.EXCHANGE_CODE_CBOEU, Vendor.EXCHANGE_CODE_CBOEI,
                Vendor.EXCHANGE_CODE_GMNI, Vendor.EXCHANGE_CODE_GMEU, Vendor.EXCHANGE_CODE_GXCI, Vendor.EXCHANGE_CODE_OPRA, Vendor.EXCHANGE_CODE_OPRAU, Vendor.EXCHANGE_CODE_OMXNORDICMC,
                Vendor.EXCHANGE_CODE_BINANCE, Vendor.EXCHANGE_CODE_DPQM, Vendor.EXCHANGE_CODE_DPAM, Vendor.EXCHANGE_CODE_DPPM, Vendor.EXCHANGE_CODE_DPMM, Vendor.EXCHANGE_CODE_DPBM, Vendor.EXCHANGE_CODE_ECF,
                Vendor.EXCHANGE_CODE_MTD, Vendor.EXCHANGE_CODE_OKEX, Vendor.EXCHANGE_CODE_DELTA, Vendor.EXCHANGE_CODE_BBGC
            };

            try
            {
                IList<TradingPlatform.BusinessLayer.Integration.MessageSymbol> symbols = Symbols(keys.ToArray(), false, t);
                _symbols.AddRange(symbols);
            }
            catch (Exception e)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(e.Message, LoggingLevel.Error);   
            }
        }
        /// <summary>
        /// While collecting ids, this also writes SessionsContainerId onto each symbol that maps to
        /// a container. Distinct means symbols sharing an id cause only one load; for example,
        /// three symbols with the same container id yield one entry.
        /// </summary>
        private void PreloadSessions()
        {
            var ids = _symbols
                .Select(x =>
                {
                    if (DxFeedSymbolConverter.TryGetSessionContainerId(x, out var id))
                    {
                        x.SessionsContainerId = id;
                        return id;
                    }
                    return null;
                })
                .Where(x => x is not null)
                .Distinct()
                .ToArray();

            // Skips the load entirely when no symbol maps to a session container.
            if (ids.Length > 0)
            {
                _sessionProcessor.LoadOrderedDays(ids);
            }
        }

        /// <summary>
        /// ToList returns a snapshot, so the caller does not enumerate the processor's live
        /// collection.
        /// </summary>
        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            return _sessionProcessor.Containers.ToList();
        }
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            // Checked before the base call, so the session-container step runs only for ids that
            // were absent from _preloadedSymbols at entry.
            var isNew = !_preloadedSymbols.ContainsKey(requestParameters.SymbolId);
            var result = base.GetNonFixedSymbol(requestParameters);

            if (isNew && DxFeedSymbolConverter.TryGetSessionContainerId(result, out var id))
            {
                // The symbol gets the container's Id only when the processor finds a container for
                // the derived key.
                var container = _sessionProcessor.GetByKey(id);
                if (container is not null)
                {
                    result.SessionsContainerId = container.Id;
                }
                Send(container);
            }

            return result;
        }

        /// <summary>
        /// When volume profiles are enabled, adds the volume-profile aggregation once, guarding
        /// against a duplicate. It also limits time-statistics aggregation to nine periods, from
        /// one minute to one day.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var meta = base.GetHistoryMetadata(cancelationToken);
            if (UseVolumeAnalysisProfiles)
            {
                var aggregations = meta.AllowedAggregations.ToList();
                if (!aggregations.Contains(Vendor.HISTORY_AGGREGATION_VOLUME_PROFILE))
                {
                    aggregations.Add(Vendor.HISTORY_AGGREGATION_VOLUME_PROFILE);
                }
                meta.AllowedAggregations = aggregations.ToArray();

                meta.AllowedPeriodsHistoryAggregationTimeStatistics = [Period.MIN1, Period.MIN5, Period.MIN10, Period.MIN15, Period.MIN30, Period.HOUR1,
                    Period.HOUR2, Period.HOUR4, Period.DAY1];
            }
            return meta;
        }
        /// <summary>
        /// Handles the volume-profile aggregation here and passes every other aggregation to the
        /// base. A symbol missing from _preloadedSymbols yields an empty list, not an error.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            if (requestParameters.Aggregation is HistoryAggregationVolumeProfile volumeAggregation)
            {
                if (!_preloadedSymbols.TryGetValue(requestParameters.SymbolId, out var symbol))
                {
                    return new List<IHistoryItem>();
                }
                var profiles = new List<IHistoryItem>();
                var candles = new List<DxFeedCandlePriceLevel>();
                var from = requestParameters.FromTime;
                var to = requestParameters.ToTime;

                // The candle symbol requests price-level candles at level 0.0 with last-trade
                // history, flagged as XNAS when the symbol's exchange id is the XNAS code. The
                // permissions object wraps it via CreateSymbol.
                var candleSymbol = _subscribedPermissions.CreateSymbol(new DxFeedCandleSymbol(symbol.Id, symbol.SymbolType, DxFeedSymbolConverter.Convert(volumeAggregation.Period), DxFeedSymbolConverter.Convert(HistoryType.Last))
                    {
                        PriceLevel = CandleSymbolAttributes.PriceLevel.NewPriceLevel(0.0),
                        IsXNAS = symbol.ExchangeId.Equals(Vendor.EXCHANGE_CODE_XNAS)
                    });

                // The range is fetched in one-day pieces. Each request ends one millisecond before
                // its piece's end, so a 48-hour range becomes two calls, the first stopping at
                // 23:59:59.999.
                foreach (var interval in (new Interval<DateTime>(from, to)).Split(TimeSpan.FromDays(1), true))
                {
                    var historicCandles = DxFeedApi.Candles(candleSymbol, interval.From, interval.To.AddMilliseconds(-1), requestParameters.CancellationToken);
                    if (historicCandles is not null && historicCandles.Count > 0)
                    {
                        candles.AddRange(historicCandles);
                    }
                }
                // Candles with a default time or a NaN close are dropped. The rest are grouped by
                // time, and each group becomes one profile whose TicksLeft is that time.
                foreach (var kvp in candles
                    .Where(x => x.Time != default)
                    .Where(x => !double.IsNaN(x.Close))
                    .GroupBy(x => x.Time)
                    .ToDictionary(x => x.Key, x => x.ToList()))
                {
                    // On cancellation, the loop stops and returns the profiles already built.
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                    {
                        break;
                    }

                    if (requestParameters.SessionsContainer is not null)
                    {
                        // Times that fall outside the request's session container are skipped.
                        if (!requestParameters.SessionsContainer.ContainsDate(kvp.Key.Ticks))
                        {
                            continue;
                        }
                    }

                    var profile = new HistoryItemVolumeProfile()
                    {
                        TicksLeft = kvp.Key.Ticks
                    };
                    foreach (var candle in kvp.Value)
                    {
                        // The close price is converted to the symbol's price key, so candles
                        // mapping to the same key merge. For example, counts 3 and 2 with volumes
                        // 10 and 5 give Trades 5 and Volume 15.
                        var key = DxFeedSymbolConverter.Convert(candle.Close, symbol);
                        VolumeDataItem value;
                        if (!profile.PriceLevels.TryGetValue(key, out value))
                        {
                            value = new VolumeDataItem()
                            {
                                Trades = 0,
                                Volume = 0,
                                SellVolume = 0,
                                BuyVolume = 0
                            };
                            profile.PriceLevels[key] = value;
                        }

                        value.Trades += (int) candle.Count;
                        value.Volume += candle.Volume;

                        // Bid volume is counted as sell volume and ask volume as buy volume.
                        // Missing or NaN values add nothing.
                        if (candle.BidVolume.HasValue)
                        {
                            if (!double.IsNaN(candle.BidVolume.Value))
                            {
                                value.SellVolume += candle.BidVolume.Value;
                            }
                        }
                        if (candle.AskVolume.HasValue)
                        {
                            if (!double.IsNaN(candle.AskVolume.Value))
                            {
                                value.BuyVolume += candle.AskVolume.Value;
                            }
                        }
                    }
                    profiles.Add(profile);
                }
                return profiles;
            }
            return base.LoadHistory(requestParameters);
        }

        /// <summary>
        /// Availability follows UseVolumeAnalysisProfiles. A thirty-day download step is declared
        /// for seven periods, and the two- and four-hour periods have no entry here.
        /// </summary>
        public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            return new VolumeAnalysisMetadata
            {
                VolumeAnalysisAvailability = UseVolumeAnalysisProfiles ? VolumeAnalysisAvailability.DataProvider : VolumeAnalysisAvailability.None,
                DownloadingStepByPeriod = new Dictionary<Period, TimeSpan>
                {
                    [Period.MIN1] = TimeSpan.FromDays(30),
                    [Period.MIN5] = TimeSpan.FromDays(30),
                    [Period.MIN10] = TimeSpan.FromDays(30),
                    [Period.MIN15] = TimeSpan.FromDays(30),
                    [Period.MIN30] = TimeSpan.FromDays(30),
                    [Period.HOUR1] = TimeSpan.FromDays(30),
                    [Period.DAY1] = TimeSpan.FromDays(30)
                }
            };
        }

        /// <summary>
        /// Unpacks the request and forwards it to the overridable overload below.
        /// </summary>
        public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            var symbolId = requestParameters.SymbolId;
            var fromTime = requestParameters.FromTime;
            var toTime = requestParameters.ToTime;
            var period = requestParameters.Period;
            var cancellationToken = requestParameters.CancellationToken;
            return LoadVolumeAnalysis(symbolId, period, fromTime, toTime,requestParameters.SessionsContainer, cancellationToken);
        }

        /// <summary>
        /// Returns an error response when the symbol id is not in _preloadedSymbols. Otherwise it
        /// fetches candles, builds one VolumeAnalysisData per candle time and reports the interval
        /// actually covered.
        /// </summary>
        protected virtual VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(string symbolId, Period period, DateTime from, DateTime to,
            ISessionsContainer container, CancellationToken cancellationToken)
        {
            if (!_preloadedSymbols.TryGetValue(symbolId, out var symbol))
            {
                return VendorVolumeAnalysisByPeriodResponse.CreateError("Error on convert symbol");
            }

            var volumeAnalysisDatas = new List<VolumeAnalysisData>();
            Interval<DateTime> timeFrameInterval = default;
            var candles = new List<DxFeedCandlePriceLevel>();
            var periodFrom = from;
            var periodTo = to;
            // This applies to day-based periods whose end is within one hour of now. A span
            // shorter than a day has its start moved back one day, and the end is pushed five days
            // forward. For example, a 12-hour request ending now becomes a 36-hour look-back plus
            // five days ahead.
            if (period.BasePeriod == BasePeriod.Day && Math.Abs(TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - periodTo.Ticks) <= TimeSpan.TicksPerHour) //crutch
            {
                if (periodTo - periodFrom < TimeSpan.FromDays(1))
                {
                    periodFrom = periodFrom.AddDays(-1);
                }

                periodTo = periodTo.AddDays(5);
            }

            var candleSymbol = _subscribedPermissions.CreateSymbol(new DxFeedCandleSymbol(symbolId, symbol.SymbolType, DxFeedSymbolConverter.Convert(period), DxFeedSymbolConverter.Convert(HistoryType.Last))
            {
                PriceLevel = CandleSymbolAttributes.PriceLevel.NewPriceLevel(0.0),
                IsXNAS = symbol.ExchangeId.Equals(Vendor.EXCHANGE_CODE_XNAS)
            });

            // Periods of a day or longer are fetched in ten-day pieces, shorter ones in one-day
            // pieces. A thirty-day range is three requests for DAY1 but thirty for MIN5.
            var isDay = period >= Period.DAY1;
            foreach (var interval in (new Interval<DateTime>(periodFrom, periodTo)).Split(TimeSpan.FromDays(isDay ? 10 : 1), true))
            {
                var historicCandles = DxFeedApi.Candles(candleSymbol, interval.From, interval.To.AddMilliseconds(-1), cancellationToken);
                if (historicCandles is not null && historicCandles.Count > 0)
                {
                    candles.AddRange(historicCandles);
                }
            }

            // Grouped without filtering, so this dictionary still holds groups that are skipped
            // below. Its first and last keys later set the reported interval.
            var dictionary = candles
                .GroupBy(x => x.Time)
                .ToDictionary(x => x.Key, x => x.ToList());

            // Every volume is divided by this per-symbol value, which defaults to 1.0 (no
            // scaling). With an average of 100, a bid volume of 2500 becomes a sell volume of 25.
            var average = _averagePerSymbol.GetValueOrDefault(symbolId, 1.00);

            foreach (var kvpPair in dictionary)
            {
                if (cancellationToken.IsCancellationRequested)
                    break;
                if (kvpPair.Key != default(DateTime))
                {
                    if (container is not null)
                    {
                        if (!container.ContainsDate(kvpPair.Key.Ticks))
                        {
                            continue;
                        }
                    }

                    // Running totals for the time slot: num1 sums buy volume, num2 sell volume,
                    // num3 trades and num4 volume, all after scaling.
                    var num1 = 0.0;
                    var num2 = 0.0;
                    var num3 = 0;
                    var num4 = 0.0;
                    var volumeAnalysisData = new VolumeAnalysisData
                    {
                        TimeLeft = kvpPair.Key
                    };
                    foreach (var candle in kvpPair.Value)
                    {
                        // A NaN close has no price key, so the candle adds nothing to the levels
                        // or the totals.
                        if (double.IsNaN(candle.Close))
                        {
                            continue;
                        }

                        var volumeAnalysisItem = new VolumeAnalysisItem
                        {
                            Trades = (int) candle.Count
                        };
                        if (candle.BidVolume.HasValue && !double.IsNaN(candle.BidVolume.Value))
                        {
                            var num5 = candle.BidVolume.Value / average;
                            num2 += num5;
                            volumeAnalysisItem.SellVolume = num5;
                        }
                        if (candle.AskVolume.HasValue && !double.IsNaN(candle.AskVolume.Value))
                        {
                            var num5 = candle.AskVolume.Value / average;
                            num1 += num5;
                            volumeAnalysisItem.BuyVolume = num5;
                        }

                        volumeAnalysisItem.Volume = candle.Volume / average;

                        num3 += volumeAnalysisItem.Trades;
                        num4 += volumeAnalysisItem.Volume;
                        var key = DxFeedSymbolConverter.Convert(candle.Close, symbol);
                        if (volumeAnalysisData.PriceLevels.ContainsKey(key))
                        {
                            // Candles whose closes convert to the same price key are merged into
                            // one item through Combine.
                            volumeAnalysisData.PriceLevels[key].Combine(volumeAnalysisItem);
                        }
                        else
                        {
                            volumeAnalysisData.PriceLevels.Add(key, volumeAnalysisItem);
                        }
                    }
                    volumeAnalysisData.Total = new VolumeAnalysisItem
                    {
                        Volume = num4,
                        BuyVolume = num1,
                        SellVolume = num2,
                        Trades = num3
                    };
                    // A time whose candles all had NaN closes has no price levels and is left out.
                    if (volumeAnalysisData.PriceLevels.Count > 0)
                    {
                        volumeAnalysisDatas.Add(volumeAnalysisData);
                    }
                }
            }

            // If we request data in range (for example) and vendor return not all data - force
            if (volumeAnalysisDatas.Count == 0)
            {
                // No usable data still counts as success and reports the full, possibly widened,
                // requested range as covered.
                return VendorVolumeAnalysisByPeriodResponse.CreateSuccess(volumeAnalysisDatas, new Interval<DateTime>(periodFrom, periodTo));
            }

            // The covered interval runs from the first grouped time to the last grouped time plus
            // one period. For MIN5 with times 10:00 to 10:55, that gives 10:00 to 11:00.
            var start = dictionary.First().Key;
            var end = dictionary.Last().Key;
            timeFrameInterval = new Interval<DateTime>(start, end.AddTicks(period.Ticks));

            // end of day period truncation in case day period and toTime is on same day
            if (timeFrameInterval.To > periodTo)
                timeFrameInterval = new Interval<DateTime>(timeFrameInterval.From, periodTo);
            return VendorVolumeAnalysisByPeriodResponse.CreateSuccess(volumeAnalysisDatas, timeFrameInterval);
        }
        /// <summary>
        /// Both screener request kinds start asynchronous work and return immediately, with results
        /// arriving later through Send. The base implementation is also called for every request,
        /// including these two.
        /// </summary>
        public override void SendCustomRequest(RequestParameters parameters)
        {
            switch (parameters)
            {
                case GetScreenerOperandsRequest r:
                    // The operand list is sent when the task completes. A null result is sent as
                    // an empty array.
                    _screener.GetScreenerData().ContinueWith(t =>
                    {
                        Send(new ScreenerOperandsMessage { Operands = t.Result?.ToArray() ?? Array.Empty<QScreenerOperand>() });
                    });
                    break;
                case GetScreenerFilterRequest request:
                    // Results are processed in three passes. The first maps each entry symbol to a
                    // preloaded id or to null. The second loads the unknown symbols from
                    // instrument profiles. The third collects the output values keyed by resolved
                    // symbol id.
                    _screener.GetScreenerOperandValues(request.Expressions, request.ResultsLimit).ContinueWith(t =>
                    {
                        var result = t.Result;
                        var outputNames = new HashSet<string>();
                        var symbolRepresentationByRequest = new Dictionary<string, string>();
                        var screenerResults = new Dictionary<string, IDictionary<string, object>>();
                        if (result != null)
                        {
                            foreach (var item in result)
                            {
                                if (item.Entries != null)
                                {
                                    foreach (var entry in item.Entries)
                                    {
                                        if (_preloadedSymbols.TryGetValue(entry.Symbol, out var preloadedSymbol))
                                        {
                                            symbolRepresentationByRequest[entry.Symbol] = preloadedSymbol.Id;
                                        }
                                        else
                                        {
                                            // The null value marks a symbol that was not
                                            // preloaded. NeedLoad below picks these keys for
                                            // loading by checking _preloadedSymbols.
                                            symbolRepresentationByRequest[entry.Symbol] = null;
                                        }
                                    }   
                                }
                            }

                            // Delayed symbols
                            foreach (var enumerable in 
                                     symbolRepresentationByRequest.Keys.ToList().Where(NeedLoad).ToList().SplitToPackages(20))
                            {
                                // Unknown symbols are requested in packages of twenty through the
                                // symbol reader, which is created in the constructor.
                                foreach (var instrumentProfile in _dxFeedSymbolReader.GetProfiles(enumerable.ToArray(), request.CancellationToken))
                                {
                                    var messageSymbols = Symbols(instrumentProfile);
                                    foreach (var messageSymbol in messageSymbols)
                                    {
                                        // Only ids not yet in _preloadedSymbols are stored,
                                        // archived and sent. A profile that produces several
                                        // message symbols is archived once for each new one.
                                        if (!_preloadedSymbols.ContainsKey(messageSymbol.Id))
                                        {
                                            _preloadedSymbols[messageSymbol.Id] = messageSymbol;
                                            Archive(instrumentProfile, true);
                                            base.Send(messageSymbol);
                                        }
                                    }

                                    if (messageSymbols.Length > 0)
                                    {
                                        // The first message symbol's id becomes the representation
                                        // for the profile's symbol, so the third pass can resolve
                                        // it.
                                        symbolRepresentationByRequest[instrumentProfile.GetSymbol()] = messageSymbols[0].Id;
                                    }
                                }
                            }

                            foreach (var item in result)
                            {
                                if (item.Entries is not null)
                                {
                                    foreach (var entry in item.Entries)
                                    {
                                        // Entries whose symbol stayed unresolved (null or empty)
                                        // get no value map.
                                        if (symbolRepresentationByRequest.TryGetValue(entry.Symbol, out var symbolRepresentation)
                                            && !string.IsNullOrEmpty(symbolRepresentation))
                                        {
                                            if (!screenerResults.TryGetValue(symbolRepresentation, out var outputs))
                                            {
                                                screenerResults[symbolRepresentation] = outputs = new Dictionary<string, object>();
                                            }

                                            // Outputs are paired with item.OutputNames by index. A
                                            // later item with the same output name for the same
                                            // symbol overwrites the earlier value.
                                            for (int i = 0; i < entry.Outputs.Length; i++)
                                            {
                                                var outputName = item.OutputNames[i];
                                                var outputValue = entry.Outputs[i];
                                                outputs[outputName] = _screener.GetEmittedValue(outputName, outputValue);
                                                outputNames.Add(outputName);
                                            }
                                        }
                                    }   
                                }
                            }
                        }

                        // Sent even when the screener result was null, in which case every
                        // collection is empty.
                        Send(new ScreenerFiltrationMessageWithOperandValues
                        {
                            RequestID = request.RequestId,
                            SymbolIDs = symbolRepresentationByRequest.Values.ToArray(),
                            OperandNames = outputNames.ToArray(),
                            OperandValuesBySymbolId = screenerResults,
                            Progress = request.Progress
                        });
                    });
                    break;
            }
            
            base.SendCustomRequest(parameters);
        }

        /// <summary>
        /// True for ids that are not yet keys in _preloadedSymbols. The filter request uses it to
        /// choose which symbols to fetch.
        /// </summary>
        private bool NeedLoad(string symbolId) => !_preloadedSymbols.ContainsKey(symbolId);
}
