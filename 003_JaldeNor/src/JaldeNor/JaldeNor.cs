/*
 * Serves as a market-data vendor for the trading platform. Connect checks credentials through the
 * web-services client, loads each allowed exchange's instrument list into two lookup maps, then
 * sets up the static ddfplus connection and a streaming client whose quote, book and status events
 * become platform messages. Subscribe and unsubscribe calls only set per-instrument flags in a
 * locked dictionary and raise symbolsChanged. A one-second timer started by Connect rebuilds the
 * client's symbol string from those flags, adding at most 50 entries per tick. Symbol, option,
 * strike and history requests are answered from the loaded maps, from a cache filled by
 * GetSymbols, or from web-service calls, and history times are converted between UTC and each
 * instrument's time zone. Connect must succeed before any member that reads webServices, the
 * instrument maps or client.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using BarchartServices;
using StringResources;
using DdfStatus = ddfplus.Net.Status;

namespace JaldeNor
{
    /// <summary>
    /// Barchart market data provider.
    /// Supports market data like last, quote, OHLCV, DOM.
    /// Supports futures, indexes, options, stock markets.
    /// </summary>
    public sealed class JaldeNor : Vendor
    {
        private const string VENDOR_NAME = "Barchart";
        /// <summary>
        /// Most symbols UpdateSubscriptions may add per timer tick beyond the count it last sent;
        /// the cap is subscribedCount plus this step.
        /// </summary>
        private const int SYMBOLS_BATCH_STEP = 50;
        /// <summary>
        /// Timer period in milliseconds, so a pending subscription change reaches the streaming
        /// client within about one second.
        /// </summary>
        private const int UPDATE_INTERVAL = 1000;

        // Public meta data for for this integration.
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
            {
                VendorName = Strings.VendorName(),
                GetDefaultConnections = new Func<IList<ConnectionInfo>>(delegate
                {
                    return new List<ConnectionInfo>
                    {
                        CreateDefaultConnectionInfo(typeof(JaldeNor).Assembly, Strings.VendorName(), Strings.VendorName(), Strings.ConnectionDescription(), null, false, ConnectionState.Connecting, null, new List<ConnectionInfoLink>
                        {
                            new ConnectionInfoLink
                            {
                                Text = Strings.LinkText(),
                                URL = Strings.LinkUrl()
                            }
                        }, null)
                    };
                }),
                GetConnectionParameters = new Func<IList<SettingItem>>(delegate
                {
                    // Credentials sit inside a login group, which is why Connect first opens the
                    // group's nested setting list before looking up the user and password items.
                    return new List<SettingItem>
                    {
                        new SettingItemGroup(Strings.LoginGroupName(), new List<SettingItem>
                        {
                            new SettingItemString(LOGIN_PARAMETER_USER, string.Empty, 0),
                            new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder(Strings.NoValue(), true, Strings.NoValue()), 0)
                        }, 0)
                    };
                })
            };
        }
        /// <summary>
        /// Runs once before the type is first used: it hands the on-disk locations of the platform
        /// core assembly and this assembly to AssemblyLoader, then registers both with
        /// AssemblyResolver.
        /// </summary>
        static JaldeNor()
        {
            AssemblyLoader.Load(Assembly.GetAssembly(typeof(Core)).Location);
            AssemblyLoader.Load(Assembly.GetAssembly(typeof(JaldeNor)).Location);
            AssemblyResolver.Register(typeof(Core).Assembly, typeof(JaldeNor).Assembly);
        }
        /// <summary>
        /// Only state that must exist before Connect is created here; webServices, the instrument
        /// maps and client stay null until Connect runs.
        /// </summary>
        public JaldeNor()
        {
            exchangeByDdfCode = new Dictionary<string, string>();
            subscriptions = new Dictionary<string, SubscribeInfo>();
            symbolsCache = new Dictionary<string, MessageSymbol>();
            // Due time and period of -1 mean Timeout.Infinite, so the timer stays idle until
            // Connect calls Change.
            updateTimer = new Timer(new TimerCallback(OnTimerTick), null, -1, -1);
            pinger = new Ping();
            pingUri = new Uri(Strings.PingUrl());
            // Starting as Connected lets Ping send a real probe before the streaming connection
            // has reported any status.
            connectionStatus = DdfStatus.Connected;
            currentSymbols = string.Empty;
            // DateTime.MinValue makes the first symbol-limit refusal pass the five-second throttle
            // in SendSymbolLimitRefuse.
            lastRefuseTime = DateTime.MinValue;
        }
        /// <summary>
        /// Steps run in a fixed order: licence check, network check, read credentials, open the
        /// web-services client, load instruments, configure ddfplus, start the timer. Each early
        /// failure returns CreateFail with a localized message, and the streaming client and timer
        /// are set up only once everything before them has succeeded.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            CheckLicenceMultiAssetVendor();
            ConnectionResult connectionResult = new ConnectionResult();
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(loc._(Strings.NoNetworkMessage(), null, Strings.LocalizationGroup()), null);
            }
            string text = string.Empty;
            string text2 = string.Empty;
            SettingsHolder settingsHolder = new SettingsHolder(connectRequestParameters.ConnectionSettings);
            // The login group's Value is a nested list of settings; if the group is missing, the
            // null-conditional passes null on to SettingsHolder.
            SettingsHolder settingsHolder2 = new SettingsHolder((settingsHolder[Strings.LoginGroupName()]?.Value as IList<SettingItem>));
            SettingItem settingItem;
            if (settingsHolder2.TryGetValue(LOGIN_PARAMETER_USER, out settingItem))
            {
                text = settingItem.Value.ToString();
            }
            // A missing or empty user name fails before the password is even read.
            if (string.IsNullOrEmpty(text))
            {
                return ConnectionResult.CreateFail(loc._(Strings.NoLoginMessage(), null, Strings.LocalizationGroup()), null);
            }
            if (settingsHolder2.TryGetValue(LOGIN_PARAMETER_PASSWORD, out settingItem))
            {
                PasswordHolder passwordHolder = settingItem.Value as PasswordHolder;
                // A setting whose value is not a PasswordHolder yields a null password, which the
                // following check turns into the no-password failure.
                text2 = ((passwordHolder != null) ? passwordHolder.Password : null);
            }
            if (string.IsNullOrEmpty(text2))
            {
                return ConnectionResult.CreateFail(loc._(Strings.NoPasswordMessage(), null, Strings.LocalizationGroup()), null);
            }
            // The credentials go to the web-services client; a null UserSettings afterwards is
            // treated as a failed login, and later code relies on its AllowedExchanges and
            // MaxSymbols.
            webServices = new BarchartWebServices(text, text2);
            if (webServices.UserSettings == null)
            {
                return ConnectionResult.CreateFail(loc._(Strings.NoUserSettingsMessage(), null, Strings.LocalizationGroup()), null);
            }
            // Both maps are recreated on every Connect, so instruments registered by earlier
            // option lookups are dropped. exchangeByDdfCode is not cleared and keeps older
            // entries.
            instrumentsByExchange = new Dictionary<string, Dictionary<string, BarchartWebServicesInstrument>>();
            instrumentsById = new Dictionary<string, BarchartWebServicesInstrument>();
            // Instrument lists are cached under the platform's temp folder, in a vendor and cache
            // subfolder passed to LoadInstruments.
            string path = Path.Combine(Const.TEMP_PATH, Strings.VendorName(), Strings.CacheFolderName());
            for (int i = 0; i < webServices.UserSettings.AllowedExchanges.Count; i++)
            {
                // The try sits inside the loop, so one exchange whose list fails to load is logged
                // and the remaining exchanges still load.
                try
                {
                    string text3 = webServices.UserSettings.AllowedExchanges[i];
                    foreach (BarchartWebServicesInstrument barchartWebServicesInstrument in BarchartWebServices.LoadInstruments(text3, path))
                    {
                        // The ddf code is mapped before the lookup below, so the bucket key
                        // becomes the instrument's normalized channel rather than the
                        // allowed-exchange name text3. OnNewQuote later turns a quote's ddf
                        // exchange code into the same key.
                        exchangeByDdfCode[barchartWebServicesInstrument.Exchange_ddf] = NormalizeExchange(barchartWebServicesInstrument.Exchange_channel);
                        string key = text3;
                        if (exchangeByDdfCode.ContainsKey(barchartWebServicesInstrument.Exchange_ddf))
                        {
                            key = exchangeByDdfCode[barchartWebServicesInstrument.Exchange_ddf];
                        }
                        Dictionary<string, BarchartWebServicesInstrument> dictionary;
                        if (!instrumentsByExchange.TryGetValue(key, out dictionary))
                        {
                            instrumentsByExchange[key] = (dictionary = new Dictionary<string, BarchartWebServicesInstrument>());
                        }
                        // Within a bucket a later instrument with the same name replaces the
                        // earlier one; in instrumentsById a repeated GUID does the same.
                        dictionary[barchartWebServicesInstrument.Name] = barchartWebServicesInstrument;
                        instrumentsById[barchartWebServicesInstrument.GUID] = barchartWebServicesInstrument;
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, Strings.LoadInstrumentsError(), LoggingLevel.Error, null);
                }
            }
            // Cancellation is checked only after the slow instrument loading; throwing here leaves
            // webServices and the new maps assigned.
            connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();
            // ddfplus.Connection is static, so these properties, credentials and the status
            // handler apply to the whole process, not just this instance.
            ddfplus.Connection.Properties[Strings.ConnectionPropertyKey()] = Strings.ConnectionPropertyValue();
            ddfplus.Connection.Username = text;
            ddfplus.Connection.Password = text2;
            ddfplus.Connection.Mode = ddfplus.ConnectionMode.Live;
            ddfplus.Connection.Server = Strings.NoValue();
            ddfplus.Connection.Port = 0;
            // Handlers are attached before Symbols is set, so no event from the new client arrives
            // without a handler.
            client = new ddfplus.Client();
            client.NewQuote += new ddfplus.Client.NewQuoteEventHandler(OnNewQuote);
            client.NewBookQuote += new ddfplus.Client.NewBookQuoteEventHandler(OnNewBookQuote);
            client.NewOHLCQuote += new ddfplus.Client.NewOHLCQuoteEventHandler(OnNewOHLCQuote);
            ddfplus.Connection.StatusChange += new ddfplus.Connection.StatusChangeEventHandler(OnStatusChange);
            // The client starts with the empty-value symbol string; the real list is sent by the
            // first timer tick through UpdateSubscriptions.
            client.Symbols = Strings.NoValue();
            // TimeSpan.Zero fires the first tick at once, then every UPDATE_INTERVAL milliseconds.
            updateTimer.Change(TimeSpan.Zero, TimeSpan.FromMilliseconds(UPDATE_INTERVAL));
            // Connected is reported without waiting for a status event from the streaming
            // connection; OnStatusChange updates connectionStatus later.
            connectionResult.State = ConnectionState.Connected;
            connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();
            return connectionResult;
        }
        /// <summary>
        /// Unhooks the status handler, stops and disposes the timer, clears the client's symbols
        /// when a client exists, then closes the static connection; any exception along the way is
        /// logged and not rethrown.
        /// </summary>
        public override void Disconnect()
        {
            try
            {
                ddfplus.Connection.StatusChange -= new ddfplus.Connection.StatusChangeEventHandler(OnStatusChange);
                updateTimer.Change(-1, -1);
                updateTimer.Dispose();
                if (client != null)
                {
                    client.Symbols = Strings.NoValue();
                }
                ddfplus.Connection.Close();
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
            }
        }
        /// <summary>
        /// Reports Disconnected at once while the last streaming status is a disconnect state;
        /// otherwise sends an ICMP echo to the host of pingUri and reports its round-trip time. A
        /// failed reply or an exception also yields Disconnected.
        /// </summary>
        public override PingResult Ping()
        {
            PingResult pingResult = new PingResult
            {
                State = PingEnum.Disconnected
            };
            if (connectionStatus == DdfStatus.Disconnecting || connectionStatus == DdfStatus.Disconnected || connectionStatus == DdfStatus.Disconnecting)
            {
                return pingResult;
            }
            try
            {
                // The timeout is in milliseconds, so a host that does not answer blocks this call
                // for up to five seconds.
                PingReply pingReply = pinger.Send(pingUri.Host, 5000);
                if (pingReply != null && pingReply.Status == IPStatus.Success)
                {
                    // RoundtripTime is in milliseconds and becomes the reported PingTime.
                    pingResult.PingTime = new TimeSpan?(TimeSpan.FromMilliseconds((double)pingReply.RoundtripTime));
                    pingResult.State = PingEnum.Connected;
                }
                else
                {
                    Core.Instance.Loggers.Log(Strings.PingFailedMessage() + pingUri.Host, LoggingLevel.System, null);
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
            }
            return pingResult;
        }
        /// <summary>
        /// Finds the instrument by platform id and creates or reuses its SubscribeInfo, keyed by
        /// GUID, under the subscriptions lock. The symbol limit is checked only when a new
        /// instrument is added: existing entries that are not options are counted against
        /// MaxSymbols, and the new instrument is refused whatever its own type. Example: MaxSymbols
        /// 2 with two equities and one option subscribed gives a count of 2, so a further option is
        /// refused too.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            BarchartWebServicesInstrument barchartWebServicesInstrument = GetInstrumentById(parameters.SymbolId);
            SubscribeInfo subscribeInfo = null;
            lock (subscriptions)
            {
                if (!subscriptions.TryGetValue(barchartWebServicesInstrument.GUID, out subscribeInfo))
                {
                    if (subscriptions.Count((KeyValuePair<string, SubscribeInfo> kvp) => GetSymbolType(kvp.Value.Symbol, null) != SymbolType.Options) >= webServices.UserSettings.MaxSymbols)
                    {
                        // Refusals are throttled, and returning here leaves symbolsChanged
                        // untouched because nothing was added.
                        SendSymbolLimitRefuse();
                        return;
                    }
                    subscribeInfo = new SubscribeInfo
                    {
                        Symbol = barchartWebServicesInstrument
                    };
                    subscriptions[barchartWebServicesInstrument.GUID] = subscribeInfo;
                }
                // Each call sets only its own flag and keeps the others, so Level1 followed by
                // Level2 leaves both set on one entry.
                if (parameters.SubscribeType == SubscribeQuoteType.Level1)
                {
                    subscribeInfo.Level1 = true;
                }
                if (parameters.SubscribeType == SubscribeQuoteType.Last)
                {
                    subscribeInfo.Trade = true;
                }
                if (parameters.SubscribeType == SubscribeQuoteType.Level2)
                {
                    subscribeInfo.Level2 = true;
                }
            }
            // Set outside the lock; the timer thread sees it on its next tick and rebuilds the
            // symbol string.
            symbolsChanged = true;
        }
        /// <summary>
        /// Clears the flag for the requested quote type and removes the entry once no flag remains,
        /// so it no longer counts toward MaxSymbols. An instrument that was never subscribed
        /// returns without marking symbols as changed.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            BarchartWebServicesInstrument barchartWebServicesInstrument = GetInstrumentById(parameters.SymbolId);
            lock (subscriptions)
            {
                SubscribeInfo subscribeInfo;
                if (!subscriptions.TryGetValue(barchartWebServicesInstrument.GUID, out subscribeInfo))
                {
                    return;
                }
                if (parameters.SubscribeType == SubscribeQuoteType.Level1)
                {
                    subscribeInfo.Level1 = false;
                }
                if (parameters.SubscribeType == SubscribeQuoteType.Last)
                {
                    subscribeInfo.Trade = false;
                }
                if (parameters.SubscribeType == SubscribeQuoteType.Level2)
                {
                    subscribeInfo.Level2 = false;
                }
                if (!subscribeInfo.HasAnySubscriptions)
                {
                    subscriptions.Remove(barchartWebServicesInstrument.GUID);
                }
            }
            symbolsChanged = true;
        }
        /// <summary>
        /// Runs on the timer thread. It takes a snapshot of the subscriptions under the lock, sorts
        /// it, caps it at subscribedCount plus SYMBOLS_BATCH_STEP and joins the entries into the
        /// client's symbol string. Example: with nothing sent yet and 120 entries, the first tick
        /// sends 50 and keeps symbolsChanged true, the next sends 100 and the third sends all 120.
        /// </summary>
        private void UpdateSubscriptions()
        {
            // Timer callbacks can overlap on thread-pool threads; this flag makes a tick that
            // arrives during a running update skip it.
            if (updatingSymbols)
            {
                return;
            }
            try
            {
                updatingSymbols = true;
                // Cleared before the snapshot, so a subscription change made while this update
                // runs sets it again and is picked up on a later tick.
                symbolsChanged = false;
                StringBuilder stringBuilder = new StringBuilder();
                List<SubscribeInfo> list = new List<SubscribeInfo>();
                lock (subscriptions)
                {
                    list = subscriptions.Values.ToList<SubscribeInfo>();
                }
                // Sorting uses SubscribeInfo's own comparison. It decides which entries make the
                // first batches and keeps the string in a stable order, so dictionary order alone
                // never makes currentSymbols look changed.
                list.Sort();
                if (list.Count > subscribedCount + SYMBOLS_BATCH_STEP)
                {
                    list = list.GetRange(0, subscribedCount + SYMBOLS_BATCH_STEP);
                    // Keeping the flag set makes the next tick add the next batch.
                    symbolsChanged = true;
                }
                foreach (SubscribeInfo subscribeInfo in list)
                {
                    // Only entries with at least one flag are written, though the whole capped
                    // list is counted in subscribedCount.
                    if (subscribeInfo.HasAnySubscriptions)
                    {
                        stringBuilder.Append(subscribeInfo.ToString() + Strings.SymbolSeparator());
                    }
                }
                // Drops the separator left after the last symbol; an empty subscription set yields
                // an empty string.
                string text = stringBuilder.ToString().TrimEnd(new char[]
                {
                    ','
                });
                // The client is only reassigned when the text differs, so an unchanged list is not
                // sent again.
                if (currentSymbols != text)
                {
                    client.Symbols = text;
                    currentSymbols = text;
                    // subscribedCount only moves when new text is sent, and it is the base for the
                    // next tick's cap.
                    subscribedCount = list.Count;
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, Strings.UpdateSymbolsError(), LoggingLevel.Error, null);
            }
            finally
            {
                // Reset in finally so an exception cannot block every later update.
                updatingSymbols = false;
            }
        }
        /// <summary>
        /// Timer callback, run each UPDATE_INTERVAL on a thread-pool thread; it does work only
        /// after a subscription change, and logs any exception instead of letting it escape the
        /// callback.
        /// </summary>
        private void OnTimerTick(object state)
        {
            try
            {
                if (symbolsChanged)
                {
                    this.UpdateSubscriptions();
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
            }
        }
        /// <summary>
        /// A single quoting asset whose Id matches the QuotingCurrencyAssetID that
        /// CreateMessageSymbol gives every symbol; its minimum change is 10 to the power -2, that
        /// is 0.01.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return new List<MessageAsset>
            {
                new MessageAsset
                {
                    Name = Strings.AssetName(),
                    Id = Strings.AssetId(),
                    Description = Strings.AssetName(),
                    MinimumChange = Math.Pow(10.0, -2.0)
                }
            };
        }
        /// <summary>
        /// Two fixed rules taken from resource names, one with a boolean value and one with a
        /// number.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            List<MessageRule> list = new List<MessageRule>();
            list.Add(new MessageRule
            {
                Name = Strings.FirstRuleName(),
                Value = false
            });
            list.Add(new MessageRule
            {
                Name = Strings.SecondRuleName(),
                Value = 32
            });
            return list;
        }
        /// <summary>
        /// Exchange ids are the positions in AllowedExchanges as strings, e.g. the second allowed
        /// exchange gets id "1"; CreateMessageSymbol gets its ExchangeId from the same IndexOf
        /// position.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            List<MessageExchange> list = new List<MessageExchange>();
            for (int i = 0; i < webServices.UserSettings.AllowedExchanges.Count; i++)
            {
                list.Add(new MessageExchange
                {
                    Id = i.ToString(),
                    ExchangeName = webServices.UserSettings.AllowedExchanges[i]
                });
            }
            return list;
        }
        /// <summary>
        /// Builds a MessageSymbol for every loaded instrument. Bucket keys are normalized channels,
        /// so IndexOf looks up the channel name in AllowedExchanges, and a key not in that list
        /// gives -1 and an ExchangeId of "-1".
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            List<MessageSymbol> list = new List<MessageSymbol>();
            foreach (KeyValuePair<string, Dictionary<string, BarchartWebServicesInstrument>> keyValuePair in instrumentsByExchange)
            {
                int num = webServices.UserSettings.AllowedExchanges.IndexOf(keyValuePair.Key);
                using (Dictionary<string, BarchartWebServicesInstrument>.ValueCollection.Enumerator enumerator2 = keyValuePair.Value.Values.GetEnumerator())
                {
                    while (enumerator2.MoveNext())
                    {
                        BarchartWebServicesInstrument instrument = enumerator2.Current;
                        MessageSymbol messageSymbol = JaldeNor.CreateMessageSymbol(instrument, num, keyValuePair.Key);
                        list.Add(messageSymbol);
                        // This cache is the only source for SearchSymbols and GetFutureContracts,
                        // which return nothing until GetSymbols has run.
                        symbolsCache[messageSymbol.Id] = messageSymbol;
                    }
                }
            }
            return list;
        }
        /// <summary>
        /// Returns true, paired with GetNonFixedSymbol, which resolves symbols by id outside the
        /// list built in GetSymbols.
        /// </summary>
        public override bool AllowNonFixedList
        {
            get
            {
                return true;
            }
        }
        /// <summary>
        /// GetSymbolType can produce every type listed here except ETF.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes
            {
                SymbolTypes = new List<SymbolType>
                {
                    SymbolType.Crypto,
                    SymbolType.Futures,
                    SymbolType.Swap,
                    SymbolType.Equities,
                    SymbolType.Indexes,
                    SymbolType.ETF,
                    SymbolType.Options
                }
            };
        }
        /// <summary>
        /// Looks the id up with the static web-service call rather than in the loaded maps, and
        /// returns null when nothing is found. ExchangeId comes from the raw channel, not the
        /// normalized one. For an option whose underlier is loaded, the first strike with the same
        /// name in any of its series sets StrikePrice and OptionType, replacing the values
        /// CreateMessageSymbol derived. Errors there are logged and the symbol is still returned
        /// and registered.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            BarchartWebServicesInstrument barchartWebServicesInstrument = BarchartWebServices.GetInstrument(requestParameters.SymbolId);
            if (barchartWebServicesInstrument != null)
            {
                MessageSymbol messageSymbol = JaldeNor.CreateMessageSymbol(barchartWebServicesInstrument, webServices.UserSettings.AllowedExchanges.IndexOf(barchartWebServicesInstrument.Exchange_channel), barchartWebServicesInstrument.Exchange_channel);
                try
                {
                    // Options whose underlier is not in instrumentsById keep the strike and
                    // name-suffix option type from CreateMessageSymbol.
                    if (messageSymbol.SymbolType == SymbolType.Options && this.GetInstrumentById(messageSymbol.UnderlierId) != null)
                    {
                        List<BarChartWebServiesOptionSerie> list = this.LoadOptionSeries(messageSymbol.UnderlierId, null);
                        if (list != null)
                        {
                            for (int i = 0; i < list.Count; i++)
                            {
                                // Series are scanned in the order returned, and the break stops at
                                // the first series that holds a strike with this name.
                                BarChartWebServiesOptionStrike barChartWebServiesOptionStrike = list[i].Strikes.FirstOrDefault((BarChartWebServiesOptionStrike m) => m.Name == messageSymbol.Name);
                                if (barChartWebServiesOptionStrike != null)
                                {
                                    messageSymbol.StrikePrice = barChartWebServiesOptionStrike.Strike;
                                    messageSymbol.OptionType = (barChartWebServiesOptionStrike.IsPut ? OptionType.Put : OptionType.Call);
                                    break;
                                }
                            }
                        }
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
                }
                // Registering lets SubscribeSymbol, LoadHistory and OnNewQuote find this
                // instrument by GUID and by exchange and name.
                this.RegisterInstrument(barchartWebServicesInstrument);
                return messageSymbol;
            }
            return null;
        }
        /// <summary>
        /// Returns cached symbols whose name contains the filter, matched case-sensitively by
        /// string.Contains; an empty filter matches every cached symbol and a null filter throws
        /// ArgumentNullException.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> list = new List<MessageSymbolInfo>();
            foreach (KeyValuePair<string, MessageSymbol> keyValuePair in symbolsCache)
            {
                if (keyValuePair.Value.Name.Contains(requestParameters.FilterName))
                {
                    list.Add(keyValuePair.Value);
                }
            }
            return list;
        }
        /// <summary>
        /// Root is set only on futures, from the instrument's UnderlierName in CreateMessageSymbol,
        /// so the type check and root equality together select the contracts of one root.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> list = new List<MessageSymbolInfo>();
            foreach (KeyValuePair<string, MessageSymbol> keyValuePair in symbolsCache)
            {
                if (keyValuePair.Value.SymbolType == SymbolType.Futures && keyValuePair.Value.Root == requestParameters.Root)
                {
                    list.Add(keyValuePair.Value);
                }
            }
            return list;
        }
        /// <summary>
        /// Maps every series of the underlier to a MessageOptionSerie, copying the requested
        /// ExchangeId; an unknown underlier or a failed load gives an empty list.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            List<MessageOptionSerie> list = new List<MessageOptionSerie>();
            string underlierId = requestParameters.UnderlierId;
            List<BarChartWebServiesOptionSerie> series = this.LoadOptionSeries(underlierId, null);
            if (series == null)
            {
                return list;
            }
            foreach (BarChartWebServiesOptionSerie barChartWebServiesOptionSerie in series)
            {
                list.Add(new MessageOptionSerie
                {
                    Id = barChartWebServiesOptionSerie.ID,
                    Name = barChartWebServiesOptionSerie.Name,
                    ExpirationDate = barChartWebServiesOptionSerie.ExpirationDate,
                    ExchangeId = requestParameters.ExchangeId,
                    UnderlierId = underlierId
                });
            }
            return list;
        }
        /// <summary>
        /// Uses only the first series left after filtering by SerieId; with a null or empty SerieId
        /// there is no filtering and the first series of the underlier is used. Each strike is
        /// returned with its name as id and is registered as an instrument, so the strike can later
        /// be subscribed and quoted.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> list = new List<MessageSymbolInfo>();
            BarchartWebServicesInstrument barchartWebServicesInstrument = GetInstrumentById(requestParameters.UnderlierId);
            if (barchartWebServicesInstrument == null)
            {
                return list;
            }
            List<BarChartWebServiesOptionSerie> list2 = this.LoadOptionSeries(requestParameters.UnderlierId, requestParameters.SerieId);
            if (list2 == null || list2.Count < 1)
            {
                return list;
            }
            BarChartWebServiesOptionSerie barChartWebServiesOptionSerie = list2[0];
            foreach (BarChartWebServiesOptionStrike barChartWebServiesOptionStrike in barChartWebServiesOptionSerie.Strikes)
            {
                MessageSymbolInfo messageSymbolInfo = new MessageSymbolInfo(barChartWebServiesOptionStrike.Name)
                {
                    Name = barChartWebServiesOptionStrike.Name,
                    ExpirationDate = barChartWebServiesOptionSerie.ExpirationDate,
                    StrikePrice = barChartWebServiesOptionStrike.Strike,
                    OptionSerieId = requestParameters.SerieId,
                    OptionType = (barChartWebServiesOptionStrike.IsPut ? OptionType.Put : OptionType.Call),
                    SymbolType = SymbolType.Options,
                    UnderlierId = barchartWebServicesInstrument.GUID,
                    HistoryType = HistoryType.Last
                };
                list.Add(messageSymbolInfo);
                // GUID and UnderlierName are both the strike's id. Time zone, exchange fields and
                // tick size come from the underlier, and the option CFI code makes GetSymbolType
                // classify the entry as an option.
                this.RegisterInstrument(new BarchartWebServicesInstrument
                {
                    GUID = messageSymbolInfo.Id,
                    Name = messageSymbolInfo.Name,
                    UnderlierName = messageSymbolInfo.Id,
                    TimeZone = barchartWebServicesInstrument.TimeZone,
                    Exchange_ddf = barchartWebServicesInstrument.Exchange_ddf,
                    Exchange_description = barchartWebServicesInstrument.Exchange_description,
                    Exchange_channel = barchartWebServicesInstrument.Exchange_channel,
                    TickSize = barchartWebServicesInstrument.TickSize,
                    Symbol_cfi = Strings.OptionCfi(),
                    Strike = barChartWebServiesOptionStrike.Strike
                });
            }
            return list;
        }
        /// <summary>
        /// Market, limit and stop orders are offered, each with GTC as its only time in force.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            List<OrderType> list = new List<OrderType>();
            list.Add(new MarketOrderType(new TimeInForce[]
            {
                TimeInForce.GTC
            }));
            list.Add(new LimitOrderType(new TimeInForce[]
            {
                TimeInForce.GTC
            }));
            list.Add(new StopOrderType(new TimeInForce[]
            {
                TimeInForce.GTC
            }));
            return list;
        }
        /// <summary>
        /// The intraday periods listed here are the ones LoadHistory maps to a minute count; the
        /// day, week and month periods go to its daily bar request.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return new HistoryMetadata
            {
                AllowedAggregations = new string[]
                {
                    Strings.FirstAggregation(),
                    Strings.SecondAggregation()
                },
                AllowedPeriodsHistoryAggregationTime = new Period[]
                {
                    Period.MIN1,
                    Period.MIN5,
                    Period.MIN15,
                    Period.MIN30,
                    Period.HOUR1,
                    Period.HOUR4,
                    Period.DAY1,
                    Period.WEEK1,
                    Period.MONTH1
                },
                AllowedHistoryTypesHistoryAggregationTime = new HistoryType[]
                {
                    HistoryType.Last
                },
                AllowedHistoryTypesHistoryAggregationTick = new HistoryType[]
                {
                    HistoryType.Last
                },
                DownloadingStep_Tick = TimeSpan.FromDays(10.0)
            };
        }
        /// <summary>
        /// Request bounds arrive in UTC and are converted to the instrument's time zone for the
        /// web-service call, and the returned bar and tick times are converted back to UTC. Tick
        /// aggregation returns trades; time aggregation returns bars, with day and longer periods
        /// using the call without a minute count; any other aggregation type returns an empty list.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            BarchartWebServicesInstrument instrument = GetInstrumentById(requestParameters.SymbolId);
            DateTime dateTime = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(requestParameters.FromTime, instrument.TimeZone);
            DateTime dateTime2 = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(requestParameters.ToTime, instrument.TimeZone);
            // Shared by both bar branches so the daily and intraday results are converted the same
            // way.
            Func<BarChartWebServicesBar, HistoryItemBar> toHistoryBar = (BarChartWebServicesBar m) => new HistoryItemBar
            {
                TicksLeft = Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(m.Time, instrument.TimeZone).Ticks,
                Open = m.Open,
                High = m.High,
                Low = m.Low,
                Close = m.Close,
                Volume = m.Volume
            };
            if (requestParameters.Aggregation is HistoryAggregationTick)
            {
                List<BarChartWebServicesTick> list = webServices.GetTicks(instrument.Name, dateTime, dateTime2);
                List<IHistoryItem> list2 = new List<IHistoryItem>();
                // Holds the last tick stamp emitted, so the stamps handed back strictly increase.
                long num = 0L;
                foreach (BarChartWebServicesTick barChartWebServicesTick in list)
                {
                    DateTime time = Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(barChartWebServicesTick.Time, instrument.TimeZone);
                    long ticks = time.Ticks;
                    // Equal or earlier stamps are pushed one tick later than the last one.
                    // Example: three trades stamped t, t and t-5 become t, t+1 and t+2 (in
                    // 100-nanosecond ticks).
                    if (ticks <= num)
                    {
                        ticks = num + 1L;
                    }
                    num = ticks;
                    list2.Add(new HistoryItemLast
                    {
                        TicksLeft = ticks,
                        Price = barChartWebServicesTick.Price,
                        Volume = barChartWebServicesTick.Size
                    });
                }
                return list2;
            }
            HistoryAggregationTime historyAggregationTime = requestParameters.Aggregation as HistoryAggregationTime;
            if (historyAggregationTime == null)
            {
                return new List<IHistoryItem>();
            }
            Period period = historyAggregationTime.Period;
            // Relies on the BasePeriod ordering, so Day and every longer base period take the
            // daily request.
            if (period.BasePeriod >= BasePeriod.Day)
            {
                return webServices.GetBars(instrument.Name, dateTime, dateTime2).Select(toHistoryBar).ToList<IHistoryItem>();
            }
            // The default of 1 covers MIN1 and any intraday period not matched below; e.g. HOUR4
            // gives 240.
            int timeframeMinutes = 1;
            if (historyAggregationTime.Period == Period.MIN5)
            {
                timeframeMinutes = 5;
            }
            else if (historyAggregationTime.Period == Period.MIN15)
            {
                timeframeMinutes = 15;
            }
            else if (historyAggregationTime.Period == Period.MIN30)
            {
                timeframeMinutes = 30;
            }
            else if (historyAggregationTime.Period == Period.HOUR1)
            {
                timeframeMinutes = 60;
            }
            else if (historyAggregationTime.Period == Period.HOUR4)
            {
                timeframeMinutes = 240;
            }
            return webServices.GetBars(instrument.Name, dateTime, dateTime2, timeframeMinutes).Select(toHistoryBar).ToList<IHistoryItem>();
        }
        /// <summary>
        /// Finds the instrument first by mapping the quote's ddf exchange code to its normalized
        /// channel, then by the raw exchange code; quotes that match neither are dropped. A refresh
        /// becomes a DayBar snapshot, a trade becomes a Last, and anything else becomes a bid/ask
        /// Quote. A refresh or trade without a current session pushes nothing.
        /// </summary>
        private void OnNewQuote(object sender, ddfplus.Client.NewQuoteEventArgs e)
        {
            if (e.Quote == null)
            {
                return;
            }
            string text = e.Quote.ExchangeCode;
            // Keys are the Exchange_ddf values recorded in Connect, so the quote's Exchange is
            // compared as a string.
            if (exchangeByDdfCode.ContainsKey(e.Quote.Exchange.ToString()))
            {
                text = exchangeByDdfCode[e.Quote.Exchange.ToString()];
            }
            BarchartWebServicesInstrument barchartWebServicesInstrument = GetInstrument(e.Quote.Symbol, text);
            if (barchartWebServicesInstrument == null)
            {
                text = e.Quote.ExchangeCode;
                barchartWebServicesInstrument = GetInstrument(e.Quote.Symbol, text);
                if (barchartWebServicesInstrument == null)
                {
                    return;
                }
            }
            try
            {
                if (e.Quote.IsRefresh)
                {
                    // Sessions are looked up by resource keys, and both results are null-checked
                    // below because a session may be absent.
                    ddfplus.Session session = e.Quote.Sessions[Strings.FallbackSessionKey()];
                    ddfplus.Session session2 = e.Quote.Sessions[Strings.CurrentSessionKey()];
                    if (session2 != null)
                    {
                        // A zero last price falls back to the other session. Example: current Last
                        // 0 and fallback Last 101.25 yield Last 101.25.
                        double num = (double)(decimal)session2.Last;
                        if (num == 0.0 && session != null)
                        {
                            num = (double)(decimal)session.Last;
                        }
                        double num2 = (double)(decimal)session2.LastSize;
                        if (num2 == 0.0 && session != null)
                        {
                            num2 = (double)(decimal)session.LastSize;
                        }
                        // Open interest prefers the fallback session whenever it exists, unlike
                        // Last and LastSize.
                        double num3 = (session != null) ? ((double)(decimal)session.OpenInterest) : ((double)(decimal)session2.OpenInterest);
                        double change = double.NaN;
                        // float.MinValue marks a change that is not available, and it is sent as
                        // NaN.
                        if (session2.Change != float.MinValue)
                        {
                            change = (double)(decimal)session2.Change;
                        }
                        // Zero open, high, low, open interest and volume are sent as NaN, that is
                        // as no value, while PreviousClose, bid and ask are passed through as they
                        // are.
                        DayBar value = new DayBar(barchartWebServicesInstrument.GUID, Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(session2.Timestamp, barchartWebServicesInstrument.TimeZone))
                        {
                            Open = (((double)(decimal)session2.Open1 == 0.0) ? double.NaN : ((double)(decimal)session2.Open1)),
                            High = (((double)(decimal)session2.High == 0.0) ? double.NaN : ((double)(decimal)session2.High)),
                            Low = (((double)(decimal)session2.Low == 0.0) ? double.NaN : ((double)(decimal)session2.Low)),
                            PreviousClose = (double)(decimal)session2.Previous,
                            Bid = (double)(decimal)e.Quote.Bid,
                            BidSize = (double)(decimal)e.Quote.BidSize,
                            Ask = (double)(decimal)e.Quote.Ask,
                            AskSize = (double)(decimal)e.Quote.AskSize,
                            Last = num,
                            LastSize = num2,
                            Change = change,
                            OpenInterest = ((num3 == 0.0) ? double.NaN : num3),
                            Volume = (((double)(decimal)session2.Volume == 0.0) ? double.NaN : ((double)(decimal)session2.Volume))
                        };
                        // Returning after the push keeps the refresh from also being treated as a
                        // plain quote.
                        base.PushMessage(value);
                        return;
                    }
                }
                else if (e.Quote.IsTrade)
                {
                    ddfplus.Session session3 = e.Quote.Sessions[Strings.CurrentSessionKey()];
                    if (session3 != null)
                    {
                        Last value2 = new Last(barchartWebServicesInstrument.GUID, (double)(decimal)session3.Last, (double)(decimal)session3.LastSize, Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(session3.Timestamp, barchartWebServicesInstrument.TimeZone));
                        base.PushMessage(value2);
                        return;
                    }
                }
                else
                {
                    // The quote's own timestamp is used here, converted from the instrument's time
                    // zone to UTC like the session timestamps above.
                    TradingPlatform.BusinessLayer.Quote value3 = new TradingPlatform.BusinessLayer.Quote(barchartWebServicesInstrument.GUID, (double)(decimal)e.Quote.Bid, (double)(decimal)e.Quote.BidSize, (double)(decimal)e.Quote.Ask, (double)(decimal)e.Quote.AskSize, Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(e.Quote.Timestamp, barchartWebServicesInstrument.TimeZone));
                    base.PushMessage(value3);
                }
            }
            catch (Exception exception)
            {
                // A failure while converting one quote is logged and only that quote is lost.
                Core.Instance.Loggers.Log(exception, Strings.QuoteError(), LoggingLevel.Error, null);
            }
        }
        /// <summary>
        /// Books are matched by symbol name among current subscriptions only, so books for
        /// unsubscribed names are dropped. Each event becomes a full DOM snapshot whose levels get
        /// ids from a prefix plus their index. A sizes array shorter than its prices array makes
        /// the indexer throw, which is logged, and the book is not pushed.
        /// </summary>
        private void OnNewBookQuote(object sender, ddfplus.Client.NewBookQuoteEventArgs e)
        {
            try
            {
                BarchartWebServicesInstrument barchartWebServicesInstrument = this.FindSubscribedInstrument(e.BookQuote.Symbol);
                if (barchartWebServicesInstrument == null)
                {
                    return;
                }
                ddfplus.BookQuote bookQuote = e.BookQuote;
                DateTime dateTime = Core.Instance.TimeUtils.ConvertFromTimeZoneToUTC(bookQuote.Timestamp, barchartWebServicesInstrument.TimeZone);
                DOMQuote domquote = new DOMQuote(barchartWebServicesInstrument.GUID, dateTime);
                domquote.Asks = new List<Level2Quote>();
                for (int i = 0; i < bookQuote.AskPrices.Length; i++)
                {
                    // For index 0 the level id is the ask prefix followed by "0"; the bid side
                    // below works the same way with its own prefix.
                    domquote.Asks.Add(new Level2Quote(QuotePriceType.Ask, bookQuote.Symbol, Strings.AskIdPrefix() + i.ToString(), (double)bookQuote.AskPrices[i], (double)bookQuote.AskSizes[i], dateTime));
                }
                domquote.Bids = new List<Level2Quote>();
                for (int j = 0; j < bookQuote.BidPrices.Length; j++)
                {
                    domquote.Bids.Add(new Level2Quote(QuotePriceType.Bid, bookQuote.Symbol, Strings.BidIdPrefix() + j.ToString(), (double)bookQuote.BidPrices[j], (double)bookQuote.BidSizes[j], dateTime));
                }
                base.PushMessage(domquote);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, Strings.BookQuoteError(), LoggingLevel.Error, null);
            }
        }
        private void OnNewOHLCQuote(object sender, ddfplus.Client.NewOHLCQuoteEventArgs e)
        {
            if (e.OHLCQuote == null)
            {
                return;
            }
            this.FindSubscribedInstrument(e.OHLCQuote.Symbol);
        }
        /// <summary>
        /// Records every status for Ping. On Disconnected or Error the client's symbols are cleared
        /// and the static connection is closed.
        /// </summary>
        private void OnStatusChange(object sender, ddfplus.Net.StatusChangeEventArgs e)
        {
            connectionStatus = e.NewStatus;
            if (e.NewStatus == DdfStatus.Disconnected || e.NewStatus == DdfStatus.Error)
            {
                client.Symbols = Strings.NoValue();
                ddfplus.Connection.Close();
            }
        }
        /// <summary>
        /// Returns null for an unknown id; a null id makes TryGetValue throw ArgumentNullException.
        /// </summary>
        private BarchartWebServicesInstrument GetInstrumentById(string id)
        {
            BarchartWebServicesInstrument result;
            instrumentsById.TryGetValue(id, out result);
            return result;
        }
        /// <summary>
        /// Two-level lookup by exchange key and then by name; null when either level is missing.
        /// </summary>
        private BarchartWebServicesInstrument GetInstrument(string name, string exchange)
        {
            Dictionary<string, BarchartWebServicesInstrument> dictionary;
            BarchartWebServicesInstrument result;
            if (instrumentsByExchange.TryGetValue(exchange, out dictionary) && dictionary.TryGetValue(name, out result))
            {
                return result;
            }
            return null;
        }
        /// <summary>
        /// Linear scan of subscriptions by instrument name that returns the first match in
        /// dictionary order.
        /// </summary>
        private BarchartWebServicesInstrument FindSubscribedInstrument(string name)
        {
            KeyValuePair<string, SubscribeInfo> keyValuePair = subscriptions.FirstOrDefault((KeyValuePair<string, SubscribeInfo> m) => m.Value.Symbol.Name == name);
            // FirstOrDefault gives the default pair when nothing matches, so comparing with it
            // tells a miss from a hit.
            if (!object.Equals(keyValuePair, default(KeyValuePair<string, SubscribeInfo>)))
            {
                return keyValuePair.Value.Symbol;
            }
            return null;
        }
        /// <summary>
        /// Sends at most one refusal per five seconds, with MaxSymbols appended to the message.
        /// Example: refusals at 0, 3 and 7 seconds are sent at 0 and 7, since 3 is within the
        /// window and 7 is not.
        /// </summary>
        private void SendSymbolLimitRefuse()
        {
            if ((DateTime.UtcNow - lastRefuseTime).TotalSeconds <= 5.0)
            {
                return;
            }
            MessageDealTicket value = MessageDealTicket.CreateRefuseDealTicket($"{Strings.SymbolLimitMessage()}{webServices.UserSettings.MaxSymbols}");
            base.PushMessage(value);
            lastRefuseTime = DateTime.UtcNow;
        }
        /// <summary>
        /// Futures underliers are queried by UnderlierName, then narrowed to series whose
        /// UnderlyingFuture is this contract's name; other underliers are queried by their own
        /// name. A non-empty serieId narrows the result to that series. Null means the underlier is
        /// unknown or the service returned nothing; an empty list means nothing passed the filters.
        /// </summary>
        private List<BarChartWebServiesOptionSerie> LoadOptionSeries(string underlierId, string serieId = null)
        {
            BarchartWebServicesInstrument underlier = GetInstrumentById(underlierId);
            if (underlier == null)
            {
                return null;
            }
            SymbolType symbolType = GetSymbolType(underlier, underlier.Exchange_channel);
            List<BarChartWebServiesOptionSerie> list = webServices.GetOptionSeries((symbolType == SymbolType.Futures) ? underlier.UnderlierName : underlier.Name);
            if (list == null)
            {
                return null;
            }
            if (symbolType == SymbolType.Futures)
            {
                list = (from m in list
                        where m.UnderlyingFuture == underlier.Name
                        select m).ToList<BarChartWebServiesOptionSerie>();
            }
            if (!string.IsNullOrEmpty(serieId))
            {
                list = (from m in list
                        where m.ID == serieId
                        select m).ToList<BarChartWebServiesOptionSerie>();
            }
            return list;
        }
        /// <summary>
        /// Adds or replaces the instrument by GUID and by name inside its exchange bucket, so a
        /// repeated name in the same bucket overwrites the earlier entry.
        /// </summary>
        private void RegisterInstrument(BarchartWebServicesInstrument instrument)
        {
            instrumentsById[instrument.GUID] = instrument;
            // Filed under the normalized channel name, as Connect does, with a bucket made if there
            // is none yet. Strikes registered in GetStrikes use the underlier's channel.
            string key = NormalizeExchange(instrument.Exchange_channel);
            Dictionary<string, BarchartWebServicesInstrument> dictionary;
            if (!instrumentsByExchange.TryGetValue(key, out dictionary))
            {
                instrumentsByExchange[key] = (dictionary = new Dictionary<string, BarchartWebServicesInstrument>());
            }
            dictionary[instrument.Name] = instrument;
        }
        /// <summary>
        /// Maps one alias channel name to its replacement and returns any other name unchanged;
        /// Connect and RegisterInstrument both use it for bucket keys, so their lookups agree.
        /// </summary>
        private static string NormalizeExchange(string exchange)
        {
            if (exchange == Strings.ExchangeAlias())
            {
                return Strings.ExchangeReplacement();
            }
            return exchange;
        }
        /// <summary>
        /// Classifies by the leading letters of the CFI code: E gives Equities, F gives Futures,
        /// MRI gives Indexes, OCX or OPX gives Options, and MRC gives Swap on the swap exchange and
        /// Crypto elsewhere. An empty code or any other prefix, including an option code whose
        /// third letter is not X, stays Equities. The exchange argument matters only for MRC.
        /// </summary>
        internal static SymbolType GetSymbolType(BarchartWebServicesInstrument barchartWebServicesInstrument, string exchange = null)
        {
            SymbolType result = SymbolType.Equities;
            if (barchartWebServicesInstrument.Symbol_cfi.Length > 0 && barchartWebServicesInstrument.Symbol_cfi[0] == 'E')
            {
                result = SymbolType.Equities;
            }
            else if (barchartWebServicesInstrument.Symbol_cfi.Length > 0 && barchartWebServicesInstrument.Symbol_cfi[0] == 'F')
            {
                result = SymbolType.Futures;
            }
            else if (barchartWebServicesInstrument.Symbol_cfi.Length > 2 && barchartWebServicesInstrument.Symbol_cfi[0] == 'M' && barchartWebServicesInstrument.Symbol_cfi[1] == 'R' && barchartWebServicesInstrument.Symbol_cfi[2] == 'I')
            {
                result = SymbolType.Indexes;
            }
            else if (barchartWebServicesInstrument.Symbol_cfi.Length > 2 && barchartWebServicesInstrument.Symbol_cfi[0] == 'O' && barchartWebServicesInstrument.Symbol_cfi[1] == 'C' && barchartWebServicesInstrument.Symbol_cfi[2] == 'X')
            {
                result = SymbolType.Options;
            }
            else if (barchartWebServicesInstrument.Symbol_cfi.Length > 2 && barchartWebServicesInstrument.Symbol_cfi[0] == 'O' && barchartWebServicesInstrument.Symbol_cfi[1] == 'P' && barchartWebServicesInstrument.Symbol_cfi[2] == 'X')
            {
                result = SymbolType.Options;
            }
            else if (barchartWebServicesInstrument.Symbol_cfi.Length > 2 && barchartWebServicesInstrument.Symbol_cfi[0] == 'M' && barchartWebServicesInstrument.Symbol_cfi[1] == 'R' && barchartWebServicesInstrument.Symbol_cfi[2] == 'C')
            {
                if (exchange == Strings.SwapExchange())
                {
                    result = SymbolType.Swap;
                }
                else
                {
                    result = SymbolType.Crypto;
                }
            }
            return result;
        }
        /// <summary>
        /// Derives the symbol type, then sets how derivatives and quoting work for it: options are
        /// listed as available for futures, equities and indexes; futures and options quote by tick
        /// cost and the rest by lot size. Futures get their root from UnderlierName, and options
        /// get their type from the name suffix.
        /// </summary>
        private static MessageSymbol CreateMessageSymbol(BarchartWebServicesInstrument barchartWebServicesInstrument, int exchangeIndex, string exchange)
        {
            SymbolType symbolType = JaldeNor.GetSymbolType(barchartWebServicesInstrument, exchange);
            // Example: a Crypto or Swap instrument gets AvailableOptions NotPresent, while an
            // Indexes instrument gets Present.
            AvailableDerivatives availableOptions = (symbolType != SymbolType.Futures && symbolType != SymbolType.Equities && symbolType != SymbolType.Indexes) ? AvailableDerivatives.NotPresent : AvailableDerivatives.Present;
            SymbolQuotingType quotingType = SymbolQuotingType.LotSize;
            bool flag = symbolType == SymbolType.Futures || symbolType == SymbolType.Options;
            if (flag)
            {
                quotingType = SymbolQuotingType.TickCost;
            }
            MessageSymbol messageSymbol = new MessageSymbol(barchartWebServicesInstrument.GUID)
            {
                Name = barchartWebServicesInstrument.Name,
                Description = barchartWebServicesInstrument.Description,
                ExchangeId = exchangeIndex.ToString(),
                SymbolType = symbolType,
                ExpirationDate = barchartWebServicesInstrument.Symbol_expire,
                HistoryType = HistoryType.Last,
                DeltaCalculationType = DeltaCalculationType.TickDirection,
                AvailableFutures = AvailableDerivatives.NotPresent,
                AvailableOptions = availableOptions,
                UnderlierId = barchartWebServicesInstrument.UnderlierID,
                StrikePrice = barchartWebServicesInstrument.Strike,
                QuotingCurrencyAssetID = Strings.AssetId(),
                QuotingType = quotingType,
                VolumeType = SymbolVolumeType.Volume
            };
            if (messageSymbol.SymbolType == SymbolType.Futures)
            {
                messageSymbol.Root = barchartWebServicesInstrument.UnderlierName;
            }
            if (messageSymbol.SymbolType == SymbolType.Options)
            {
                // A name ending with the put suffix is a put and any other option is a call;
                // GetNonFixedSymbol may replace this with strike data.
                messageSymbol.OptionType = ((messageSymbol.Name.EndsWith(Strings.PutSuffix())) ? OptionType.Put : OptionType.Call);
            }
            // A single VariableTick built from the instrument's tick size and tick cost.
            messageSymbol.VariableTickList = new List<VariableTick>
            {
                new VariableTick((double)barchartWebServicesInstrument.TickSize, barchartWebServicesInstrument.TickCost, null)
            };
            return messageSymbol;
        }
        /// <summary>
        /// Created in Connect and null before it; Disconnect and OnStatusChange clear its symbols.
        /// </summary>
        private ddfplus.Client client;
        private BarchartWebServices webServices;
        /// <summary>
        /// Outer key is the normalized exchange channel, inner key the instrument name; OnNewQuote
        /// and GetSymbols read it.
        /// </summary>
        private Dictionary<string, Dictionary<string, BarchartWebServicesInstrument>> instrumentsByExchange;
        /// <summary>
        /// Keyed by instrument GUID, the platform's symbol id; used by subscription, history and
        /// option lookups.
        /// </summary>
        private Dictionary<string, BarchartWebServicesInstrument> instrumentsById;
        /// <summary>
        /// Maps ddf exchange codes to normalized channels; filled in Connect and read by
        /// OnNewQuote.
        /// </summary>
        private readonly Dictionary<string, string> exchangeByDdfCode;
        /// <summary>
        /// Keyed by instrument GUID; SubscribeSymbol, UnSubscribeSymbol and UpdateSubscriptions
        /// take a lock on it.
        /// </summary>
        private readonly Dictionary<string, SubscribeInfo> subscriptions;
        /// <summary>
        /// Filled only by GetSymbols and keyed by symbol id.
        /// </summary>
        private readonly Dictionary<string, MessageSymbol> symbolsCache;
        private readonly Timer updateTimer;
        private readonly Ping pinger;
        private readonly Uri pingUri;
        /// <summary>
        /// Last status from the streaming connection, read by Ping.
        /// </summary>
        private DdfStatus connectionStatus;
        /// <summary>
        /// Raised by subscription changes, cleared at the start of UpdateSubscriptions, and raised
        /// again there while batches remain.
        /// </summary>
        private bool symbolsChanged;
        /// <summary>
        /// Number of entries in the list last sent to the client; the base for the next batch cap.
        /// </summary>
        private int subscribedCount;
        /// <summary>
        /// Symbol string last sent to the client, compared so an unchanged list is not sent again.
        /// </summary>
        private string currentSymbols;
        /// <summary>
        /// Set while UpdateSubscriptions runs so overlapping timer ticks skip it.
        /// </summary>
        private bool updatingSymbols;
        /// <summary>
        /// UTC time of the last symbol-limit refusal, used for the five-second throttle.
        /// </summary>
        private DateTime lastRefuseTime;
    }
}
