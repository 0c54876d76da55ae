/*
 * Connects the platform to an IQFeed service and routes its messages. Request methods in the other
 * parts of this class register a ResponseWaiter under a fresh id from requestCount, submit a
 * request through parcer and wait. OnMessage, installed as parcer's handler in Connect, appends
 * reply rows to the waiter with the matching RequestId and marks it finished when a finish or
 * error response arrives. Streaming quotes, level 2 updates and news headlines are pushed straight
 * out, filtered by the per-symbol flags in symbolSubscriptions. The latest worker status, also
 * captured by OnMessage, decides whether Connect succeeds and what Ping reports.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using IQFeedVendor.DerivativeInfoParcer;
using IQFeedVendor.IQFeedApi;

namespace IQFeedVendor
{
    public sealed partial class IQFeedVendor : Vendor
    {
        private const string CONNECTION_DEFAULT_GROUP = "IQFeed";
        private const string CONNECTION_ADDITIONAL_INFO_GROUP = "#10.General";
        private const string CONNECTION_TRADES_GROUP = "#20.Trading info";
        private const string CONNECTION_TRADES_GLOBAl = "USD";
        /// <summary>
        /// Item inside CONNECTION_TRADES_GROUP, read in Connect to choose price-aggregated or
        /// per-order level 2 watches.
        /// </summary>
        private const string SETTING_ITEM_LEVEL2_AGGREGATED = "Use aggregated level2";
        /// <summary>
        /// Name of the symbols list setting added to the news provider settings and read back when
        /// news request parameters are parsed.
        /// </summary>
        private const string SETTING_ITEM_SYMBOLS_LIST = "SettingItemSymbolsList";

        /// <summary>
        /// Describes the connection screen: a login group with user and password, and a trading
        /// group whose level 2 aggregation checkbox defaults to on. Connect reads these back by the
        /// same group and item names, so renaming one side breaks the other.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
            {
                VendorName = "IQFeed",
                    GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(IQFeedVendor).Assembly, "IQFeed", "IQFeed", "https://media.example/2019/03/qchart_view.png", null, false, ConnectionState.Disconnected, null) }, GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemGroup(CONNECTION_DEFAULT_GROUP, new List<SettingItem>
                        {
                            new SettingItemString(Vendor.LOGIN_PARAMETER_USER, string.Empty),
                            new SettingItemPassword(Vendor.LOGIN_PARAMETER_PASSWORD, new PasswordHolder("Password", true, "Password"))
                        }),
                    new SettingItemGroup(CONNECTION_TRADES_GROUP, new List<SettingItem>
                        {
                            new SettingItemBoolean(SETTING_ITEM_LEVEL2_AGGREGATED, true)
                        })
                }
            };
        }

        /// <summary>
        /// Connection to the service; every request is submitted here and every reply comes back
        /// through OnMessage.
        /// </summary>
        private readonly IQFeedConnection parcer;
        /// <summary>
        /// Pending requests by id. An entry is added before its request is submitted and removed by
        /// OnMessage when the finish or error response for that id arrives. Data rows for an id no
        /// longer present are dropped.
        /// </summary>
        private readonly ConcurrentDictionary<long, ResponseWaiterBase> responseWaiters;
        /// <summary>
        /// Last issued request id, advanced with Interlocked.Increment so concurrent requests get
        /// distinct ids starting at 1.
        /// </summary>
        private long requestCount;
        /// <summary>
        /// Symbol details by symbol string, filled from every search reply and read by
        /// GetSymbolDetailsCached, GetOptionSeries and GetStrikes.
        /// </summary>
        private readonly ConcurrentDictionary<string, SymbolDetailsMessage> symbolsDetailsCache;
        /// <summary>
        /// Contracts of each option series keyed by the underlier name and expiration joined with
        /// '_'. GetOptionSeries writes it and GetStrikes reads it.
        /// </summary>
        private readonly ConcurrentDictionary<string, List<OptionInformation>> optionSeriesCache;
        /// <summary>
        /// Latest fundamental data per symbol, written by OnMessage. A null value marks a symbol
        /// the service reported as not found.
        /// </summary>
        private readonly ConcurrentDictionary<string, SymbolInfoMessage> updatedFundamentalData;
        /// <summary>
        /// Service type ids whose names map to a platform SymbolType; GetSymbolDetailsCached uses
        /// them as its default search filter.
        /// </summary>
        private readonly HashSet<int> usedSymbolTypes;
        /// <summary>
        /// Every type id loaded by GetSymbolTypes, mapped or not, to its service name. Mapping code
        /// indexes it directly, so a type id not loaded there throws KeyNotFoundException.
        /// </summary>
        private readonly ConcurrentDictionary<int, string> symbolTypesByIds;
        /// <summary>
        /// Platform type to the service type ids that map to it, used to turn requested platform
        /// types into a search filter.
        /// </summary>
        private readonly ConcurrentDictionary<SymbolType, HashSet<int>> symbolTypesBySymbolType;
        /// <summary>
        /// Per-symbol subscription flags and the last bid and ask seen. SubscribeSymbol,
        /// UnSubscribeSymbol and the quote branch of OnMessage all share it. An entry is created on
        /// first subscribe and is not removed.
        /// </summary>
        private readonly Dictionary<string, SubscribeInfo> symbolSubscriptions;
        /// <summary>
        /// Symbols named by configuration messages from the service. For these, level 1 changes are
        /// also pushed as a one-level order book while level 2 is subscribed.
        /// </summary>
        private readonly HashSet<string> workerUpdateSubscriptions;
        /// <summary>
        /// Active news subscriptions by subscribe id. The first one added starts the news stream,
        /// and removing the last one stops it.
        /// </summary>
        private readonly ConcurrentDictionary<string, NewsSubscription> newsSubscriptions;
        /// <summary>
        /// Most recent worker status, replaced by each status message and null until the first one
        /// arrives.
        /// </summary>
        private DesktopWorkerStatusMessage workerStatusMessage;
        /// <summary>
        /// Time the last refusal deal ticket was pushed, so that at most one is sent every three
        /// seconds.
        /// </summary>
        private DateTime latestDealTicketMessage;
        /// <summary>
        /// Created on a successful Connect and disposed in Disconnect; Ping uses it for the ICMP
        /// round trip.
        /// </summary>
        private Ping pinger;
        /// <summary>
        /// Chooses price-level watches when true and per-order watches when false; GetRules also
        /// reports it.
        /// </summary>
        private bool includeAggregatedLevel2;

        public IQFeedVendor()
        {
            parcer = new IQFeedConnection();
            responseWaiters = new ConcurrentDictionary<long, ResponseWaiterBase>();
            usedSymbolTypes = new HashSet<int>();
            symbolTypesByIds = new ConcurrentDictionary<int, string>();
            symbolTypesBySymbolType = new ConcurrentDictionary<SymbolType, HashSet<int>>();
            updatedFundamentalData = new ConcurrentDictionary<string, SymbolInfoMessage>();
            symbolsDetailsCache = new ConcurrentDictionary<string, SymbolDetailsMessage>();
            optionSeriesCache = new ConcurrentDictionary<string, List<OptionInformation>>();
            workerUpdateSubscriptions = new HashSet<string>();
            symbolSubscriptions = new Dictionary<string, SubscribeInfo>();
            newsSubscriptions = new ConcurrentDictionary<string, NewsSubscription>();
        }

        /// <summary>
        /// Only USD is offered here; other currencies are pushed as assets later, when symbols are
        /// mapped.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return new List<MessageAsset>
            {
                new MessageAsset { Name = "USD", Id = "USD", MinimumChange = 0.01 }
            };
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
            {
                new MessageRule { Name = "Allow Short Sell", Value = false },
                new MessageRule { Name = "Allow Trailing Stop", Value = true },
                new MessageRule { Name = "Dealer margin index", Value = 32 },
                new MessageRule { Name = "Use Aggregated Level2", Value = includeAggregatedLevel2 }
            };
        }

        /// <summary>
        /// Market, limit and stop orders, each with immediate-or-cancel as the only time in force.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var allowedOrderTypes = new List<OrderType>();

            allowedOrderTypes.Add(new MarketOrderType(TimeInForce.IOC));
            allowedOrderTypes.Add(new LimitOrderType(TimeInForce.IOC));
            allowedOrderTypes.Add(new StopOrderType(TimeInForce.IOC));

            return allowedOrderTypes;
        }

        /// <summary>
        /// Validates the settings, connects, then requires that a worker status with a recent
        /// enough protocol version has arrived. The handler is added first so that the status
        /// message sent while parcer.Connect runs reaches OnMessage and sets workerStatusMessage.
        /// Without the handler, the version check below would have no status to read.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            CheckLicenceMultiAssetVendor();

            parcer.AddMessageHandler(OnMessage);

            var connectionResult = new ConnectionResult();
            // Fails fast when no network interface is up, before any credentials are read.
            if (!NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._("Check internet connection"), null);

            var user = string.Empty;
            var password = string.Empty;
            var settingsHolder = new SettingsHolder(connectRequestParameters.ConnectionSettings);
            // User and password are nested one level down, inside the CONNECTION_DEFAULT_GROUP
            // item's list.
            var settingsHolderLogin = new SettingsHolder(settingsHolder[CONNECTION_DEFAULT_GROUP]?.Value as IList<SettingItem>);

            if (settingsHolderLogin.TryGetValue(LOGIN_PARAMETER_USER, out var itemUser))
                user = itemUser.Value.ToString();
                
            if (string.IsNullOrEmpty(user))
                return ConnectionResult.CreateFail(loc._("Login text is empty!"), null);

            if (settingsHolderLogin.TryGetValue(LOGIN_PARAMETER_PASSWORD, out var pass))
                password = (pass.Value as PasswordHolder)?.Password;

            if (string.IsNullOrEmpty(password))
                return ConnectionResult.CreateFail(loc._("Password is empty!"), null);

            var additionalSetting = connectRequestParameters.ConnectionSettings
                .GetItemByPath(CONNECTION_TRADES_GROUP, SETTING_ITEM_LEVEL2_AGGREGATED);
            // A missing setting counts as enabled, matching the default declared in
            // GetVendorMetaData.
            includeAggregatedLevel2 = additionalSetting == null || (bool)additionalSetting.Value;
            parcer.Connect(user, password, connectRequestParameters.CancellationToken);
            // Cancellation requested while connecting surfaces here as OperationCanceledException
            // rather than as a failed result.
            connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();

            // The minimum version is the protocol of the client configuration. A status that never
            // arrived counts as too old.
            var minimalAvailableServiceVersion = new IQ_Config().Protocol;
            var serviceVersion = workerStatusMessage?.Version;
            if (serviceVersion == null || serviceVersion < minimalAvailableServiceVersion)
                return ConnectionResult.CreateFail(
                    $"Plugin min required service version is {minimalAvailableServiceVersion}. Please download and install the latest IQFeed version.", null);

            connectionResult.State = ConnectionState.Connected;
            // A fresh pinger per connection, since Disconnect disposes the previous one.
            pinger = new Ping();
            return connectionResult;
        }

        /// <summary>
        /// The handler is removed first, so OnMessage gets no messages after the platform is told
        /// it is disconnected. The service disconnect runs on a background task, so this call does
        /// not wait for it.
        /// </summary>
        public override void Disconnect()
        {
            pinger?.Dispose();
            parcer.RemoveMessageHandler(OnMessage);
            Task.Factory.StartNew(parcer.Disconnect);
            base.Disconnect();
        }

        /// <summary>
        /// Returns null until a worker status has arrived. While parcer is connected, the state
        /// follows the service's network status text. A connected state then gets a round-trip time
        /// from an ICMP ping to the reported host with a one-second timeout, or, when no host is
        /// reported, the status DownloadTime in seconds. A failed ping leaves PingTime unset.
        /// </summary>
        public override PingResult Ping()
        {
            if (workerStatusMessage == null)
                return null;

            var pingResult = new PingResult();
            if (parcer.Connected)
            {
                pingResult.State = PingEnum.Connected;

                if (workerStatusMessage != null)
                {
                    pingResult.State = workerStatusMessage.NetworkStatus == "Connected" ? PingEnum.Connected : PingEnum.Disconnected;
                    if (pingResult.State == PingEnum.Connected)
                    {
                        PingReply reply = null;
                        if (!string.IsNullOrEmpty(workerStatusMessage.Host))
                        {
                            try
                            {
                                var options = new PingOptions { DontFragment = true };
                                var data = "Ping";
                                var buffer = System.Text.Encoding.ASCII.GetBytes(data);
                                var timeout = 1000;

                                reply = pinger.Send(workerStatusMessage.Host, timeout, buffer, options);
                                if (reply.Status == IPStatus.Success)
                                {
                                    pingResult.PingTime = TimeSpan.FromMilliseconds(reply.RoundtripTime);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Ping errors, such as an unresolvable host, are logged and do not
                                // change the reported state.
                                Core.Instance.Loggers.Log(ex);
                            }
                        }
                        else if (workerStatusMessage.DownloadTime != null)
                        {
                            pingResult.PingTime = TimeSpan.FromSeconds(workerStatusMessage.DownloadTime.Value);
                        }
                    }
                }
            }
            else
            {
                pingResult.State = PingEnum.Disconnected;
            }

            return pingResult;
        }

        /// <summary>
        /// Level 1 and trades share one service watch, sent only when the symbol had neither flag
        /// before. Level 2 uses its own watch. Repeating a subscription whose flag is already set
        /// does nothing.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var symbol = parameters.SymbolId;

            // First use of a symbol creates its entry with no flags; the entry also holds the last
            // bid and ask that OnMessage combines into quotes.
            if (!symbolSubscriptions.ContainsKey(symbol))
                symbolSubscriptions[symbol] = new SubscribeInfo { SubscibeLevel = SubscibeType.None };

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    {
                        if (!symbolSubscriptions[symbol].SubscibeLevel.HasFlag(SubscibeType.Level1))
                        {
                            // The flag is set before the watch goes out: the service answers it with the
                            // symbol's current values at once, which are dropped while the flag is unset.
                            var watched = IsSubscribedSymbol(symbol);
                            symbolSubscriptions[symbol].SubscibeLevel |= SubscibeType.Level1;

                            if (!watched)
                                parcer.Submit(new UpdateSymbolMessage { Symbol = symbol });
                        }

                        break;
                    }
                case SubscribeQuoteType.Level2:
                    {
                        if (!symbolSubscriptions[symbol].SubscibeLevel.HasFlag(SubscibeType.Level2))
                        {
                            // The watch is aggregated by price or per order, as chosen by the
                            // connection setting read in Connect.
                            var message = includeAggregatedLevel2 ? new Level2PriceWatchMessage() as SymbolRequestMessage : new Level2OrderWatchMessage();
                            message.Symbol = symbol;
                            parcer.Submit(message);

                            symbolSubscriptions[symbol].SubscibeLevel |= SubscibeType.Level2;
                        }
                        break;
                    }
                case SubscribeQuoteType.Last:
                    {
                        if (!symbolSubscriptions[symbol].SubscibeLevel.HasFlag(SubscibeType.Trades))
                        {
                            // The flag is set before the watch goes out: the service answers it with the
                            // symbol's current values at once, which are dropped while the flag is unset.
                            var watched = IsSubscribedSymbol(symbol);
                            symbolSubscriptions[symbol].SubscibeLevel |= SubscibeType.Trades;

                            if (!watched)
                                parcer.Submit(new UpdateSymbolMessage { Symbol = symbol });
                        }

                        break;
                    }
            }
        }

        /// <summary>
        /// Mirrors SubscribeSymbol. Clearing level 1 or trades sends an unwatch only when the other
        /// of the two is also clear, while level 2 is unwatched at once. For example, with both
        /// Level1 and Trades set, removing Quote keeps the watch and removing Last afterwards sends
        /// UnSubscribeMessage. Unknown symbols and flags not set are ignored, and the entry stays
        /// with its flags cleared.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var symbol = parameters.SymbolId;

            if (!symbolSubscriptions.ContainsKey(symbol))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    {
                        if (symbolSubscriptions[symbol].SubscibeLevel.HasFlag(SubscibeType.Level1))
                        {
                            symbolSubscriptions[symbol].SubscibeLevel &= ~SubscibeType.Level1;

                            if (!IsSubscribedSymbol(symbol))
                                parcer.Submit(new UnSubscribeMessage { Symbol = symbol });
                        }
                    }
                    break;
                case SubscribeQuoteType.Level2:
                    {
                        if (symbolSubscriptions[symbol].SubscibeLevel.HasFlag(SubscibeType.Level2))
                        {
                            var message = includeAggregatedLevel2 ? new Level2PriceUnwatchMessage() as SymbolRequestMessage : new Level2OrderUnwatchMessage();
                            message.Symbol = symbol;
                            parcer.Submit(message);

                            symbolSubscriptions[symbol].SubscibeLevel &= ~SubscibeType.Level2;
                        }
                    }
                    break;
                case SubscribeQuoteType.Last:
                    {
                        if (symbolSubscriptions[symbol].SubscibeLevel.HasFlag(SubscibeType.Trades))
                        {
                            symbolSubscriptions[symbol].SubscibeLevel &= ~SubscibeType.Trades;

                            if (!IsSubscribedSymbol(symbol))
                                parcer.Submit(new UnSubscribeMessage { Symbol = symbol });
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// True while level 1 or trades is flagged, that is, while the shared watch should be
        /// active. Unknown symbols count as not watched.
        /// </summary>
        private bool IsSubscribedSymbol(string symbol)
        {
            if (!symbolSubscriptions.TryGetValue(symbol, out var symbolInfo))
                return false;

            return symbolInfo.SubscibeLevel.HasFlag(SubscibeType.Level1) || symbolInfo.SubscibeLevel.HasFlag(SubscibeType.Trades);
        }

        /// <summary>
        /// Runs for every message parcer delivers. Request replies are matched to waiters by
        /// RequestId, and rows whose id has no waiter, or whose waiter expects another list type,
        /// are dropped. Streaming messages are turned into platform messages and pushed.
        /// </summary>
        private void OnMessage(BaseClientLibraryMessage message)
        {
            switch (message)
            {
                case IngoingResponseMessage ingoingResponseMessage:
                    {
                        // The error text is logged and the request is marked finished with
                        // whatever rows it has already collected.
                        Core.Instance.Loggers.Log(ingoingResponseMessage.ErrorMessage, LoggingLevel.Error);

                        if (responseWaiters.TryRemove(ingoingResponseMessage.RequestId, out var ingoing))
                            ingoing.isFinish = true;

                        break;
                    }
                case FinishResponseMessage finishResponseMessage:
                    {
                        // Removing the waiter means any later rows for this id are ignored.
                        if (responseWaiters.TryRemove(finishResponseMessage.RequestId, out var res))
                            res.isFinish = true;

                        break;
                    }
                case ExchangeListMessage exchangeList:
                    {
                        if (responseWaiters.TryGetValue(exchangeList.RequestId, out var res) && res is ResponseWaiter<List<ExchangeListMessage>> exchangeListWaiter)
                            exchangeListWaiter.Response.Add(exchangeList);

                        break;
                    }
                case SymbolTypeMessage symbolTypeMessage:
                    {
                        if (responseWaiters.TryGetValue(symbolTypeMessage.RequestId, out var res) && res is ResponseWaiter<List<SymbolTypeMessage>> responseWaiter)
                            responseWaiter.Response.Add(symbolTypeMessage);

                        break;
                    }
                case HistoryIntervalBarMessage historyIntervalBarMessage:
                    {
                        if (responseWaiters.TryGetValue(historyIntervalBarMessage.RequestId, out var res) && res is ResponseWaiter<List<HistoryIntervalBarMessage>> responseWaiter)
                            responseWaiter.Response.Add(historyIntervalBarMessage);
                        break;
                    }
                case HistoryListLastTickMessage historyListLastTickMessage:
                    {
                        if (responseWaiters.TryGetValue(historyListLastTickMessage.RequestId, out var res) && res is ResponseWaiter<List<HistoryListLastTickMessage>> responseWaiter)
                            responseWaiter.Response.Add(historyListLastTickMessage);
                        break;
                    }
                case HistoryListMessage historyListTickMessage:
                    {
                        if (responseWaiters.TryGetValue(historyListTickMessage.RequestId, out var res) && res is ResponseWaiter<List<HistoryListMessage>> responseWaiter)
                            responseWaiter.Response.Add(historyListTickMessage);
                        break;
                    }
                case QuoteMessage quote:
                    {
                        // Each letter in UpdatedFields gates one action below, so an update with
                        // none is ignored.
                        if (string.IsNullOrEmpty(quote.UpdatedFields))
                            return;

                        // Only symbols subscribed through SubscribeSymbol are processed.
                        if (!symbolSubscriptions.TryGetValue(quote.Symbol, out var symbolInfo))
                            return;

                        var pushQuote = false;
                        // 'a' and 'b' refresh the cached ask and bid, but only while level 1 is
                        // flagged. This is why SubscribeSymbol sets the flag before the watch goes
                        // out.
                        if (quote.UpdatedFields.Contains('a') && symbolInfo.SubscibeLevel.HasFlag(SubscibeType.Level1)) 
                            pushQuote |= UpdateAsk(quote, symbolInfo);

                        if (quote.UpdatedFields.Contains('b') && symbolInfo.SubscibeLevel.HasFlag(SubscibeType.Level1))
                            pushQuote |= UpdateBid(quote, symbolInfo);

                        // 'C' or 'O' produce a last trade, pushed only while trades are flagged.
                        if (quote.UpdatedFields.Contains('C') || quote.UpdatedFields.Contains('O'))
                        {
                            if (symbolInfo.SubscibeLevel.HasFlag(SubscibeType.Trades))
                                PushLast(quote);
                        }

                        // Day bars are pushed for every subscribed symbol except those ending in
                        // '-L2'.
                        if (!IsUpdateSymbol(quote.Symbol))
                            PushDayBar(quote);

                        if (pushQuote)
                        {
                            // Combines both cached sides, so an update to one side reuses the
                            // other side's last value, and a side never seen is NaN. For example,
                            // a bid of 10.4 x 100 cached earlier plus an update with ask 10.5 x
                            // 200 gives the quote 10.4/100 and 10.5/200.
                            var liteQuote = new Quote(quote.Symbol, symbolInfo.LastBid ?? double.NaN, symbolInfo.LastBidSize ?? double.NaN, symbolInfo.LastAsk ?? double.NaN, symbolInfo.LastAskSize ?? double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow);
                            PushMessage(liteQuote);

                            // For configured symbols with level 2 subscribed, the same top of book
                            // is also pushed as a one-level book. Its single bid and single ask
                            // share the id 'Level1'.
                            if (workerUpdateSubscriptions.Contains(quote.Symbol))
                                if (symbolInfo.SubscibeLevel.HasFlag(SubscibeType.Level2))
                                {
                                    var id = "Level1";
                                    var bidAndAsksBoard = new DOMQuote(quote.Symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
                                    {
                                        Asks = new List<Level2Quote> {
                                            new(QuotePriceType.Ask, quote.Symbol, id, symbolInfo.LastAsk ?? double.NaN, symbolInfo.LastAskSize ?? double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow)
                                        },
                                        Bids = new List<Level2Quote>
                                        {
                                            new(QuotePriceType.Bid, quote.Symbol, id, symbolInfo.LastBid ?? double.NaN, symbolInfo.LastBidSize ?? double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow)
                                        }
                                    };
                                    PushMessage(bidAndAsksBoard);
                                }
                        }

                        break;
                    }
                case SymbolInfoMessage symbolInfoMessage:
                    {
                        // Stored for GetFundamentalData, which polls this dictionary; a later
                        // message for the same symbol replaces the earlier one.
                        updatedFundamentalData[symbolInfoMessage.Symbol] = symbolInfoMessage;

                        break;
                    }
                case TradeMessage tradeFullMessage:
                    {
                        // Trades are not supported, so the user gets a refusal ticket instead. It
                        // is limited to one per three seconds so that a burst of trades does not
                        // flood the platform.
                        var time = Core.Instance.TimeUtils.DateTimeUtcNow;

                        if ((time - latestDealTicketMessage) < TimeSpan.FromSeconds(3))
                            break;
                        latestDealTicketMessage = time;

                        var refuseMessage = MessageDealTicket.CreateRefuseDealTicket("Trade executed at " + tradeFullMessage.Market + " is not supported yet.");
                        PushMessage(refuseMessage);
                        break;
                    }
                case UpdatePriceLevelMessage updatePriceMessage:
                    {
                        // Date and time arrive split. Their sum is converted by
                        // ParseStockDateTime, and .Value throws if either part is missing.
                        var date = ((DateTime?)(updatePriceMessage.Date.Value + updatePriceMessage.Time.Value)).ParseStockDateTime().Value;
                        var quotePriceType = updatePriceMessage.Side == "Bid" ? QuotePriceType.Ask : QuotePriceType.Bid;
                        // Level 2 symbols may carry the '-L2' suffix, which is stripped so the
                        // level attaches to the base symbol.
                        var normalSymbol = GetNormalSymbol(updatePriceMessage.Symbol);
                        // The order id is the level id, so later updates and deletes for the same
                        // order replace or close this entry.
                        var l2 = new Level2Quote(quotePriceType, normalSymbol, updatePriceMessage.OrderId.ToString(), updatePriceMessage.Price, (double)updatePriceMessage.Size, date) { Broker = updatePriceMessage.Market };

                        PushMessage(l2);

                        break;
                    }
                case DeletePriceLevelMessage deletePriceLevelMessage:
                    {
                        var date = ((DateTime?)(deletePriceLevelMessage.Date.Value + deletePriceLevelMessage.Time.Value)).ParseStockDateTime().Value;
                        var quotePriceType = deletePriceLevelMessage.Side == "Bid" ? QuotePriceType.Ask : QuotePriceType.Bid;
                        var normalSymbol = GetNormalSymbol(deletePriceLevelMessage.Symbol);
                        // Closed, with NaN price and size, removes the level with this order id.
                        var deletingL2 = new Level2Quote(quotePriceType, normalSymbol, deletePriceLevelMessage.OrderId.ToString(), double.NaN, double.NaN, date) { Closed = true };

                        PushMessage(deletingL2);

                        break;
                    }
                case VanishPriceLevelMessage vanishPriceLevelMessage:
                    {
                        var date = ((DateTime?)(vanishPriceLevelMessage.Date.Value + vanishPriceLevelMessage.Time.Value)).ParseStockDateTime().Value;
                        var quotePriceType = vanishPriceLevelMessage.Side == "Bid" ? QuotePriceType.Ask : QuotePriceType.Bid;
                        var normalSymbol = GetNormalSymbol(vanishPriceLevelMessage.Symbol);
                        // Vanish levels use their price as id, so each price holds one level whose
                        // size is replaced by later updates at that price.
                        var vanishingL2 = new Level2Quote(quotePriceType, normalSymbol, vanishPriceLevelMessage.Price.ToString(), vanishPriceLevelMessage.Price, (double)vanishPriceLevelMessage.Size, date);

                        PushMessage(vanishingL2);

                        break;
                    }
                case RefreshVanishMessage refreshVanishMessage:
                    {
                        var date = ((DateTime?)(refreshVanishMessage.Date.Value + refreshVanishMessage.Time.Value)).ParseStockDateTime().Value;
                        var quotePriceType = refreshVanishMessage.Side == "Bid" ? QuotePriceType.Ask : QuotePriceType.Bid;
                        var normalSymbol = GetNormalSymbol(refreshVanishMessage.Symbol);
                        // Closing by the price id removes the level created at that price by a
                        // vanish message.
                        var vanishingL2 = new Level2Quote(quotePriceType, normalSymbol, refreshVanishMessage.Price.ToString(), refreshVanishMessage.Price, double.NaN, date) { Closed = true };

                        PushMessage(vanishingL2);

                        break;
                    }
                case DesktopWorkerStatusMessage desktopWorkerStatus:
                    {
                        // Read by Connect for the version check and by Ping for network state and
                        // host.
                        workerStatusMessage = desktopWorkerStatus;

                        break;
                    }
                case SymbolDetailsMessage symbolMessage:
                    {
                        // Symbol details only matter to a pending search; they are cached by the
                        // requesting method, not here.
                        if (!responseWaiters.TryGetValue(symbolMessage.RequestId, out var res))
                            break;

                        if (res is not ResponseWaiter<List<SymbolDetailsMessage>> symbolDetailsWaiter)
                            break;

                        symbolDetailsWaiter.Response.Add(symbolMessage);

                        break;
                    }
                case SymbolListMessage symbolList:
                    {
                        if (symbolList.Symbols == null)
                            break;

                        if (!responseWaiters.TryGetValue(symbolList.RequestId, out var res) 
                            || res is not ResponseWaiter<List<string>> symbolsWaiter)
                            break;

                        // Both futures screens in GetFutureContracts feed their separate waiters
                        // through this branch.
                        symbolsWaiter.Response.AddRange(symbolList.Symbols);

                        break;
                    }
                case OptionChainMessage optionChain:
                    {
                        if (!responseWaiters.TryGetValue(optionChain.RequestId, out var res) || res is not ResponseWaiter<List<OptionChainMessage>> optionChainWaiter)
                            break;

                        optionChainWaiter.Response.Add(optionChain);

                        break;
                    }
                case DesktopConfigurationMessage desktopConfiguration:
                    {
                        // Never cleared, so a configured symbol keeps the one-level book behaviour
                        // for the life of this instance.
                        workerUpdateSubscriptions.Add(desktopConfiguration.Symbol);

                        break;
                    }
                case SymbolNotFoundMessage symbolNotFound:
                    {
                        if (string.IsNullOrEmpty(symbolNotFound.Symbol))
                            break;

                        Core.Instance.Loggers.Log("Symbol not found: " + symbolNotFound.Symbol, LoggingLevel.System);
                        // A null entry makes GetFundamentalData return at once for this symbol
                        // instead of polling until its timeout.
                        updatedFundamentalData[symbolNotFound.Symbol] = null;

                        break;
                    }
                case NewsTypesMessage newsTypesMessage:
                    {
                        if (!responseWaiters.TryGetValue(newsTypesMessage.RequestId, out var res) || res is not ResponseWaiter<List<NewsTypesMessage>> newsTypesWaiter)
                            break;

                        newsTypesWaiter.Response.Add(newsTypesMessage);

                        break;
                    }
                case NewsListMessage newsListMessage:
                    {
                        // Streaming headlines go to every subscription whose sources include the
                        // headline type. When the headline names symbols, only subscriptions with
                        // no symbol filter or with at least one shared symbol get it. For example,
                        // a headline for 'AAA|BBB' reaches a subscription for BBB and one without
                        // symbols, but not one for CCC.
                        if (newsListMessage.IsStreaming)
                        {
                            // A snapshot, so subscribe and unsubscribe calls during delivery do
                            // not disturb the enumeration.
                            IEnumerable<NewsSubscription> subscriptions = newsSubscriptions.Values.ToArray();
                            subscriptions = subscriptions.Where(subscription => subscription.Sources.Contains(newsListMessage.Type));

                            var newsSymbols = newsListMessage.symbols.Split(new string[] { "|" }, StringSplitOptions.RemoveEmptyEntries);
                            if (newsSymbols.Any())
                                subscriptions = subscriptions.Where(subscription => !subscription.Symbols.Any() || subscription.Symbols.Intersect(newsSymbols).Any());

                            foreach (var subscribeId in subscriptions.Select(subscription => subscription.SubscribeId).ToArray())
                            {
                                PushMessage(new MessageNewsHeadline
                                {
                                    SubscribeId = subscribeId,
                                    Id = newsListMessage.ArticleId,
                                    Category = newsListMessage.Type,
                                    Title = newsListMessage.Story,
                                    CreationDate = newsListMessage.timestamp.Value,
                                    SymbolsIds = newsSymbols
                                });
                            }

                            break;
                        }

                        // Non-streaming headlines are replies to GetNews and are collected like
                        // other request rows.
                        if (!responseWaiters.TryGetValue(newsListMessage.RequestId, out var res) || res is not ResponseWaiter<List<NewsListMessage>> newsListWaiter)
                            break;

                        newsListWaiter.Response.Add(newsListMessage);

                        break;
                    }
                case NewsArticleMessage newsArticleMessage:
                    {
                        if (responseWaiters.TryGetValue(newsArticleMessage.RequestId, out var res) && res is ResponseWaiter<List<NewsArticleMessage>> newsArticleWaiter)
                            newsArticleWaiter.Response.Add(newsArticleMessage);

                        break;
                    }
            }
        }

        /// <summary>
        /// Direct indexer access: a platform type absent from GetSymbolTypes' reply throws
        /// KeyNotFoundException, so SearchSymbols depends on GetSymbolTypes having run with that
        /// type present.
        /// </summary>
        private IEnumerable<int> GetSymbolTypes(SymbolType symbolType)
        {
            return symbolTypesBySymbolType[symbolType];
        }
    }
}
