/*
 * Connects the trading platform to a web market-data service that needs an access token. It builds
 * forex and crypto pairs from loaded asset lists, finds equities by remote search, streams quotes
 * by polling and loads history bars. Connect reads the settings and must run before OnConnected,
 * which starts the polling task only when real-time streaming is enabled. symbolsMap is the shared
 * catalogue that GetAssets, the search methods, the poller and LoadHistory read or fill, while
 * pairsMap supplies the from/to currencies for forex and crypto requests. Subscriptions only edit
 * a locked id set that the poller copies each round, and remote notes reach the user through a
 * throttled error message.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace AlphaVantageVendor
{
	public sealed partial class AlphaVantageVendor : Vendor
	{
        /// <summary>
        /// Used both as the vendor name and as the name of the default connection created in
        /// GetVendorMetaData.
        /// </summary>
        private const string Name = "AlphaVantage";
        /// <summary>
        /// Serves as both the group name and the key Connect looks up, so the path (AccessToken,
        /// AccessToken) only resolves because the password item is created with the same "Access
        /// Token" text.
        /// </summary>
        private const string AccessToken = "Access Token";
        /// <summary>
        /// Key of the streaming switch; the frequency setting's enability relation also refers to
        /// it, so renaming it would break that link.
        /// </summary>
        private const string UseRealTimeData = "USE_REALTIME_DATA";
        private const string RealTimeDataFrequency = "REALTIME_DATA_FREQUENCY_SETTING_NAME";

        /// <summary>
        /// Set in Connect and sent with every remote request; if the setting item is missing, the
        /// value from an earlier Connect is kept.
        /// </summary>
        private string accessToken;
        private bool useRealTimeStreaming;
        /// <summary>
        /// Pause between two polling rounds in DoSimulation, built from the whole-second setting
        /// value.
        /// </summary>
        private System.TimeSpan realTimeDataFrequency;

        /// <summary>
        /// Starts at the default DateTime value, so the first call to PushErrorMessage is always
        /// far enough apart to be shown.
        /// </summary>
        private System.DateTime lastErrorMessageTime;

        /// <summary>
        /// Created in Connect, used by Ping and disposed in Disconnect, so Ping relies on a prior
        /// successful Connect.
        /// </summary>
        private Ping ping;
        /// <summary>
        /// Exists only while streaming runs; it is null when streaming is off or after Disconnect.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Keyed by the "FROM/TO" symbol name and filled only by LoadPair, so only forex and crypto
        /// symbols have an entry here.
        /// </summary>
        private readonly ConcurrentDictionary<string, ForexPair> pairsMap = new ConcurrentDictionary<string, ForexPair>();
        /// <summary>
        /// Catalogue of every known symbol by id; forex and crypto entries come from GetAssets,
        /// equities from SearchSymbols and GetNonFixedSymbol.
        /// </summary>
        private readonly ConcurrentDictionary<string, MessageSymbol> symbolsMap = new ConcurrentDictionary<string, MessageSymbol>();
        /// <summary>
        /// Written by the subscribe calls on platform threads and read by the polling task, so
        /// every access locks this set.
        /// </summary>
        private readonly HashSet<string> subscribedSymbols = new HashSet<string>();

        public static VendorMetaData GetVendorMetaData()
        {
            // Describes two setting groups: the access token, and a Misc group with the streaming
            // switch (off by default) and a frequency of 1 to 100 seconds (default 1).
            return new VendorMetaData
            {
                VendorName = Name,
                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(typeof(AlphaVantageVendor).Assembly, Name, Name, LogoBase64())
                },

                GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemGroup(AccessToken, new List<SettingItem>
                        {
                            new SettingItemPassword("Access Token", new PasswordHolder(string.Empty))
                        }),

                    new SettingItemGroup("Misc",
                        new List<SettingItem>
                        {
                            new SettingItemBoolean(UseRealTimeData, false)
                            {
                                // The frequency item below has an enability relation on this key
                                // with the value true, so it can only be edited while streaming is
                                // switched on.
                                Text = loc.key("Use real time streaming")
                            },
                            new SettingItemInteger(RealTimeDataFrequency, 1)
                            {
                                Text = loc.key("Real time data streaming frequency (seconds)"),
                                Relation = new SettingItemRelationEnability(UseRealTimeData, new object[] { true }),
                                Minimum = 1,
                                Maximum = 100
                            }
                        })
                }
            };
        }

        /// <summary>
        /// Runs once, before the type is first used, and passes the platform core assembly and this
        /// vendor's assembly to Librar in that order.
        /// </summary>
        static AlphaVantageVendor()
        {
            Librar.Precompile(typeof(Core).Assembly.Location);
            Librar.Precompile(typeof(AlphaVantageVendor).Assembly.Location);
            Librar.InitializeAssembly(typeof(Core).Assembly, typeof(AlphaVantageVendor).Assembly);
        }

        public AlphaVantageVendor()
        {
        }

        /// <summary>
        /// Validates the environment and settings and stores them in fields; it fails without a
        /// usable token but makes no request to the remote service.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Fails fast when no network interface is up, before any setting is read.
            if (!System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable())
			{
                return ConnectionResult.CreateFail(loc._("No internet connection"), null);
			}

            // Reads the token from the group and item that share the AccessToken name.
            var item = connectRequestParameters.ConnectionSettings.GetItemByPath(AlphaVantageVendor.AccessToken, AlphaVantageVendor.AccessToken);

            if (item is not null)
            {
                this.accessToken = ((PasswordHolder)item.Value).Password;
            }

            // Also catches a missing item combined with no earlier token, since the field then
            // stays null.
            if (string.IsNullOrEmpty(this.accessToken))
			{
                return ConnectionResult.CreateFail(loc._("Empty access token"), null);
            }

            item = connectRequestParameters.ConnectionSettings.GetItemByPath("Misc", AlphaVantageVendor.UseRealTimeData);

            if (item is not null)
            {
                // The pattern check leaves the previous streaming flag in place when the value is
                // not a bool.
                if (item.Value is bool value)
                {
                    useRealTimeStreaming = value;
                }
            }

            item = connectRequestParameters.ConnectionSettings.GetItemByPath("Misc", AlphaVantageVendor.RealTimeDataFrequency);

            // A missing item falls back to one second; otherwise the value is cast to int, so a
            // setting of 5 gives a five-second pause between rounds.
            realTimeDataFrequency = item is null
                ? System.TimeSpan.FromSeconds(1)
                : System.TimeSpan.FromSeconds((int)item.Value);

            // A new Ping object is made on each Connect and released in Disconnect.
            this.ping = new Ping();
            return ConnectionResult.CreateSuccess("Connected", null);
        }

        /// <summary>
        /// Starts polling only when Connect found streaming enabled; otherwise quotes are never
        /// pushed and subscriptions have no effect.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            if (!this.useRealTimeStreaming)
			{
                return;
			}

            this.cancellationTokenSource = new CancellationTokenSource();
            var cancelationToken = this.cancellationTokenSource.Token;
            // LongRunning asks for a dedicated thread, as DoSimulation loops and blocks on its
            // delay until cancelled.
            Task.Factory.StartNew(delegate { this.DoSimulation(cancelationToken); }, cancelationToken, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        /// <summary>
        /// Cancels the polling task before disposing its token source and clearing the field, so a
        /// later OnConnected can create a new one.
        /// </summary>
        public override void Disconnect()
        {
            if (this.cancellationTokenSource is not null)
			{
                this.cancellationTokenSource.Cancel();
                this.cancellationTokenSource.Dispose();
                this.cancellationTokenSource = null;
			}

            this.ping?.Dispose();
            base.Disconnect();
        }

        /// <summary>
        /// Reports Fail unless an ICMP echo succeeds within one second; any exception is logged and
        /// also yields Fail.
        /// </summary>
        public override PingResult Ping()
        {
            PingResult result = new PingResult
            {
                State = PingEnum.Fail
            };

            try
            {
                PingOptions options = new PingOptions
                {
                    DontFragment = true
                };

                const string host = "1.1.1.1";
                byte[] buffer = Encoding.ASCII.GetBytes(host);

                const int timeout = 1000;
                // Sends the echo with the host string's ASCII bytes as payload and fragmenting
                // disabled.
                PingReply reply = ping.Send(host, timeout, buffer, options);

                if (reply.Status == IPStatus.Success)
                {
                    result.PingTime = TimeSpan.FromMilliseconds(reply.RoundtripTime);
                    result.State = PingEnum.Success;
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }

            return result;
        }

        /// <summary>
        /// Returns commodity and cryptocurrency assets and, as a side effect, fills symbolsMap and
        /// pairsMap with every pair they form.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var assets = new List<MessageAsset>();

            var commodities = Commodities.Load(AlphaVantageVendor.CommodityList);
            // Commodities get a minimum change of 0.01; the Select is lazy, so each later
            // enumeration builds new MessageAsset objects from the loaded list.
            var commodityList = commodities.ReceivedAssets.Select(x => new MessageAsset
            {
                Id = x.Id,
                Name = x.Id,
                Description = x.Name,
                MinimumChange = 0.01
            });

            assets.AddRange(commodityList);
            // Pairs every commodity with every other one as Forex: with assets A, B and C this
            // gives six symbols, A/B, A/C, B/A, B/C, C/A and C/B.
            this.LoadPair(commodityList, commodityList, SymbolType.Forex);

            var cryptocurrencies = Commodities.Load(AlphaVantageVendor.Cryptocurrencies);
            var cryptocurrencyList = cryptocurrencies.ReceivedAssets.Select(x => new MessageAsset
            {
                Id = x.Id,
                Name = x.Id,
                Description = x.Name,
                MinimumChange = 1e-8
            });

            assets.AddRange(cryptocurrencyList);
            // Crypto assets are quoted only in commodity assets, so with m cryptocurrencies and n
            // commodities there are up to m times n pairs, fewer where an id appears in both
            // lists.
            this.LoadPair(cryptocurrencyList, commodityList, SymbolType.Crypto);

            return assets;
        }

        /// <summary>
        /// Exposes a single rule, "Enable debug loggers", whose default value is false.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
            {
                new MessageRule
                {
                    Name = "Enable debug loggers",
                    Value = false
                }
            };
        }

        /// <summary>
        /// Paired with GetNonFixedSymbol below, which resolves ids that are not yet in symbolsMap.
        /// </summary>
        public override bool AllowNonFixedList => true;

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes
            {
                SymbolTypes = new List<SymbolType>
                {
                    SymbolType.Forex,
                    SymbolType.Crypto,
                    SymbolType.Equities
                }
            };
        }

        /// <summary>
        /// Only returns what is cached so far: pairs from GetAssets and equities already found by
        /// search or lookup.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return this.symbolsMap.Values.ToList();
        }

        /// <summary>
        /// Matches forex and crypto locally by name or description, ignoring case, and equities
        /// through a remote search whose hits are also cached.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var symbols = new List<MessageSymbolInfo>();

            // An empty filter gives no results and makes no remote call.
            if (string.IsNullOrEmpty(requestParameters.FilterName))
			{
                return symbols;
            }

            // Each requested type adds its own matches, so asking for Forex and Crypto returns
            // both sets in that order.
            if (requestParameters.SymbolTypes.Contains(SymbolType.Forex))
			{
                var symbolList = symbolsMap.Values
                                           .Where(x => x.SymbolType == SymbolType.Forex)
                                           .Where(x => x.Name.Contains(requestParameters.FilterName, System.StringComparison.InvariantCultureIgnoreCase)
                            || x.Description.Contains(requestParameters.FilterName, System.StringComparison.InvariantCultureIgnoreCase));

                symbols.AddRange(symbolList);
            }

            if (requestParameters.SymbolTypes.Contains(SymbolType.Crypto))
            {
                var symbolsList = symbolsMap.Values
                                            .Where(x => x.SymbolType == SymbolType.Crypto)
                                            .Where(x => x.Name.Contains(requestParameters.FilterName, System.StringComparison.InvariantCultureIgnoreCase)
                                             || x.Description.Contains(requestParameters.FilterName, System.StringComparison.InvariantCultureIgnoreCase));

                symbols.AddRange(symbolsList);
            }

            // The equity search runs with CancellationToken.None, so it cannot be cancelled from
            // here.
            if (requestParameters.SymbolTypes.Contains(SymbolType.Equities))
			{
                var searchResult = SearchSymbol.Load(requestParameters.FilterName, this.accessToken, CancellationToken.None);

                // A note from the service is shown through the throttled error path, and any
                // matches are still processed.
                if (!string.IsNullOrEmpty(searchResult.NoteMessagge))
                {
                    this.PushErrorMessage(searchResult.NoteMessagge);
                }
                
                foreach (var bestMatch in searchResult.BestMatches)
                {
                    var symbolInfo = new MessageSymbolInfo(bestMatch.Symbol)
                    {
                        Name = bestMatch.Symbol,
                        Description = bestMatch.Name,
                        SymbolType = SymbolType.Equities
                    };

                    // Overwrites any cached entry with the same id, so the newest search result
                    // wins; equities get tick 1e-5 and Last history.
                    this.symbolsMap[bestMatch.Symbol] = new MessageSymbol(bestMatch.Symbol)
                    {
                        Name = bestMatch.Symbol,
                        Description = bestMatch.Name,
                        SymbolType = SymbolType.Equities,
                        QuotingCurrencyAssetID = bestMatch.Currency,
                        VariableTickList = new List<VariableTick>
                        {
                            new VariableTick(1e-5, 1)
                        },
                        HistoryType = HistoryType.Last
                    };

                    symbols.Add(symbolInfo);
                }
			}

            return symbols;
        }

        /// <summary>
        /// Returns the cached symbol if present; otherwise searches remotely and accepts only an
        /// exact, case-sensitive symbol match.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            if (this.symbolsMap.TryGetValue(requestParameters.SymbolId, out var messageSymbol))
            {
                return messageSymbol;
            }

            var searchResult = SearchSymbol.Load(requestParameters.SymbolId, this.accessToken, CancellationToken.None);
            // A search for "IBM" that returns "IBM" and "IBMX" picks only "IBM"; when nothing
            // matches exactly the method returns null.
            var bestMatchedStock = searchResult.BestMatches.FirstOrDefault(x => x.Symbol == requestParameters.SymbolId);

            if (bestMatchedStock is null)
            {
                return null;
            }

            messageSymbol = new MessageSymbol(bestMatchedStock.Symbol)
            {
                Name = bestMatchedStock.Symbol,
                Description = bestMatchedStock.Name,
                SymbolType = SymbolType.Equities,
                QuotingCurrencyAssetID = bestMatchedStock.Currency,
                VariableTickList = new List<VariableTick>
                    {
                        new VariableTick(1e-5, 1)
                    },
                HistoryType = HistoryType.Last
            };

            // Caching the result means later calls for the same id make no further search.
            symbolsMap[bestMatchedStock.Symbol] = messageSymbol;

            return messageSymbol;
        }

        /// <summary>
        /// Builds a symbol and a pair entry for every ordered pair of an asset and a different
        /// quoting asset.
        /// </summary>
        private void LoadPair(IEnumerable<MessageAsset> assets, IEnumerable<MessageAsset> quotingAssets, SymbolType symbolType)
        {
            foreach (var messageAsset in assets)
            {
                foreach (var quotingAsset in quotingAssets)
                {
                    // Skips self-pairs such as X/X, which matters when the same list is passed
                    // twice for Forex.
                    if (messageAsset.Id == quotingAsset.Id)
                    {
                        continue;
                    }

                    // Forex uses tick 1e-5 with Bid history and Crypto uses tick 1e-8 with Last
                    // history; any other type would fall back to tick 1 with Last.
                    double tick = 1;
                    HistoryType historyType = HistoryType.Last;

                    if (symbolType == SymbolType.Forex)
                    {
                        tick = 1e-5;
                        historyType = HistoryType.Bid;
                    }
                    else if (symbolType == SymbolType.Crypto)
                    {
                        tick = 1e-8;
                        historyType = HistoryType.Last;
                    }

                    string messageSymbolName = messageAsset.Id + "/" + quotingAsset.Id;

                    // A known default description is preferred, otherwise the two asset
                    // descriptions are joined with "/".
                    string description = SymbolDefaultDescriptions.GetDefaultDescription(messageSymbolName);

                    if (string.IsNullOrEmpty(description))
                    {
                        description = messageAsset.Description + "/" + quotingAsset.Description;
                    }

                    var symbol = new MessageSymbol(messageSymbolName)
                    {
                        Name = messageSymbolName,
                        Description = description,
                        SymbolType = symbolType,
                        ProductAssetId = messageAsset.Id,
                        QuotingCurrencyAssetID = quotingAsset.Id,
                        VariableTickList = new List<VariableTick>
                        {
                            new VariableTick(tick, 1)
                        },
                        HistoryType = historyType
                    };

                    // TryAdd keeps the first entry for a name, so calling GetAssets again does not
                    // replace existing symbols or pairs.
                    this.pairsMap.TryAdd(messageSymbolName, new ForexPair
                    {
                        FromCurrency = messageAsset.Id,
                        ToCurrency = quotingAsset.Id
                    });

                    this.symbolsMap.TryAdd(messageSymbolName, symbol);
                }
            }
        }

        /// <summary>
        /// Only records the id; quotes for it are fetched on the poller's next round, and only when
        /// streaming is on.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            lock (subscribedSymbols)
            {
                subscribedSymbols.Add(parameters.SymbolId);
            }
        }

        /// <summary>
        /// Removing an id that was never subscribed does nothing.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            lock (subscribedSymbols)
            {
                subscribedSymbols.Remove(parameters.SymbolId);
            }
        }

        /// <summary>
        /// Polls every subscribed symbol once per round and pushes a DayBar built from the reply,
        /// then waits realTimeDataFrequency before the next round.
        /// </summary>
        private void DoSimulation(CancellationToken cancellationToken)
        {
            while (true)
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    break;
                }

                try
                {
                    string[] symbols;

                    lock (subscribedSymbols)
                    {
                        // Copies the set under the lock so that remote calls run without holding
                        // it and subscriptions can change during a round.
                        symbols = subscribedSymbols.ToArray();
                    }

                    foreach (string symbol in symbols)
                    {
                        try
                        {
                            // This break leaves only the symbol loop; the check at the top of the
                            // outer loop then ends polling.
                            if (cancellationToken.IsCancellationRequested)
                            {
                                break;
                            }

                            // Ids that are not in symbolsMap, for example never searched, are
                            // skipped.
                            if (!this.symbolsMap.TryGetValue(symbol, out var msgSymbol))
                            {
                                continue;
                            }

                            switch (msgSymbol.SymbolType)
                            {
                                case SymbolType.Crypto:
                                case SymbolType.Forex:
                                    {
                                        // Forex and crypto need their from/to currencies, which
                                        // only exist for pairs built by LoadPair.
                                        if (!pairsMap.TryGetValue(symbol, out var pair))
                                        {
                                            continue;
                                        }

                                        var exchangeRateResult = ExchangeRate.Load(accessToken, pair, cancellationToken);

                                        var exchangeRate = exchangeRateResult.ExchangeRate;

                                        if (exchangeRate is not null)
                                        {
                                            // The bar carries only bid and ask, time-stamped with
                                            // the platform's current UTC time rather than a time
                                            // from the reply.
                                            this.PushMessage(new DayBar(symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
                                            {
                                                Bid = exchangeRate.BidPrice,
                                                Ask = exchangeRate.AskPrice
                                            });
                                        }
                                        else if (!string.IsNullOrEmpty(exchangeRateResult.NoteMessagge))
                                        {
                                            this.PushErrorMessage(exchangeRateResult.NoteMessagge);
                                        }

                                        break;
                                    }
                                case SymbolType.Equities:
                                    {
                                        // Equity quotes fill last, open, high, low, previous close
                                        // and volume; a reply without a quote but with a note
                                        // raises the throttled error instead.
                                        var stockdResult = StockQoute.Load(accessToken, symbol, cancellationToken);

                                        var stockQuote = stockdResult.Quote;

                                        if (stockQuote is not null)
                                        {
                                            this.PushMessage(new DayBar(symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
                                            {
                                                Last = stockQuote.Price,
                                                Open = stockQuote.Open,
                                                High = stockQuote.High,
                                                Low = stockQuote.Low,
                                                PreviousClose = stockQuote.PreviousClose,
                                                Volume = stockQuote.Volume
                                            });
                                        }
                                        else if (!string.IsNullOrEmpty(stockdResult.NoteMessagge))
                                        {
                                            this.PushErrorMessage(stockdResult.NoteMessagge);
                                        }
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                        catch (Exception e)
                        {
                            // An exception for one symbol is logged and the loop moves on to the
                            // next symbol.
                            Core.Instance.Loggers.Log(e);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Catches failures outside the per-symbol block so that the loop keeps going.
                    Core.Instance.Loggers.Log(ex);
                }

                // With the 1-second default, each subscribed symbol is requested about once a
                // second plus the time of the requests themselves; a cancelled token ends the wait
                // at once.
                Task.Delay(this.realTimeDataFrequency, cancellationToken).Wait(cancellationToken);
            }
        }

        /// <summary>
        /// Offers time aggregation only, for periods from one minute to one month and for Last and
        /// Bid history types.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var metaData = new HistoryMetadata();

            metaData.AllowedAggregations = new[] { AlphaVantageVendor.HistoryAggregationTimeName };
            metaData.AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.DAY1, Period.WEEK1, Period.MONTH1 };
            metaData.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last, HistoryType.Bid };

            return metaData;
        }

        /// <summary>
        /// Picks a remote series by symbol type, period and history type, and fills the list
        /// through a callback that parses one text row at a time.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var historyItems = new List<IHistoryItem>();

            if (!this.symbolsMap.TryGetValue(requestParameters.SymbolId, out var symbol))
            {
                // Unknown ids and non-time aggregations give an empty list, not an error.
                return historyItems;
            }

            if (requestParameters.Aggregation is not HistoryAggregationTime aggregationTime)
            {
                return historyItems;
            }
            
            try
            {
                switch (symbol.SymbolType)
                {
                    case SymbolType.Forex:
                        // Forex history is served only for Bid, matching the Bid history type that
                        // LoadPair sets for forex.
                        if (aggregationTime.HistoryType != HistoryType.Bid)
                        {
                            return historyItems;
                        }

                        if (!pairsMap.TryGetValue(requestParameters.SymbolId, out var pair))
                        {
                            return historyItems;
                        }

                        // Relies on Period ordering: periods below DAY1 use the intraday series,
                        // all others the daily, weekly or monthly one.
                        if (aggregationTime.Period < Period.DAY1)
                        {
                            string intervals = MesssagePeriodToInterval(aggregationTime.Period);

                            if (string.IsNullOrEmpty(intervals))
                            {
                                return historyItems;
                            }

                            // The parsed rows collect in historyItems, which the method returns
                            // once the load call is done.
                            HistoricalForexData.Load(accessToken, HistoricalForexData.IntraInterface, pair, intervals, (result) => { AlphaVantageVendor.ProcessHistoryStringDataForex(result, historyItems); }, requestParameters.CancellationToken);
                        }
                        else
                        {
                            string functionName = string.Empty;
                            if (aggregationTime.Period == Period.DAY1)
                            {
                                functionName = HistoricalForexData.DailyInterface;
                            }
                            else if (aggregationTime.Period == Period.WEEK1)
                            {
                                functionName = HistoricalForexData.WeeklyInterface;
                            }
                            else if (aggregationTime.Period == Period.MONTH1)
                            {
                                functionName = HistoricalForexData.MonthlyInterface;
                            }
                            else
                            {
                                return historyItems;
                            }

                            HistoricalForexData.Load(accessToken, functionName, pair, (result) => { AlphaVantageVendor.ProcessHistoryStringDataForex(result, historyItems); }, requestParameters.CancellationToken);
                        }

                        break;
                    case SymbolType.Crypto:
                        {
                            // Crypto history is served only for Last and only for day, week or
                            // month periods; intraday requests return an empty list.
                            if (aggregationTime.HistoryType != HistoryType.Last)
                            {
                                return historyItems;
                            }

                            if (!pairsMap.TryGetValue(requestParameters.SymbolId, out var cryptocurrencyPair))
                            {
                                return historyItems;
                            }

                            if (aggregationTime.Period < Period.DAY1)
                            {
                                return historyItems;
                            }
                            else
                            {
                                string functionName = string.Empty;
                                if (aggregationTime.Period == Period.DAY1)
                                {
                                    functionName = HistoricalOptionsData.DailyInterface;
                                }
                                else if (aggregationTime.Period == Period.WEEK1)
                                {
                                    functionName = HistoricalOptionsData.WeeklyInterface;
                                }
                                else if (aggregationTime.Period == Period.MONTH1)
                                {
                                    functionName = HistoricalOptionsData.MonthlyInterface;
                                }
                                else
                                {
                                    return historyItems;
                                }

                                HistoricalOptionsData.Load(accessToken, functionName, cryptocurrencyPair, (result) => { AlphaVantageVendor.ProcessHistoryStringDataCrypto(result, historyItems); }, requestParameters.CancellationToken);
                            }
                            
                            break;
                        }
                    case SymbolType.Equities:
                        if (aggregationTime.HistoryType != HistoryType.Last)
                        {
                            return historyItems;
                        }

                        // Equities are keyed by the requested symbol id itself, since pairsMap
                        // holds no equities.
                        if (aggregationTime.Period < Period.DAY1)
                        {
                            string intervals = MesssagePeriodToInterval(aggregationTime.Period);

                            if (string.IsNullOrEmpty(intervals))
                            {
                                return historyItems;
                            }
                            
                            StockTimeSeries.Load(this.accessToken, StockTimeSeries.IntraInterface, requestParameters.SymbolId, intervals, (result) => { AlphaVantageVendor.ProcessHistoryStringData(result, historyItems); }, requestParameters.CancellationToken);
                        }
                        else
                        {
                            string functionName = string.Empty;

                            if (aggregationTime.Period == Period.DAY1)
                            {
                                functionName = StockTimeSeries.DailyInterface;
                            }
                            else if (aggregationTime.Period == Period.WEEK1)
                            {
                                functionName = StockTimeSeries.WeeklyInterface;
                            }
                            else if (aggregationTime.Period == Period.MONTH1)
                            {
                                functionName = StockTimeSeries.MonthlyInterface;
                            }
                            else
                            {
                                return historyItems;
                            }

                            StockTimeSeries.Load(this.accessToken, functionName, requestParameters.SymbolId, (result) => { AlphaVantageVendor.ProcessHistoryStringData(result, historyItems); }, requestParameters.CancellationToken);
                        }

                        break;
                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                // The error is logged and pushed through the throttled message; bars parsed before
                // the failure are still returned.
                Core.Instance.Loggers.Log(e);
                this.PushErrorMessage(e.Message);
            }

            return historyItems;
        }

		/// <summary>
		/// Rows are time then open, high, low and close, split on commas with no header handling;
		/// rows with fewer than five columns are dropped.
		/// </summary>
		private static void ProcessHistoryStringDataForex(string value, List<IHistoryItem> historyItems)
		{
            var columns = value.Split(',');

            // A row with four columns is skipped, while extra columns beyond the fifth are
            // ignored.
            if(columns.Length < 5)
            {
                return;
            }

            var bar = new HistoryItemBar
            {
                TicksLeft = DateTime.Parse(columns[0].Trim()).Ticks,
                Open = double.Parse(columns[1].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                High = double.Parse(columns[2].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Low = double.Parse(columns[3].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Close = double.Parse(columns[4].Trim(), System.Globalization.CultureInfo.InvariantCulture)
            };

            historyItems.Add(bar);
        }

        private static void ProcessHistoryStringDataCrypto(string value, List<IHistoryItem> historyItems)
        {
            // Crypto rows are time, OHLC in the market currency, OHLC in USD, volume (column 9) and
            // market cap (column 10); any row shorter than 11 columns is skipped.
            var columns = value.Split(',');

            if (columns.Length < 11)
            {
                return;
            }

            // Open to close come from columns 1 to 4, so the bars are priced in the market
            // currency and not in USD.
            var bar = new HistoryItemBar
            {
                TicksLeft = DateTime.Parse(columns[0].Trim()).Ticks,
                Open = double.Parse(columns[1].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                High = double.Parse(columns[2].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Low = double.Parse(columns[3].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Close = double.Parse(columns[4].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Volume = double.Parse(columns[9].Trim(), System.Globalization.CultureInfo.InvariantCulture)
            };

            historyItems.Add(bar);
        }

        /// <summary>
        /// Equity rows are time, open, high, low, close and volume; any row with fewer than six
        /// columns is skipped.
        /// </summary>
        private static void ProcessHistoryStringData(string value, List<IHistoryItem> historyItems)
        {
            var columns = value.Split(',');

            if (columns.Length < 6)
            {
                return;
            }

            var bar = new HistoryItemBar
            {
                TicksLeft = DateTime.Parse(columns[0].Trim()).Ticks,
                Open = double.Parse(columns[1].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                High = double.Parse(columns[2].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Low = double.Parse(columns[3].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Close = double.Parse(columns[4].Trim(), System.Globalization.CultureInfo.InvariantCulture),
                Volume = double.Parse(columns[5].Trim(), System.Globalization.CultureInfo.InvariantCulture)
            };

            historyItems.Add(bar);
        }

		/// <summary>
		/// Maps intraday periods to interval names, with HOUR1 becoming the sixty-minute interval;
		/// every other period gives null, which callers treat as unsupported.
		/// </summary>
		private static string MesssagePeriodToInterval(Period period)
		{
			if (period == Period.MIN1)
			{
				return StockTimeSeries.Mins1;
			}

			if (period == Period.MIN5)
			{
				return StockTimeSeries.Mins5;
			}

			if (period == Period.MIN15)
			{
				return StockTimeSeries.Mins15;
			}

			if (period == Period.MIN30)
			{
				return StockTimeSeries.Mins30;
			}

			if (period == Period.HOUR1)
			{
				return StockTimeSeries.Mins60;
			}

			return null;
		}

        /// <summary>
        /// Shows a refusal ticket to the user only when more than five minutes have passed since
        /// the previous call.
        /// </summary>
        private void PushErrorMessage(string messagge)
        {
            var time = Core.Instance.TimeUtils.DateTimeUtcNow;
            // With calls at 0, 2 and 6 minutes, only the first is shown: the 6-minute call is just
            // four minutes after the one before it.
            if (time - lastErrorMessageTime > TimeSpan.FromMinutes(5))
            {
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(messagge));
            }

            // The time is saved on every call, whether or not a message was shown, so the
            // five-minute gap counts from the most recent call.
            this.lastErrorMessageTime = time;
        }
    }
}
