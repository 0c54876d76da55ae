/*
 * Adapts a TaiPan RTD connection to the trading platform's Vendor contract. Connect reads the
 * host, the password and two flags from the connection settings, builds a TaiPanRtdClient and
 * fetches the user's reference data. OnConnected then wires the client's quote, trade, order book
 * and day-bar callbacks so each update becomes a platform message through PushMessage. GetSymbols,
 * SearchSymbols, GetFutureContracts and GetNonFixedSymbol fill a shared cache keyed by symbol
 * number text, and history loading and quote subscriptions act only on symbols found in that
 * cache. Each newly seen currency is pushed once as an asset. The user info loaded in Connect
 * supplies exchanges, account data and the name lookups for symbol details, so those calls need a
 * successful Connect first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using TaiPanVendor.RTD;
using TaiPanVendor.RTD.ConnectionManagement;
using TaiPanVendor.RTD.Models;
using TaiPanVendor.Settings;
using TPRAccess;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace TaiPanVendor
{
    /// <summary>
    /// Vendor implementation backed by a single TaiPanRtdClient per instance; all state below lives
    /// only as long as this instance and is filled lazily by the lookup methods.
    /// </summary>
    public class TaiPanVendor : Vendor
    {
        /// <summary>
        /// Created in Connect only once host and password pass validation, so it stays null when
        /// Connect fails early; every method except Connect and Disconnect dereferences it without
        /// a check and relies on a successful Connect.
        /// </summary>
        private TaiPanRtdClient _client;
        /// <summary>
        /// Filled from the client right after Initialize succeeds; its Exchanges, Branches,
        /// Countries, FondSegments, AssetManagementCompanies and Issuers dictionaries are the
        /// lookup tables used when building exchange lists and symbol details.
        /// </summary>
        private TPRUserInfo _userInfo;
        /// <summary>
        /// Cache of every symbol handed to the platform, keyed by SymbolNo.ToString();
        /// SubscribeSymbol, UnSubscribeSymbol and LoadHistory ignore any id that is not in it, so a
        /// symbol must pass through one of the lookup methods before it can stream or load history.
        /// </summary>
        private readonly Dictionary<string, TPRSymbol> _symbols;
        /// <summary>
        /// Currency codes already pushed as MessageAsset; each lookup method checks Contains before
        /// pushing, so a currency such as EUR seen on ten symbols produces one asset message, and
        /// GetAssets replays this list.
        /// </summary>
        private readonly List<string> _currenciesSent;
        private readonly Dictionary<int, ServiceTypeReference> _serviceRefs;
        /// <summary>
        /// Checked first by GetNonFixedSymbol; an entry maps a requested id to an underlying
        /// TPRSymbol plus a Reference carrying option sequence number, strike and termination date,
        /// and turns the result into an option symbol.
        /// </summary>
        private readonly Dictionary<string, ProductReference> _productRefs;

        /// <summary>
        /// Copied from the non-fixed-list checkbox in Connect; when it is false GetSymbols returns
        /// an empty list and symbols reach the platform only through search, derivatives and
        /// non-fixed lookups.
        /// </summary>
        private bool _sendCyclePingPong;
        /// <summary>
        /// Raised by the client's disconnect event and read by Ping; nothing in this class sets it
        /// back to false, so once raised every later Ping reports the connection as disconnected.
        /// </summary>
        private bool _isConnectionError;
        /// <summary>
        /// Guards the write in CallBack_OnDisconnected, which arrives from the client's side rather
        /// than from the platform's calls.
        /// </summary>
        private readonly object _lockObject;

        /// <summary>
        /// Runs once per process before the first instance: registering the code pages provider
        /// makes legacy code pages resolvable on .NET Core, and the GetEncoding call resolves code
        /// page 1252 once, discarding the result.
        /// </summary>
        static TaiPanVendor()
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            Encoding.GetEncoding(1252);
        }

        /// <summary>
        /// Only allocates empty caches and clears both flags; no network work happens until
        /// Connect.
        /// </summary>
        public TaiPanVendor()
        {
            _symbols = new Dictionary<string, TPRSymbol>();
            _currenciesSent = new List<string>();
            _serviceRefs = new Dictionary<int, ServiceTypeReference>();
            _productRefs = new Dictionary<string, ProductReference>();
            _sendCyclePingPong = false;
            _isConnectionError = false;
            _lockObject = new object();
        }

        /// <summary>
        /// Supplies the platform with the default connection entry and the settings form; the group
        /// and item names used here are the same paths Connect later passes to GetItemByPath, so
        /// renaming one side breaks the other.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
            {
                VendorName = TaiPanExtensions.VendorName,
                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(
                        typeof(TaiPanVendor).Assembly,
                        TaiPanExtensions.VendorName,
                        TaiPanExtensions.VendorName,
                        TaiPanExtensions.TaiPanIcon,
                        TaiPanExtensions.VendorName)
                },
                GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemGroup(TaiPanExtensions.TaiPanClientConnectionGroupName, new List<SettingItem>
                    {
                        new SettingItemString(TaiPanExtensions.TaiPanClientHost, string.Empty)
                        {
                            Text = loc.key(TaiPanExtensions.TaiPanClientHostKey)
                        },
                        new SettingItemPassword(TaiPanExtensions.TaiPanClientPassword, new PasswordHolder("?????", true))
                        {
                            Text = loc.key(TaiPanExtensions.TaiPanClientPassword)
                        }
                    }),
                    new SettingItemGroup(TaiPanExtensions.TaiPanOptions, new List<SettingItem>
                    {
                        new SettingItemBoolean(TaiPanExtensions.TaiPanSimulationMode, false)
                        {
                            Text = loc._(TaiPanExtensions.TaiPanSimulationModeKey)
                        },
                        new SettingItemBoolean(TaiPanExtensions.TaiPanNonFixedList, false)
                        {
                            Text = loc._(TaiPanExtensions.TaiPanNonFixedList)
                        }
                    })
                }
            };
        }

        /// <summary>
        /// Tells the platform this vendor can resolve symbols one by one through GetNonFixedSymbol
        /// instead of only from a fixed list.
        /// </summary>
        public override bool AllowNonFixedList => true;

        /// <summary>
        /// Validates settings in a fixed order and returns a failure result on the first problem:
        /// network, then host, then (after reading every setting) password, then client
        /// initialization. For example an empty host fails before the password is even read, while
        /// an empty password still lets the non-fixed-list flag be stored before failing.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Cheap local check so an offline machine fails with a clear message instead of a
            // socket timeout.
            if (!NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._("No internet connection available"));

            var connectionSettings = connectRequestParameters.ConnectionSettings;

            var strHost = string.Empty;
            var strPassword = string.Empty;
            var bSimulationMode = false;

            // Missing items or null values simply leave the defaults above in place, so each
            // setting is optional at read time and only host and password are enforced.
            var taiRtdItem = connectionSettings.GetItemByPath(
                TaiPanExtensions.TaiPanClientConnectionGroupName,
                TaiPanExtensions.TaiPanClientHost
            );
            if (taiRtdItem != null && taiRtdItem.Value != null)
                strHost = taiRtdItem.Value.ToString();

            if (string.IsNullOrEmpty(strHost))
                return ConnectionResult.CreateFail(loc._("Please type TaiPan RTD TCP/IP Adress to connect!"));

            taiRtdItem = connectionSettings.GetItemByPath(
                TaiPanExtensions.TaiPanClientConnectionGroupName,
                TaiPanExtensions.TaiPanClientPassword
            );
            // The stored value is cast to PasswordHolder; a null holder or null Password turns
            // strPassword into null, which the IsNullOrEmpty check further down rejects.
            if (taiRtdItem != null && taiRtdItem.Value != null)
                strPassword = ((PasswordHolder)taiRtdItem.Value)?.Password?.ToString();

            taiRtdItem = connectionSettings.GetItemByPath(
                TaiPanExtensions.TaiPanOptions,
                TaiPanExtensions.TaiPanSimulationMode
            );
            if (taiRtdItem != null && taiRtdItem.Value != null)
                bSimulationMode = (bool)taiRtdItem.Value;

            taiRtdItem = connectionSettings.GetItemByPath(
                TaiPanExtensions.TaiPanOptions,
                TaiPanExtensions.TaiPanNonFixedList
            );
            // This flag is stored on the instance before the password check, so it keeps the new
            // value even when Connect then fails.
            if (taiRtdItem != null && taiRtdItem.Value != null)
                _sendCyclePingPong = (bool)taiRtdItem.Value;

            if (string.IsNullOrEmpty(strPassword))
                return ConnectionResult.CreateFail(loc._("Please provide your TaiPan RTD password."));

            // A new client replaces any earlier one on every Connect call; only the host, password
            // and simulation flag are passed to it.
            _client = new TaiPanRtdClient(new TaiPanClientSettings(
                strHost,
                strPassword,
                bSimulationMode));

            string error;
            // Initialize honours the platform's cancellation token and reports its failure text
            // through error; on success the user info must be fetched here because later calls
            // read _userInfo without checking it.
            if (this._client.Initialize(connectRequestParameters.CancellationToken, out error))
            {
                _userInfo = this._client.GetUserInfo();

                return ConnectionResult.CreateSuccess("Connected to the TaiPan plugin");
            }

            // Falls back to a generic message when Initialize fails without setting error.
            return ConnectionResult.CreateFail(error ?? "An unknown error occurded.");
        }

        #region Callbacks
        /// <summary>
        /// Pushes a level 1 quote whose symbol id is SymbolNo.ToString(), the same key format as
        /// _symbols, so the platform can match it to the symbol it subscribed.
        /// </summary>
        private void CallBack_OnQuoteData(TPRSymbol symbol, TaiPanQuoteItem data)
        {
            PushMessage(new Quote
            (
                symbol.SymbolNo.ToString(),
                data.Bid,
                data.BidSize,
                data.Ask,
                data.AskSize,
                data.Time
            ));
        }

        /// <summary>
        /// Converts a trade update into a Last message, carrying price, size and time straight
        /// through and mapping the aggressor side.
        /// </summary>
        private void CallBack_OnTimeAndSalesData(TaiPanLastItem data)
        {
            var trade = new Last(data.SymbolId, data.Price, data.Size, data.Time);

            // Maps each TaiPan aggressor value onto the platform's flag with the same name; any
            // other value leaves the Last's default flag untouched.
            switch (data.Aggressor)
            {
                case TaiPanLastItemAggressor.Buy:
                    trade.AggressorFlag = AggressorFlag.Buy;
                    break;
                case TaiPanLastItemAggressor.Sell:
                    trade.AggressorFlag = AggressorFlag.Sell;
                    break;
                case TaiPanLastItemAggressor.NotSet:
                    trade.AggressorFlag = AggressorFlag.NotSet;
                    break;
                case TaiPanLastItemAggressor.None:
                    trade.AggressorFlag = AggressorFlag.None;
                    break;
            }

            PushMessage(trade);
        }

        /// <summary>
        /// Builds a day bar where each field is set only when the source value is present, so
        /// missing fields keep the DayBar defaults instead of being reported as zero.
        /// </summary>
        private void CallBack_OnIndicatorData(TaiPanDayBarItem message)
        {
            var dayBar = new DayBar(message.SymbolId, message.Time);

            if (message.Open.HasValue)
                dayBar.Open = (double)message.Open.Value;
            // The source Close value is delivered as the platform's PreviousClose, not as today's
            // close.
            if (message.Close.HasValue)
                dayBar.PreviousClose = (double)message.Close.Value;
            if (message.High.HasValue)
                dayBar.High = (double)message.High.Value;
            if (message.Low.HasValue)
                dayBar.Low = (double)message.Low.Value;
            if (message.Volume.HasValue)
                dayBar.Volume = (double)message.Volume.Value;
            if (message.Change.HasValue)
                dayBar.Change = message.Change.Value;
            if (message.ChangePercent.HasValue)
                dayBar.ChangePercentage = message.ChangePercent.Value;

            PushMessage(dayBar);
        }

        /// <summary>
        /// Converts a full order book snapshot into one DOMQuote, mapping every ask and bid through
        /// CreateLevel2Quote so each level gets a price-based id.
        /// </summary>
        private void CallBack_OnOrderBookData(TaiPanOrderBook data)
        {
            var domQuotesMessage = new DOMQuote(data.SymbolId, data.Time);

            foreach (var ask in data.Asks)
                domQuotesMessage.Asks.Add(CreateLevel2Quote(QuotePriceType.Ask, data.SymbolId, ask));
            foreach (var bid in data.Bids)
                domQuotesMessage.Bids.Add(CreateLevel2Quote(QuotePriceType.Bid, data.SymbolId, bid));
            PushMessage(domQuotesMessage);
        }

        /// <summary>
        /// Only raises the flag; the platform learns about the loss the next time it calls Ping.
        /// </summary>
        private void CallBack_OnDisconnected()
        {
            lock (_lockObject) _isConnectionError = true;
        }

        #endregion

        /// <summary>
        /// Attaches the data callbacks after Connect has created the client; the same method groups
        /// are detached in Disconnect, and because delegates built from the same instance method
        /// compare equal, the removal there matches these registrations.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            _client.Subscribe(CallBack_OnQuoteData);
            _client.Subscribe(CallBack_OnTimeAndSalesData);
            _client.Subscribe(CallBack_OnOrderBookData);
            _client.Subscribe(CallBack_OnIndicatorData);
            _client.OnDisconnected += CallBack_OnDisconnected;
        }

        /// <summary>
        /// The null check covers a Connect that failed before the client was created; otherwise
        /// callbacks are detached before Stop so no update is pushed during shutdown.
        /// </summary>
        public override void Disconnect()
        {
            if (_client != null)
            {
                _client.Unsubscribe(CallBack_OnQuoteData);
                _client.Unsubscribe(CallBack_OnTimeAndSalesData);
                _client.Unsubscribe(CallBack_OnOrderBookData);
                _client.Unsubscribe(CallBack_OnIndicatorData);
                _client.OnDisconnected -= CallBack_OnDisconnected;
                _client.Stop();
            }

            base.Disconnect();
        }

        /// <summary>
        /// Returns Disconnected once the disconnect callback has fired; otherwise reports OK with
        /// the ping time measured by the client, which also refreshes its connection status.
        /// </summary>
        public override PingResult Ping()
        {
            if (_isConnectionError)
            {
                Core.Instance.Loggers.Log("TaiPan Vendor - Connection error");
                return PingResult.Disconnected();
            }

            return new PingResult()
            {
                State = PingEnum.OK,
                PingTime = _client.UpdateConnectionStatusAndTimePing()
            };
        }

        /// <summary>
        /// Loads the full symbol list only when the non-fixed-list setting was ticked, querying the
        /// index and quote service types with exchange 0. Options are skipped and symbols already
        /// cached are not returned again, so a second call after the cache is filled returns an
        /// empty list.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            var symbols = new List<MessageSymbol>();
            var serviceTypes = new[]
            {
                TaiPanConstants.ServiceTypeIndices,
                TaiPanConstants.ServiceTypeQuote
            };

            if (_sendCyclePingPong)
            {
                foreach (var serviceType in serviceTypes)
                {
                    foreach (var item in _client.GetSymbols(serviceType, 0, token))
                    {
                        if (item.SecurityType.GetSymbolType() != SymbolType.Options)
                        {
                            if (!_symbols.ContainsKey(item.SymbolNo.ToString()))
                            {
                                // The currency asset is pushed before the symbol is returned so
                                // the platform already knows the QuotingCurrencyAssetID that
                                // CreateMessageSymbolFrom sets.
                                if (!_currenciesSent.Contains(item.Currency))
                                {
                                    _currenciesSent.Add(item.Currency);
                                    PushMessage(CreateAssetMessageFrom(item.Currency));
                                }

                                var symbol = CreateMessageSymbolFrom(item);
                                _symbols.Add(item.SymbolNo.ToString(), item);
                                symbols.Add(symbol);
                            }
                        }
                    }
                }
            }

            return symbols;
        }

        /// <summary>
        /// Rebuilds assets from the currencies pushed so far; called before any symbol lookup it
        /// returns an empty list.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var assets = new List<MessageAsset>();

            foreach (var asset in _currenciesSent)
                assets.Add(CreateAssetMessageFrom(asset));

            return assets;
        }

        /// <summary>
        /// Lists every exchange in the user info, using each exchange's numeric Id as text; that
        /// text is what SearchSymbols and GetFutureContracts parse back with long.TryParse.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            var list = new List<MessageExchange>();
            foreach (var info in _userInfo.Exchanges)
                list.Add(new MessageExchange()
                {
                    ExchangeName = info.Value.Name,
                    Id = info.Value.Id.ToString()
                });
            return list;
        }

        /// <summary>
        /// Searches exchange by exchange and returns only symbols not yet cached, so repeating the
        /// same search returns nothing new. A request naming as many exchanges as the user has is
        /// refused with a deal ticket; for example with 4 exchanges available, selecting all 4
        /// yields a refusal and an empty list, while selecting 3 runs the search.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var symbols = new List<MessageSymbolInfo>();

            if (requestParameters.ExchangeIds.Count == _userInfo.Exchanges.Count)
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(
                    TaiPanExtensions.DealTicketTitle,
                    TaiPanExtensions.DealTicketMessage));
                return symbols;
            }

            foreach (var id in requestParameters.ExchangeIds)
            {
                // Ids that are not numeric are skipped silently rather than failing the whole
                // search.
                if (long.TryParse(id, out var exchangeId))
                {
                    foreach (var item in _client.GetSymbols(
                                 requestParameters.FilterName,
                                 exchangeId,
                                 requestParameters.CancellationToken)
                            )
                    {
                        if (!_symbols.ContainsKey(item.SymbolNo.ToString()))
                        {
                            // The currency is pushed for every new item, including items the
                            // SecurityType check below then leaves out of the result.
                            if (!_currenciesSent.Contains(item.Currency))
                            {
                                _currenciesSent.Add(item.Currency);
                                PushMessage(CreateAssetMessageFrom(item.Currency));
                            }

                            // Items with SecurityType 2 are neither returned nor cached, so they
                            // are looked up again on every search.
                            if (item.SecurityType != 2)
                            {
                                var symbolInfo = CreateMessageSymbolInfoFrom(item);
                                _symbols.Add(item.SymbolNo.ToString(), item);
                                symbols.Add(symbolInfo);
                            }
                        }
                    }
                }
            }

            return symbols;
        }

        /// <summary>
        /// Expects Root in the form product@exchange as produced by
        /// GetProductSymbolName(TPRSymbol). The part before '@' is sent to the client, and each
        /// returned item is kept only if its own rebuilt root equals the request, e.g. Root
        /// ABC@Main queries ABC and keeps ABC.X1 on an exchange named Main but drops ABC.X1 listed
        /// elsewhere. Unlike search, already cached contracts are still returned.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(
            GetFutureContractsRequestParameters requestParameters)
        {
            var symbols = new List<MessageSymbolInfo>();

            // A non-numeric exchange id ends the request with an empty list.
            if (!long.TryParse(requestParameters.ExchangeId, out var exchangeId))
                return symbols;

            var data = _client.GetDerivatives(
                GetProductSymbolName(requestParameters.Root),
                exchangeId,
                requestParameters.CancellationToken);

            foreach (var item in data)
            {
                if (GetProductSymbolName(item) != requestParameters.Root)
                    continue;

                if (!_currenciesSent.Contains(item.Currency))
                {
                    _currenciesSent.Add(item.Currency);
                    PushMessage(CreateAssetMessageFrom(item.Currency));
                }

                var symbolInfo = CreateMessageSymbolInfoFrom(item);

                // Caches by the same id the returned info carries, so a later subscribe or history
                // call with that id finds the contract.
                if (!_symbols.ContainsKey(symbolInfo.Id))
                    _symbols.Add(symbolInfo.Id, item);

                symbols.Add(symbolInfo);
            }

            return symbols;
        }

        /// <summary>
        /// Resolves a single symbol id in three stages: an option reference in _productRefs, then
        /// the _symbols cache, then a direct client lookup whose first match is cached. Returns
        /// null when none of them yields a symbol.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            if (_productRefs.TryGetValue(requestParameters.SymbolId, out var productRefs))
            {
                // The option is described with its underlying's data but identified by the option
                // sequence number, and strike, expiry and underlier id come from the reference
                // rather than the TPRSymbol.
                var message = new MessageSymbol(CreateMessageSymbolFrom(productRefs.TPRSymbol,
                    productRefs.Reference.OptionsSequenceNo.ToString()))
                {
                    StrikePrice = (double)productRefs.Reference.StrikePrice,
                    ExpirationDate = productRefs.Reference.TerminationDate,
                    UnderlierId = productRefs.TPRSymbol.SymbolNo.ToString(),
                    SymbolType = SymbolType.Options
                };

                return message;
            }

            if (!_symbols.TryGetValue(requestParameters.SymbolId, out var symbol))
            {
                // Only the first match of the client lookup is used; it is cached under its own
                // SymbolNo text, which is expected to equal the requested id.
                symbol = this._client.GetSymbol(requestParameters.SymbolId).FirstOrDefault();

                if (symbol != null)
                    _symbols.Add(symbol.SymbolNo.ToString(), symbol);
            }

            if (symbol == null)
                return null;

            // Pushes the currency before returning so the symbol's quoting asset is known to the
            // platform.
            if (!_currenciesSent.Contains(symbol.Currency))
            {
                _currenciesSent.Add(symbol.Currency);
                PushMessage(CreateAssetMessageFrom(symbol.Currency));
            }

            return new MessageSymbol(CreateMessageSymbolFrom(symbol));
        }

        /// <summary>
        /// Serves history only for cached symbols; an unknown id or an aggregation other than tick
        /// or time returns an empty list. Tick timestamps from the client are converted to UTC and
        /// stored as DateTime ticks in TicksLeft.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            if (!_symbols.TryGetValue(requestParameters.SymbolId, out var symbol))
                return new List<IHistoryItem>();

            switch (requestParameters.Aggregation)
            {
                // Tick history supports the Last and BidAsk types; any other HistoryType falls
                // through both cases and returns the empty list.
                case HistoryAggregationTick hat:
                {
                    var history = new List<IHistoryItem>();

                    switch (hat.HistoryType)
                    {
                        case HistoryType.Last:
                        {
                            var data = _client.GetTicks(symbol, requestParameters.FromTime, requestParameters.ToTime, HistoryType.Last);

                            foreach (var item in data)
                            {
                                var historyItem = new HistoryItemLast
                                {
                                    Price = item.Quote,
                                    Volume = item.Volume,
                                    TicksLeft = item.Time.ConvertTimeToUTC().Ticks
                                };

                                history.Add(historyItem);
                            }

                            break;
                        }
                        case HistoryType.BidAsk:
                        {
                            var bid = _client.GetTicks(
                                symbol,
                                requestParameters.FromTime,
                                requestParameters.ToTime,
                                HistoryType.Ask);

                            // Both sides must be present because they are merged by index below;
                            // an empty first list ends the request with an empty result and a
                            // system log entry.
                            if (bid.Count == 0)
                            {
                                Core.Instance.Loggers.Log(
                                    "The loaded bid history is empty",
                                    LoggingLevel.System,
                                    TaiPanExtensions.VendorName);
                                return history;
                            }

                            var ask = _client.GetTicks(
                                symbol,
                                requestParameters.FromTime,
                                requestParameters.ToTime,
                                HistoryType.Bid);

                            if (ask.Count == 0)
                            {
                                Core.Instance.Loggers.Log(
                                    "The loaded ask history is empty",
                                    LoggingLevel.System,
                                    TaiPanExtensions.VendorName);
                                return history;
                            }

                            // Lists of different length cannot be paired by position, so the whole
                            // request returns empty rather than mixing ticks from different
                            // moments.
                            if (bid.Count != ask.Count)
                            {
                                Core.Instance.Loggers.Log(
                                    "The bid and ask array have different lengths",
                                    LoggingLevel.System,
                                    TaiPanExtensions.VendorName);
                                return history;
                            }

                            // Pairs the two lists position by position and takes the timestamp
                            // from the first list; for example 3 entries on each side produce 3
                            // HistoryItemTick rows.
                            for (var i = 0; i < bid.Count; i++)
                            {
                                var bidTick = bid[i];
                                var askTick = ask[i];

                                var historyItem = new HistoryItemTick
                                {
                                    Ask = bidTick.Quote,
                                    AskSize = bidTick.Volume,
                                    Bid = askTick.Quote,
                                    BidSize = askTick.Volume,
                                    TicksLeft = bidTick.Time.ConvertTimeToUTC().Ticks
                                };

                                history.Add(historyItem);
                            }

                            break;
                        }
                    }

                    return history;
                }
                // Time-based bars are delegated to the client with the aggregation object itself,
                // so the period and its unit come straight from the request.
                case HistoryAggregationTime hat:
                {
                    var history = new List<IHistoryItem>();

                    foreach (var item in _client.GetCandle(symbol, hat, requestParameters.FromTime,
                                 requestParameters.ToTime))
                    {
                        history.Add(new HistoryItemBar
                        {
                            Close = item.Close,
                            Open = item.Open,
                            High = item.High,
                            Low = item.Low,
                            TicksLeft = item.Time.ConvertTimeToUTC().Ticks,
                            Volume = item.Volume
                        });
                    }

                    return history;
                }
                default:
                    return new List<IHistoryItem>();
            }
        }

        /// <summary>
        /// Adds one rule on top of the base rules, setting the NonFixedListKey rule to false.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var rules = base.GetRules(token);

            rules.Add(new MessageRule
            {
                Name = TaiPanExtensions.NonFixedListKey,
                Value = false
            });

            return rules;
        }

        /// <summary>
        /// Always returns exactly one account built from the user info loaded in Connect.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            return new List<MessageAccount> { CreateAccountMessageFrom(_userInfo) };
        }

        /// <summary>
        /// Ids not in the _symbols cache are ignored silently, so subscribing before the symbol was
        /// looked up has no effect.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!_symbols.TryGetValue(parameters.SymbolId, out var symbol))
                return;

            _client.Subscribe(symbol, parameters.SubscribeType);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!_symbols.TryGetValue(parameters.SymbolId, out var symbol))
                return;

            _client.Unsubscribe(symbol, parameters.SubscribeType);
        }

        #region Private methods
        /// <summary>
        /// Uses the username as both account id and name and attaches e-mail, mobile and the two
        /// notification flags as additional info, ordered by sort indices 100 to 103.
        /// </summary>
        private MessageAccount CreateAccountMessageFrom(TPRUserInfo info)
        {
            var account = new MessageAccount
            {
                AccountId = info.Username,
                AccountName = info.Username,
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
            };

            account.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanAdditionalInfoEmail,
                NameKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoEmail),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoEmail),
                DataType = ComparingType.String,
                Value = info.EMail,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 100
            });
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanAdditionalInfoPhone,
                NameKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoPhone),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoPhone),
                DataType = ComparingType.String,
                Value = info.Mobile,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 101
            });
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanAdditionalInfoUseMail,
                NameKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoUseMail),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoUseMail),
                DataType = ComparingType.Bool,
                Value = info.UseEMail,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 102
            });
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanAdditionalInfoUseSMS,
                NameKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoUseSMS),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanAdditionalInfoUseSMS),
                DataType = ComparingType.Bool,
                Value = info.UseSMS,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 103
            });

            return account;
        }

        /// <summary>
        /// Lightweight search result form of a symbol; its Id is the SymbolNo text used as the
        /// _symbols key, and Root follows the product@exchange form that GetFutureContracts
        /// expects.
        /// </summary>
        private MessageSymbolInfo CreateMessageSymbolInfoFrom(TPRSymbol symbol)
        {
            return new MessageSymbolInfo(symbol.SymbolNo.ToString())
            {
                Name = symbol.SymbolString,
                Root = GetProductSymbolName(symbol),
                ExchangeId = symbol.Exchange.ToString(),
                SymbolType = symbol.SecurityType.GetSymbolType(),
                Description = symbol.Name,
                AvailableFutures = AvailableDerivatives.Enabled,
                AvailableOptions = AvailableDerivatives.Enabled
            };
        }

        /// <summary>
        /// Builds the full platform symbol; symbolId overrides the id only when non-empty, which
        /// GetNonFixedSymbol uses for options. The single variable tick is 10 raised to minus the
        /// decimal places found in the last trade quote, e.g. 2 places give 0.01 and 4 give 0.0001,
        /// paired with the symbol's TickValue.
        /// </summary>
        private MessageSymbol CreateMessageSymbolFrom(TPRSymbol symbol, string symbolId = null)
        {
            if (string.IsNullOrEmpty(symbolId))
                symbolId = symbol.SymbolNo.ToString();

            // Realtime change, ticks and volume calculations are switched off, so the platform
            // relies on the values delivered by the day-bar and trade callbacks instead of
            // deriving its own.
            var item = new MessageSymbol(symbolId)
            {
                Name = symbol.SymbolString,
                Root = GetProductSymbolName(symbol),
                Description = symbol.Name,
                QuotingType = SymbolQuotingType.Fixed,
                VariableTickList = new List<VariableTick>
                {
                    new VariableTick(1 * Math.Pow(10, -symbol.CalculateDecimalPlaces(symbol.LastTrade.Quote)),
                        symbol.TickValue)
                },
                QuotingCurrencyAssetID = symbol.Currency,
                HistoryType = HistoryType.Last,
                LotSize = 1,
                ExchangeId = symbol.Exchange.ToString(),
                ExpirationDate = symbol.TerminationDate,
                SymbolType = symbol.SecurityType.GetSymbolType(),
                QuoteDelay = TimeSpan.FromMinutes(symbol.PriceDelayInMinutes),
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = false,
                AvailableFutures = AvailableDerivatives.Enabled,
                AvailableOptions = AvailableDerivatives.Enabled
            };

            // Extra fields for the symbol info panel, all in one group and ordered by SortIndex;
            // codes that refer to reference tables are resolved to names through _userInfo.
            var additionalInfo = new List<AdditionalInfoItem>();

            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldAGMDate,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldAGMDate),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldAGMDate),
                DataType = ComparingType.DateTime,
                Value = symbol.AGMDate,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 100
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldBondBranch,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldBondBranch),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldBondBranch),
                DataType = ComparingType.Long,
                Value = symbol.BondBranch,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 105
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldBondInterestRate,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldBondInterestRate),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldBondInterestRate),
                DataType = ComparingType.Double,
                Value = symbol.BondInterestRate,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 110
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldBondMaturity,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldBondMaturity),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldBondMaturity),
                DataType = ComparingType.DateTime,
                Value = symbol.BondMatury,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 115
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldBonusLevel,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldBonusLevel),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldBonusLevel),
                DataType = ComparingType.Double,
                Value = symbol.BonusLevel,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 120
            });

            // Looks up the branch name by BondBranch; an unknown code shows an empty string
            // instead of failing.
            var isBranchAvailable = _userInfo.Branches.TryGetValue(symbol.BondBranch, out var branch);
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldBondBranchInfo,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldBondBranchInfo),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldBondBranchInfo),
                DataType = ComparingType.String,
                Value = isBranchAvailable ? branch.Name : string.Empty,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 125
            });

            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldCap,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldCap),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldCap),
                DataType = ComparingType.Double,
                Value = symbol.Cap,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 130
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldCashFlow,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldCashFlow),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldCashFlow),
                DataType = ComparingType.Double,
                Value = symbol.CashFlow,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 130
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldConversionRatio1,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldConversionRatio1),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldConversionRatio1),
                DataType = ComparingType.Double,
                Value = (double)symbol.ConversionRatio1,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 135
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldConversionRatio2,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldConversionRatio2),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldConversionRatio2),
                DataType = ComparingType.Double,
                Value = (double)symbol.ConversionRatio2,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 140
            });

            // Resolves the country code to its name, falling back to an empty string when the user
            // info has no entry.
            var available = _userInfo.Countries.TryGetValue(symbol.Country, out var country);
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldCountry,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldCountry),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldCountry),
                DataType = ComparingType.String,
                Value = available ? country.Name : string.Empty,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 145
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldDivident,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldDivident),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldDivident),
                DataType = ComparingType.Double,
                Value = symbol.Divident,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 150
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldEarning,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldEarning),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldEarning),
                DataType = ComparingType.Double,
                Value = symbol.Earning,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 155
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldEDV,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldEDV),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldEDV),
                DataType = ComparingType.String,
                Value = symbol.EDV,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 160
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldFundSegment,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldFundSegment),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldFundSegment),
                DataType = ComparingType.Long,
                Value = symbol.FundSegment,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 165
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldInsertDatum,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldInsertDatum),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldInsertDatum),
                DataType = ComparingType.DateTime,
                Value = symbol.InsertDatum,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 170
            });

            // The InterestSector code is looked up in the FondSegments table, and its name is
            // shown, empty when not found.
            var available1 = _userInfo.FondSegments.TryGetValue(symbol.InterestSector, out var fundSegment);
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldInterestSector,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldInterestSector),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldInterestSector),
                DataType = ComparingType.String,
                Value = available1 ? fundSegment.Name : string.Empty,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 175
            });

            // Resolves the investment company code to a name from the asset management companies
            // table, empty when unknown.
            var available2 =
                _userInfo.AssetManagementCompanies.TryGetValue(symbol.InvestmentCompany, out var company);
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldInvestmentCompany,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldInvestmentCompany),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldInvestmentCompany),
                DataType = ComparingType.String,
                Value = available2 ? company.Name : string.Empty,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 180
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldISIN,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldISIN),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldISIN),
                DataType = ComparingType.String,
                Value = symbol.ISIN,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 185
            });

            // Resolves the issuer short code to the issuer's name, empty when unknown.
            var available3 = _userInfo.Issuers.TryGetValue(symbol.IssuerShortCode, out var issuer);
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldIssuer,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldIssuer),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldIssuer),
                DataType = ComparingType.String,
                Value = available3 ? issuer.Name : string.Empty,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 190
            });

            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldKnockOutValue,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldKnockOutValue),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldKnockOutValue),
                DataType = ComparingType.Double,
                Value = symbol.KnockOutValue,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 195
            });

            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldLastTradingDay,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldLastTradingDay),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldLastTradingDay),
                DataType = ComparingType.DateTime,
                Value = symbol.LastTradingDay,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 200
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldMarketCap,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldMarketCap),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldMarketCap),
                DataType = ComparingType.Double,
                Value = symbol.MarketCap,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 205
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldSecurityLevel,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldSecurityLevel),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldSecurityLevel),
                DataType = ComparingType.Double,
                Value = symbol.SecurityLevel,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 210
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldSecurityLevelHitDate,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldSecurityLevelHitDate),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldSecurityLevelHitDate),
                DataType = ComparingType.DateTime,
                Value = symbol.SecurityLevelHitDate,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 215
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldSecurityLevelHitDate,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldSecurityLevelHitDate),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldSecurityLevelHitDate),
                DataType = ComparingType.DateTime,
                Value = symbol.SecurityLevelHitDate,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 215
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldStopPrice,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldStopPrice),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldStopPrice),
                DataType = ComparingType.Double,
                Value = (double)symbol.StopPrice,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 220
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldStopPriceAltertStatus,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldStopPriceAltertStatus),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldStopPriceAltertStatus),
                DataType = ComparingType.String,
                Value = symbol.StopPriceAlertStatus.ToString(),
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 225
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldSubscriptionPrice,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldSubscriptionPrice),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldSubscriptionPrice),
                DataType = ComparingType.Double,
                Value = symbol.SubscriptionPrice,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 230
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldTargetPrice,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldTargetPrice),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldTargetPrice),
                DataType = ComparingType.Double,
                Value = (double)symbol.TargetPrice,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 235
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldTargetPriceAlertStatus,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldTargetPriceAlertStatus),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldTargetPriceAlertStatus),
                DataType = ComparingType.String,
                Value = symbol.TargetPriceAlertStatus.ToString(),
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 240
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldTrmEndTrading,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldTrmEndTrading),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldTrmEndTrading),
                DataType = ComparingType.DateTime,
                Value = symbol.EndTrading,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 245
            });
            // The underlying security type code is turned into text by MapTPRSymbolType before
            // display.
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldUnderlyingSecurityType,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldUnderlyingSecurityType),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldUnderlyingSecurityType),
                DataType = ComparingType.String,
                Value = symbol.UnderlyingSecurityType.MapTPRSymbolType(),
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 250
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldUnderlyingWPK,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldUnderlyingWPK),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldUnderlyingWPK),
                DataType = ComparingType.String,
                Value = symbol.UnderlyingWPK,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 255
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldUnderlyingSymbolNo,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldUnderlyingSymbolNo),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldUnderlyingSymbolNo),
                DataType = ComparingType.String,
                Value = symbol.UnderlyingSymbolNo.ToString(),
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 260
            });
            // UPC is cast to int to match the Int data type declared for this field.
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldUPC,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldUPC),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldUPC),
                DataType = ComparingType.Int,
                Value = (int)symbol.UPC,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 265
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldWarrentType,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldWarrentType),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldWarrentType),
                DataType = ComparingType.String,
                Value = symbol.WarrentType.ToString(),
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 270
            });
            additionalInfo.Add(new AdditionalInfoItem
            {
                Id = TaiPanExtensions.TaiPanFieldWKN,
                NameKey = loc.key(TaiPanExtensions.TaiPanFieldWKN),
                ToolTipKey = loc.key(TaiPanExtensions.TaiPanFieldWKN),
                DataType = ComparingType.String,
                Value = symbol.WKN,
                Hidden = false,
                GroupInfo = TaiPanExtensions.TaiPanAdditionalInfoGroup,
                SortIndex = 275
            });

            // The list is attached only after every field is added, so the returned symbol always
            // carries the complete set.
            item.SymbolAdditionalInfo = additionalInfo;
            return item;
        }

        /// <summary>
        /// Describes a currency by its code, used as both id and name, with a fixed minimum change
        /// of 0.01 for every currency.
        /// </summary>
        private MessageAsset CreateAssetMessageFrom(string asset)
        {
            return new MessageAsset
            {
                Id = asset,
                Name = asset,
                MinimumChange = 0.01
            };
        }

        /// <summary>
        /// Builds a book level whose id joins symbol id, side tag and price with the
        /// TaiPanUnderScore separator, so a later update at the same side and price gets the same
        /// id and replaces that level. A volume of 0 marks the level Closed, e.g. an ask at 101.5
        /// with volume 0 removes that ask level.
        /// </summary>
        private Level2Quote CreateLevel2Quote(QuotePriceType type, string symbolId, TaiPanOrderBookItem item)
        {
            var idBuilder = new StringBuilder()
                .Append(symbolId).Append(TaiPanExtensions.TaiPanUnderScore)
                .Append(type == QuotePriceType.Ask ? TaiPanExtensions.TaiPanAsk : TaiPanExtensions.TaiPanBid)
                .Append(TaiPanExtensions.TaiPanUnderScore).Append(item.Price);

            var level2Quote = new Level2Quote(type, symbolId, idBuilder.ToString(), item.Price, item.Volume,
                item.Time)
            {
                Closed = item.Volume == 0
            };

            return level2Quote;
        }

        /// <summary>
        /// Returns an empty string for an exchange id missing from the user info.
        /// </summary>
        private string GetExchangeName(int id)
        {
            var name = string.Empty;
            if (_userInfo.Exchanges.TryGetValue(id, out var exchange)) name = exchange.Name;
            return name;
        }

        /// <summary>
        /// Product root: the text before the first '.' in SymbolString, then '@' and the exchange
        /// name, e.g. ABC.DE on an exchange named Main gives ABC@Main, and an unknown exchange
        /// gives ABC@. The SymbolString must contain a '.', since IndexOf returns -1 otherwise and
        /// Substring throws ArgumentOutOfRangeException.
        /// </summary>
        private string GetProductSymbolName(TPRSymbol symbol)
        {
            var dotIndex = symbol.SymbolString.IndexOf('.');
            return symbol.SymbolString.Substring(0, dotIndex) + "@" + GetExchangeName(symbol.Exchange);
        }

        /// <summary>
        /// Reverse of the method above: returns the text before the first '@', e.g. ABC@Main gives
        /// ABC. The input must contain '@', otherwise Substring receives -1 and throws.
        /// </summary>
        private string GetProductSymbolName(string symbol)
        {
            var atIndex = symbol.IndexOf('@');
            return symbol.Substring(0, atIndex);
        }
        #endregion
    }
}
