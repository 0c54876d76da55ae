/*
 * Connects the trading platform to the Poloniex exchange through a PoloniexClient. Connect reads
 * the keys and order settings, wires the client's socket events to handlers and loads open orders
 * and margin positions; OnConnected then calls the client's Connect. GetSymbols fills two ticker
 * maps, one keyed by platform symbol id and one by Poloniex symbol, and later requests and event
 * handlers translate between the two through them. Requests for symbols, history, orders and
 * reports call the client and block on .Result, while socket events update the order, position,
 * balance and timestamp caches and push platform messages. Disconnect drops the client and clears
 * the caches, so a later Connect starts from empty maps.
 */
using PoloniexVendor.PoloniexAPI;
using PoloniexVendor.PoloniexAPI.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using System.Reflection;
using System.Net.NetworkInformation;
using TradingPlatform.BusinessLayer.Utils;

namespace PoloniexVendor
{
    using static global::PoloniexVendor.L;
    /// <summary>
    /// Represents a vendor for integration with the Poloniex cryptocurrency exchange.
    /// </summary>
    public sealed class PoloniexVendor : Vendor
    {
        /// <summary>
        /// Vendor name constant.
        /// </summary>
        private const string VendorName = "Poloniex";

        /// <summary>
        /// Report identifier of the deposits and withdrawals report.
        /// </summary>
        private const int DepositsWithdrawalsReportId = 0;

        /// <summary>
        /// Report identifier of the trades report.
        /// </summary>
        private const int TradesReportId = 1;

        /// <summary>
        /// Client for API communication with Poloniex.
        /// </summary>
        private PoloniexClient PoloniexClient;

        /// <summary>
        /// Cached list of Poloniex tickers by symbol id.
        /// </summary>
        private Dictionary<string, PoloniexTicker> TickerById = [];

        /// <summary>
        /// Cached list of Poloniex tickers by Poloniex symbol.
        /// </summary>
        private Dictionary<string, PoloniexTicker> TickerBySymbol = [];

        /// <summary>
        /// Cached list of Poloniex cryptocurrency balances of Margin account.
        /// </summary>
        private Dictionary<string, MessageCryptoAssetBalances> Balances = [];

        /// <summary>
        /// Cached list of Poloniex cryptocurrency balances of Exchange account.
        /// </summary>
        private Dictionary<string, MessageCryptoAssetBalances> BalancesExchange = [];

        /// <summary>
        /// Orders cache.
        /// </summary>
        private Dictionary<long, PoloniexOrder> Orders = [];

        /// <summary>
        /// Margin positions cache.
        /// </summary>
        private Dictionary<string, PoloniexPosition> MarginPositions = [];

        /// <summary>
        /// Buffer for actions processed in the background
        /// </summary>
        private ActionBufferedProcessor BufferedProcessor = new ActionBufferedProcessor();

        /// <summary>
        /// Runs once before the type is first used: it hands the locations of the platform core
        /// assembly and of this vendor's assembly, and then both assemblies, to the preload
        /// helpers.
        /// </summary>
        static PoloniexVendor()
        {
            PreloadDll.SampleMethod(typeof(Core).Assembly.Location);
            PreloadDll.SampleMethod(typeof(PoloniexVendor).Assembly.Location);
            PreloadAssemblies.SampleMethod(typeof(Core).Assembly, typeof(PoloniexVendor).Assembly);
        }

        /// <summary>
        /// Flag whether advanced orders management is enabled
        /// </summary>
        private bool PublicConnnection = true;
        /// <summary>
        /// Stored as a fraction, not a percent: Connect divides the setting by 100, so the default
        /// setting of 10 gives 0.1, and PlaceOrder then prices a market buy at the ask times 1.1.
        /// </summary>
        private double SpreadPercent = 0.1;

        /// <summary>
        /// Collection of order ID's placed as a result of market order
        /// </summary>
        private HashSet<long> IDsMarketOrderPositions = [];

        /// <summary>
        /// Trade aggressor flag calculator
        /// </summary>
        private AggressorFlagCalculator AggressorFlagCalculator = new();

        /// <summary>
        /// Count of subscribers prices by ticker ID
        /// </summary>
        private Dictionary<string, int> SubscribedCount = [];

        /// <summary>
        /// Cache storing the last timestamp for each symbol when the quote was formed
        /// </summary>
        private Dictionary<string, long> LastQuoteTime = [];

        /// <summary>
        /// Helper to measure the ping time of the server
        /// </summary>
        private PingMeter PingMeter = new PingMeter(VendorName, PingHost);

        /// <summary>
        /// Polymorph method to register this object for using in IO Container.
        /// </summary>
        /// <returns>Vendor Metadata</returns>
        public static VendorMetaData GetVendorMetaData()
        {
            // The setting names come from L and are the same paths Connect reads back. The spread
            // default of 10 is a percent that Connect divides by 100. The spread field is enabled
            // only while the advanced orders management flag is true, through its enability
            // relation.
            return new VendorMetaData
            {
                VendorName = VendorName,
                GetDefaultConnections = () => new List<ConnectionInfo>()
                {
                    Vendor.CreateDefaultConnectionInfo(
                        Assembly.GetExecutingAssembly(),
                        VendorName,
                        VendorName,
                        LogoName),
                },
                GetConnectionParameters = () =>
                [
                    new SettingItemGroup(API_keys, [
                        new SettingItemString(PublicKey, string.Empty),
                        new SettingItemPassword(PrivateKey, new (Unspecified, true, Unspecified)),
                        ]),
                    new SettingItemGroup(Orders_management,
                    [
                        new SettingItemBoolean(Advanced_orders_management, true)
                        {
                            Text = Adds_ability_to_use_various_order_types_and_to_modify_placed_orders
                        },
                        new SettingItemDouble(Spread_percent, 10)
                        {
                            Text = Sets_spread_on_placing_aggressive_orders,
                            Minimum = 0.01,
                            Maximum = 1000,
                            Increment = 0.01,
                            DecimalPlaces = 2,
                            Relation = new SettingItemRelationEnability(Advanced_orders_management, [true]),
                        },
                    ])
                    {Text = Orders_management_customization },
                ]
            };
        }

        /// <summary>
        /// Attempts to create connection to the server.
        /// </summary>
        /// <param name="connectRequestParameters">Connection settings.</param>
        /// <returns>Result of the connection.</returns>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // The cancellation token is handed both to the static PoloniexExtensions holder and
            // later to the client, so helper calls made during connection observe the same cancel.
            var connectionSettings = connectRequestParameters.ConnectionSettings;
            var cancellationToken = connectRequestParameters.CancellationToken;
            PoloniexExtensions.ConnectionCancellationToken = cancellationToken;
            var result = new ConnectionResult();

            // Fails at once when no network interface is available, before any setting is read.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(NoInternetError, null);
            }

            var apiKey = string.Empty;
            var secretKey = string.Empty;

            // A missing public key item leaves apiKey empty, so it fails with the same empty-key
            // error as a blank value.
            var publicKeyItem = connectionSettings.GetItemByPath(API_keys, PublicKey);
            if (publicKeyItem != null)
                apiKey = publicKeyItem.Value.ToString();

            if (string.IsNullOrEmpty(apiKey))
            {
                return ConnectionResult.CreateFail(EmptyPublicKeyError, null);
            }

            var privateKeyItem = connectionSettings.GetItemByPath(API_keys, PrivateKey);

            // The secret is stored as a PasswordHolder; its Password string becomes the key passed
            // to the client.
            if (privateKeyItem != null)
                secretKey = (privateKeyItem.Value as PasswordHolder).Password;

            if (string.IsNullOrEmpty(secretKey))
            {
                return ConnectionResult.CreateFail(PrivateKeyIsNullError, null);
            }

            // Both order-management values keep their field defaults when the item is absent from
            // the saved settings.
            var advOrdMangSetting = connectionSettings.GetItemByPath(Orders_management, Advanced_orders_management);
            if (advOrdMangSetting != null)
                PublicConnnection = (bool)advOrdMangSetting.Value;
            // Converted to a fraction: a setting of 10 becomes 0.1, and 0.5 becomes 0.005.
            var spreadSetting = connectionSettings.GetItemByPath(Orders_management, Spread_percent);
            if (spreadSetting != null)
                SpreadPercent = ((double)spreadSetting.Value) / 100;

            // A cancel requested by this point returns the result unchanged, without creating a
            // client.
            if (cancellationToken.IsCancellationRequested) return result;

            try
            {
                PoloniexClient = new PoloniexClient(apiKey, secretKey);

                PoloniexClient.SetCancellationToken(cancellationToken);

                // Each client event is routed to one handler in the update region below; these
                // handlers fill the caches and push platform messages.
                PoloniexClient.OnQuote += OnQuote;
                PoloniexClient.OnQuoteLevel2 += OnQuoteLevel2;
                PoloniexClient.OnLast += OnLast;

                PoloniexClient.OnOrderUpdate += OnOrderUpdate;
                PoloniexClient.OnOrderClose += OnOrderClose;

                PoloniexClient.OnMarginPositionUpdate += OnMarginPositionUpdate;
                PoloniexClient.OnMarginPositionClose += OnMarginPositionClose;

                PoloniexClient.OnTradeHistoryUpdate += OnTradeHistoryUpdate;

                PoloniexClient.OnAccountsChanged += OnAccountsChanged;

                PoloniexClient.OnConnectSockets += OnConnectSockets;

                PoloniexClient.OnError += OnError;

                PoloniexClient.OnDisconnectSockets += OnDisconnectSockets;

                // A blocking .Result seeds the order cache keyed by OrderId. A repeated id makes
                // Add throw, which lands in the catch, and the connection is then reported as
                // Disconnected.
                var ordersMetticies = PoloniexClient.GetAllOpenOrdersAndMargin().Result;
                foreach (var order in ordersMetticies)
                {
                    Orders.Add(order.OrderId, order);
                }

                // Margin positions are keyed by Poloniex symbol, the same key
                // OnMarginPositionUpdate, OnMarginPositionClose and ClosePosition use.
                var marginPositions = PoloniexClient.GetMarginPositions().Result;
                foreach (var position in marginPositions)
                {
                    MarginPositions.Add(position.Symbol, position);
                }

                //Start processing tasks
                BufferedProcessor.Start();

                // Here Connected only means the REST loads succeeded; the client's own Connect is
                // called afterwards in OnConnected.
                result.State = ConnectionState.Connected;
            }
            catch (Exception ex)
            {
                result.State = ConnectionState.Disconnected;
                // .Result wraps client failures in an AggregateException, so the inner exception's
                // message is the one shown when there is one.
                result.Message = ex.InnerException != null ? ex.InnerException.Message : ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Disconnects from the server.
        /// </summary>
        public override void Disconnect()
        {
            // The client is disconnected and released before the caches are cleared. Any method
            // that uses PoloniexClient needs Connect to run again before it can be called.
            PoloniexClient.Disconnect();
            PoloniexClient = null;
            TickerById.Clear();
            TickerBySymbol.Clear();
            Orders.Clear();
            MarginPositions.Clear();
            Balances.Clear();
            BalancesExchange.Clear();
            BufferedProcessor.Stop();
            AggressorFlagCalculator.Dispose();
            SubscribedCount.Clear();
            LastQuoteTime.Clear();
        }

        /// <summary>
        /// On Successfull Connection method
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            // The offset is checked in milliseconds. Anything more than two minutes in either
            // direction raises an info ticket, but the connection still goes ahead.
            var serverOffset = Core.Instance.TimeUtils.ServerTimeOffset.TotalMilliseconds;
            if (Math.Abs(serverOffset) > TimeSpan.FromMinutes(2).TotalMilliseconds)
            {
                var category = TimeDifference;
                // For example, an offset of +180000 ms prints as 00:03:00 followed by Faster; a
                // negative offset prints its absolute value followed by Slower.
                var message = $"{TooBigTimeDifferenceText} {TimeSpan.FromMilliseconds(Math.Abs(serverOffset))} {(serverOffset > 0 ? Faster : Slower)} {TimeSyncingText}";

                PushMessage(MessageDealTicket.CreateInfoDealTicket(category, message));
            }

            // The connect-time token is replaced by a default token, which can never be canceled,
            // before the client's Connect starts.
            PoloniexExtensions.ConnectionCancellationToken = new CancellationToken();
            PoloniexClient.Connect();
        }

        /// <summary>
        /// <para>Process actions to set keep alive connection</para>
        /// </summary>
        public override PingResult Ping()
        {
            // State follows the client's connection flag, RoundTripTime comes from the client, and
            // PingTime comes from a separate measurement against PingHost.
            return new PingResult
            {
                State = PoloniexClient.IsConnected ? PingEnum.Success : PingEnum.NoReply,
                RoundTripTime = PoloniexClient.RoundTripTime,
                PingTime = PingMeter.MeasurePing()
            };
        }

        /// <summary>
        /// Gets the accounts (portfolios) available for trading.
        /// </summary>
        /// <returns>A read-only array of trading accounts.</returns>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            try
            {
                List<MessageAccount> accounts = [];
                // Before each account is converted, UpdateAccounts adds the order count from the
                // local caches; the margin account also gets the position count and open PnL.
                var acounts = PoloniexClient.GetAccounts().Result;
                foreach (var acc in acounts)
                {
                    UpdateAccounts(acc);
                    accounts.Add(acc.ToMessageAccount());
                }

                return accounts;
            }
            catch (Exception ex)
            {
                // Rethrowing the inner exception shows the caller the client's own error instead
                // of the AggregateException from .Result. The other list getters rethrow in the
                // same way.
                throw ex.InnerException ?? ex;
            }
        }

        /// <summary>
        /// Returns trading rules.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
            {
                new MessageRule
                {
                    Name = LIMIT_BUY,
                    Value = false,
                },
                new MessageRule
                {
                    Name = MARKET_BUY,
                    Value = false,
                },
                new MessageRule
                {
                    Name = LIMIT_SELL,
                    Value = false,
                },
                new MessageRule
                {
                    Name = ORDERS_AMEND,
                    Value = true,
                },
            };
        }

        /// <summary>
        /// Returns array of crypto asset balances of trading account.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            // The list holds only balances that differ from the last cached copy, so a second call
            // with unchanged data returns an empty list.
            return UpdatedCryptoBalances();
        }

        /// <summary>
        /// Gets available symbols.
        /// </summary>
        /// <returns>An array with the available symbols.</returns>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            try
            {
                List<MessageSymbol> symbols = [];
                // Builds the two ticker maps that the later lookups rely on, and starts each
                // symbol id's subscription counter and last timestamp at zero.
                var tickers = PoloniexClient.GetMarkets().Result;
                foreach (var ticker in tickers)
                {
                    var t = ticker.Value;
                    symbols.Add(t.ToMessageSymbol());
                    // Add throws on a key that is already present, so running this again before
                    // Disconnect clears the maps fails, and the exception goes through the catch
                    // below.
                    TickerById.Add(t.Id.ToString(), t);
                    TickerBySymbol.Add(t.PoloniexSymbol, t);
                    SubscribedCount.Add(t.Id.ToString(), 0);
                    LastQuoteTime.Add(t.Id.ToString(), 0);
                }

                return symbols;
            }
            catch (Exception ex)
            {
                throw ex.InnerException ?? ex;
            }
        }

        /// <summary>
        /// Gets symbol types.
        /// </summary>
        /// <returns>Symbol types.</returns>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes() { SymbolTypes = new List<SymbolType> { SymbolType.Crypto, } };
        }

        /// <summary>
        /// Gets assets.
        /// </summary>
        /// <returns>Assets.</returns>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            List<MessageAsset> assets = [];
            // Built from the client's Currencies map; its Id values are also the asset ids used in
            // balance and PnL messages.
            foreach (var cur in PoloniexClient.Currencies)
            {
                MessageAsset msgAsset = cur.Value.ToMessageAsset();
                assets.Add(msgAsset);
            }
            return assets;
        }

        /// <summary>
        /// Gets exchanges.
        /// </summary>
        /// <returns>Exchange.</returns>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return new List<MessageExchange>
            {
                new MessageExchange
                {
                    // UserId from L serves as the id of the single exchange.
                    Id = UserId,
                    ExchangeName = VendorName,
                },
            };
        }

        /// <summary>
        /// Gets all active orders.
        /// </summary>
        /// <returns>Active orders.</returns>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            try
            {
                List<MessageOpenOrder> result = [];
                // The ticker is attached before conversion whenever the order's symbol is known;
                // an order on an unknown symbol is converted without one.
                foreach (var order in Orders)
                {
                    var polOrder = order.Value;
                    if (TickerBySymbol.TryGetValue(polOrder.Symbol, out var ticker))
                    {
                        polOrder.Ticker = ticker;
                    }
                    result.Add(polOrder.ToMessageOpenOrder());
                }
                return result;
            }
            catch (Exception ex)
            {
                throw ex.InnerException ?? ex;
            }
        }

        /// <summary>
        /// Gets all Open Perpetual and Margin positions.
        /// </summary>
        /// <returns>Open Perpetual and Margin positions.</returns>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            try
            {
                List<MessageOpenPosition> result = [];
                // Positions get their ticker the same way as orders above, looked up by their
                // Poloniex symbol.
                foreach (var pos in MarginPositions)
                {
                    var polPos = pos.Value;
                    if (TickerBySymbol.TryGetValue(polPos.Symbol, out var ticker))
                    {
                        polPos.Ticker = ticker;
                    }
                    result.Add(polPos.ToMessageOpenPosition());
                }
                return result;
            }
            catch (Exception ex)
            {
                throw ex.InnerException ?? ex;
            }
        }

        /// <summary>
        /// Gets the trade history for all symbols.
        /// Should be ordered from oldest to newest.
        /// </summary>
        /// <param name="parameters">Parameters for <see cref="SendTradesHistoryRequest"/> method.</param>
        /// <returns>A read-only collection of trades.</returns>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var trades = new List<MessageTrade>();
            try
            {
                // Both bounds are sent to the client as Unix seconds cast to int.
                var start = (int)new DateTimeOffset(parameters.From).ToUnixTimeSeconds();
                var end = (int)new DateTimeOffset(parameters.To).ToUnixTimeSeconds();

                var accountTrades = PoloniexClient.GetTradeHistory(start, end).Result;
                foreach (var accountTrade in accountTrades)
                {
                    // Settlement entries are dropped here and in OnTradeHistoryUpdate, so
                    // historical and live trades are filtered alike.
                    if(accountTrade.Category == PoloniexOrderCategory.Settlement)
                        continue;
                    var trade = accountTrade.ToMessageTrade();
                    trades.Add(trade);
                }
            }
            catch (Exception ex)
            {
                // A failure is logged, and the trades converted before it are returned instead of
                // an exception being thrown.
                Core.Instance.Loggers.Log(ex);
            }

            return trades;
        }

        /// <summary>
        /// Calculate P&L for Open position.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            // Only positions found in the client's PositionsCache get a vendor-computed PnL; any
            // other position falls back to the base implementation.
            if (!PoloniexClient.PositionsCache.TryGetValue(parameters.PositionId, out var position)) return base.CalculatePnL(parameters);
            // The asset is the base currency before the underscore, so BTC_USDT gives BTC. If no
            // currency has that name, AssetID becomes "0".
            var asset = PoloniexClient.Currencies.Values.FirstOrDefault(x => x.Name == position.Symbol.Substring(0, position.Symbol.IndexOf('_')));
            // The same item serves as both gross and net PnL, so no fee is separated out.
            var pnlItem = new PnLItem()
            {
                AssetID = (asset?.Id ?? 0).ToString(),
                Value = position.PnL
            };
            return new PnL()
            {
                GrossPnL = pnlItem,
                NetPnL = pnlItem
            };
        }

        /// <summary>
        /// Subscribes to quotes for symbol id.
        /// </summary>
        /// <param name="parameters">Parameters for <see cref="SendSubscribeRequest(RequestParameters)"/> method.</param>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // SubscribedCount tracks how many Quote and Ticker subscriptions share a symbol's
            // quote stream, because a Ticker subscription also opens Quote. UnSubscribeSymbol
            // closes that stream only when the count drops back to zero.
            var symbol = parameters.SymbolId;
            var subscribeType = parameters.SubscribeType.ToPoloniexSubscribeType();
            if (TickerById.TryGetValue(symbol, out var ticker))
            {
                //Push the current day bar before subscribing to ticker updates
                if (subscribeType == PoloniexSubscribeType.Ticker)
                {
                    // Ticker work runs on the buffered processor. It fetches fresh tickers and
                    // pushes the day bar built from them, then counts the subscription and opens
                    // both the Quote and the Ticker streams, so the bar is pushed before either
                    // stream is opened.
                    BufferedProcessor.Push(() =>
                    {
                        var newTickers = PoloniexClient.GetTickers().Result;
                        // If the symbol is missing from the fresh tickers, nothing is counted or
                        // subscribed.
                        if (newTickers.ContainsKey(ticker.PoloniexSymbol))
                        {
                            ticker = newTickers[ticker.PoloniexSymbol];
                            var dayBar = ticker.ToDayBarMessage();
                            PushMessage(dayBar);
                            SubscribedCount[symbol]++;
                            PoloniexClient.Subscribe(ticker, PoloniexSubscribeType.Quote);
                            PoloniexClient.Subscribe(ticker, subscribeType);
                        }
                    });
                    // Returning here keeps the direct Subscribe below from running a second time
                    // for Ticker.
                    return;
                }
                else if (subscribeType == PoloniexSubscribeType.Quote)
                {
                    // Quote subscriptions are counted at once; every type other than Ticker
                    // reaches the client through the Subscribe below.
                    SubscribedCount[symbol]++;
                }

                PoloniexClient.Subscribe(ticker, subscribeType);
            }
        }

        /// <summary>
        /// Unsubscribes from quotes for symbol id.
        /// </summary>
        /// <param name="parameters">Parameters for <see cref="SendUnsubscribeRequest(RequestParameters)"/> method.</param>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var subscribeType = parameters.SubscribeType.ToPoloniexSubscribeType();

            if (TickerById.TryGetValue(parameters.SymbolId, out var ticker))
            {
                // Types other than Quote are closed directly; the Quote stream itself is closed
                // only through the counter below.
                if (subscribeType != PoloniexSubscribeType.Quote)
                    PoloniexClient.Unsubscribe(ticker, subscribeType);
            }

            if (subscribeType == PoloniexSubscribeType.Quote)
            {
                // For example, one Quote subscriber and one Ticker subscriber give a count of 2.
                // Dropping either one leaves 1 and keeps the quote stream open; dropping the
                // second closes it.
                SubscribedCount[parameters.SymbolId]--;
                if (SubscribedCount[parameters.SymbolId] == 0)
                {
                    PoloniexClient.Unsubscribe(ticker, PoloniexSubscribeType.Quote);
                }
            }

            if (subscribeType == PoloniexSubscribeType.Ticker)
            {
                SubscribedCount[parameters.SymbolId]--;
                if (SubscribedCount[parameters.SymbolId] == 0)
                {
                    PoloniexClient.Unsubscribe(ticker, PoloniexSubscribeType.Quote);
                }
            }
        }

        /// <summary>
        /// Gets meta information about historical data.
        /// </summary>
        /// <param name="cancelationToken">Cancellation Token.</param>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            // Only Last-price history is offered, for tick and time aggregations alike, and tick
            // history is downloaded in 10-day steps.
            var metadata = new HistoryMetadata
            {
                AllowedAggregations =
                [
                    HistoryAggregationTick.StaticName,
                    HistoryAggregationTime.StaticName,
                ],

                AllowedPeriodsHistoryAggregationTime =
                [
                    Period.MIN5,
                    Period.MIN15,
                    Period.MIN30,
                    Period.HOUR2,
                    Period.HOUR4,
                    Period.DAY1
                ],

                AllowedHistoryTypesHistoryAggregationTime =
                [
                    HistoryType.Last,
                ],

                AllowedHistoryTypesHistoryAggregationTick =
                [
                    HistoryType.Last,
                ],

                DownloadingStep_Tick = TimeSpan.FromDays(10),
            };
            return metadata;
        }

        /// <summary>
        /// Loads a set of historical records (ticks or bars).
        /// </summary>
        /// <param name="requestParameters">Parameters for <see cref="SendHistoryRequest(HistoryRequestParameters)"/> method.</param>
        /// <returns>A read-only collection of one of the IHistoryItem objects, i.e. bars or ticks.</returns>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // Only Last-price history is served; other history types and unknown symbol ids return
            // an empty list.
            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick historyAggregationTick:
                    if (historyAggregationTick.HistoryType != HistoryType.Last)
                    {
                        return new List<IHistoryItem>();
                    }

                    if (!TickerById.TryGetValue(requestParameters.SymbolId, out var ticker))
                    {
                        return new List<IHistoryItem>();
                    }

                    var utcCurrentDateTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    var toTime = requestParameters.ToTime;
                    // The end is capped at now. A start more than 365 days back is moved to
                    // exactly 365 days before now, and this also changes the caller's FromTime.
                    if (toTime > utcCurrentDateTime)
                    {
                        toTime = utcCurrentDateTime;
                    }
                    var symbol = ticker.PoloniexSymbol;
                    if ((utcCurrentDateTime - requestParameters.FromTime).Days > 365)
                    {
                        requestParameters.FromTime = utcCurrentDateTime.AddDays(-365);
                    }
                    var startTimestamp = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
                    var endTimestamp = (int)new DateTimeOffset(toTime).ToUnixTimeSeconds();
                    var ticksStack = new Stack<List<PoloniexTick>>();
                    var ticks = new List<PoloniexTick>();
                    // Pages backward through the trades: a page of exactly 50000 ticks is treated
                    // as cut off, and the next request ends at the date of that page's last tick
                    // as the client returned it. A shorter page, or a cancel, ends the loop.
                    do
                    {
                        if (ticks.Count > 0)
                        {
                            endTimestamp = (int)new DateTimeOffset(ticks[ticks.Count - 1].Date).ToUnixTimeSeconds();
                        }

                        if (requestParameters.CancellationToken.IsCancellationRequested)
                        {
                            break;
                        }

                        ticks = PoloniexClient.GetTradeHistory(symbol, startTimestamp, endTimestamp).Result;
                        // Each page is sorted by date and then stacked, so the page fetched last
                        // is emitted first when the stack is popped below.
                        ticksStack.Push(ticks.OrderBy(tick => tick.Date).ToList());
                    }
                    while (ticks.Count == 50000L);
                    var resultHistoryItems = new List<IHistoryItem>();
                    while (ticksStack.Count > 0)
                    {
                        ticks = ticksStack.Pop();
                        foreach (var currentDataTick in ticks)
                        {
                            if (requestParameters.CancellationToken.IsCancellationRequested)
                            {
                                break;
                            }

                            // Each tick is converted with the previously added item passed in,
                            // which is null for the first. After a cancel, the break fires at the
                            // first tick of each remaining page, so nothing more is added.
                            resultHistoryItems.Add(currentDataTick.ToHistoryItemLast(resultHistoryItems.LastOrDefault()));
                        }
                    }
                    return resultHistoryItems;
                case HistoryAggregationTime historyAggregationTime:
                    if (historyAggregationTime.HistoryType != HistoryType.Last)
                    {
                        return new List<IHistoryItem>();
                    }

                    var historyItemsCollection = new List<IHistoryItem>();

                    if (!TickerById.TryGetValue(requestParameters.SymbolId, out var t))
                    {
                        return historyItemsCollection;
                    }

                    var utcCurrentDate = Core.Instance.TimeUtils.DateTimeUtcNow;
                    var historyToTime = requestParameters.ToTime;
                    if (historyToTime > utcCurrentDate)
                    {
                        historyToTime = utcCurrentDate;
                    }
                    string historySymbol = t.PoloniexSymbol;

                    int startTime = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
                    int endTime = (int)new DateTimeOffset(historyToTime).ToUnixTimeSeconds();

                    // MIN1 bars are built from raw trades in GetOrderTradeHistory; every other
                    // period uses the exchange's OHLCV candles for the mapped timeframe, without
                    // the 365-day clamp.
                    if (historyAggregationTime.Period == Period.MIN1)
                    {
                        historyItemsCollection = GetOrderTradeHistory(requestParameters);
                    }
                    else
                    {
                        var timeFrame = historyAggregationTime.Period.ToPoloniexPeriod();
                        var ohlc = PoloniexClient.GetOHLCV(historySymbol, timeFrame, startTime, endTime).Result;
                        foreach (var candle in ohlc)
                        {
                            if (requestParameters.CancellationToken.IsCancellationRequested)
                            {
                                break;
                            }

                            historyItemsCollection.Add(candle.ToHistoryItemBar());
                        }
                    }
                    return historyItemsCollection;
            }
            return new List<IHistoryItem>();
        }

        /// <summary>
        /// Builds bars for a MIN1 request from trades fetched in pages of 50000, stitching back
        /// together a bar that a page boundary splits in two. The symbol id must already be in
        /// TickerById, which LoadHistory has checked.
        /// </summary>
        private List<IHistoryItem> GetOrderTradeHistory(HistoryRequestParameters requestParameters)
        {
            var resultArray = new List<IHistoryItem>();
            var symbol = TickerById[requestParameters.SymbolId].PoloniexSymbol;
            var utcCurrentDate = Core.Instance.TimeUtils.DateTimeUtcNow;

            // The start is clamped to 365 days back, as in tick history; the end is used as given.
            if ((utcCurrentDate - requestParameters.FromTime).Days > 365)
            {
                requestParameters.FromTime = utcCurrentDate.AddDays(-365);
            }
            int startTime = (int)new DateTimeOffset(requestParameters.FromTime).ToUnixTimeSeconds();
            int endTime = (int)new DateTimeOffset(requestParameters.ToTime).ToUnixTimeSeconds();
            var tradeHistory = new List<PoloniexTick>();
            do
            {
                if (tradeHistory.Count > 0)
                {
                    endTime = (int)new DateTimeOffset(tradeHistory[tradeHistory.Count - 1].Date).ToUnixTimeSeconds();
                }
                
                // A full page of 50000 trades means more may remain, so the next request ends at
                // the date of that page's last trade as returned.
                tradeHistory = PoloniexClient.GetTradeHistory(symbol, startTime, endTime).Result;
                var historyItemBars = tradeHistory.ToHistoryItemBars();
                if (resultArray.Count > 0 && historyItemBars.Count > 0)
                {
                    var t1 = resultArray.Last();
                    var t2 = historyItemBars.First();
                    
                    // Bars with equal TicksLeft are the same bar split across two pages. The bar
                    // kept so far is removed and merged into the new page's first bar, which takes
                    // its close, the wider high and low, and the summed volume and tick count.
                    // Example: a kept bar with H 10, L 8, V 3 and a new bar with H 9, L 7, V 2
                    // give H 10, L 7, V 5.
                    if (t1.TicksLeft == ((HistoryItem)t2).TicksLeft)
                    {
                        resultArray.RemoveAt(resultArray.Count - 1);
                        t2.Close = t1[PriceType.Close];
                        t2.High = Math.Max(t2.High, t1[PriceType.High]);
                        t2.Low = Math.Min(t2.Low, t1[PriceType.Low]);
                        t2.Volume += t1[PriceType.Volume];
                        t2.Ticks += (int)t1[PriceType.Ticks];
                    }
                }
                resultArray.AddRange(historyItemBars);

            } while (tradeHistory.Count == 50000L);

            return resultArray;
        }

        /// <summary>
        /// The order types come from the extensions helper; PlaceOrder also turns MARKET into an
        /// aggressive LIMIT.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => PoloniexExtensions.AllowedOrderTypes();

        /// <summary>
        /// Places an order.
        /// </summary>
        /// <param name="request">Parameters for <see cref="SendPlaceOrderRequest(PlaceOrderRequestParameters)"/> method.</param>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters request)
        {
            var result = TradingOperationResult.CreateSuccess(
                request.RequestId,
                null);

            //Process Market order as an aggressive Limit order
            if (request.OrderTypeId == MARKET)
            {
                // A market order needs the symbol's cached level-2 quote, because its limit price
                // is derived from the best bid or ask; without one the order is rejected before
                // anything is sent.
                if (!TickerById.TryGetValue(request.Symbol.Id, out var ticker) ||
                    !PoloniexClient.TryGetQuoteLevel2(ticker, out var polQuote))
                {
                    result = TradingOperationResult.CreateError(request.RequestId, CurrentQuoteIsAbsentError);
                    return result;
                }

                //Set aggressive price
                var bid = polQuote.Bid;
                var ask = polQuote.Ask;
                // SpreadPercent is a fraction: with 0.1, a buy at an ask of 100 is placed at 110,
                // and a sell at a bid of 100 is placed at 90.
                request.Price = request.Side == Side.Buy
                    ? ask + ask * SpreadPercent
                    : bid - bid * SpreadPercent;

                // Sent as LIMIT. On success the exchange order id is remembered, so OnOrderClose
                // can report the closed order's history as MARKET.
                request.OrderTypeId = LIMIT;
                result = PlaceOrderInternal(request);
                if (result.Status == TradingOperationResultStatus.Success)
                {
                    if (long.TryParse(result.OrderId, out long orderId))
                    {
                        IDsMarketOrderPositions.Add(orderId);
                    }
                }
            }
            else
            {
                result = PlaceOrderInternal(request);
            }

            return result;
        }

        /// <summary>
        /// Maps a platform request to a Poloniex order, places it and converts the response. The
        /// symbol id must be known, and margin orders must be GTC.
        /// </summary>
        private TradingOperationResult PlaceOrderInternal(PlaceOrderRequestParameters request)
        {
            var result = TradingOperationResult.CreateSuccess(
                request.RequestId,
                null);

            if (!TickerById.TryGetValue(request.Symbol.Id, out var ticker))
            {
                return TradingOperationResult.CreateError(
                 request.RequestId,
                 SymbolDoesNotExistError);
            }

            // The platform account id decides whether exchange or margin buy and sell order types
            // are used.
            var accountType = request.Account.Id.ToPoloniexAccountType();
            if (accountType == PoloniexAccountType.Margin && request.TimeInForce != TimeInForce.GTC)
            {
                return TradingOperationResult.CreateError(
                 request.RequestId,
                 FOKIOCIncorrectType);
            }

            PoloniexOrderRequest order = new PoloniexOrderRequest();
            order.Symbol = ticker.PoloniexSymbol;
            switch (accountType)
            {
                case PoloniexAccountType.Exchange:
                    order.PoloniexOrderType = request.Side == Side.Buy ? PoloniexOrderType.ExchangeBUY : PoloniexOrderType.ExchangeSELL; break;
                case PoloniexAccountType.Margin:
                    order.PoloniexOrderType = request.Side == Side.Buy ? PoloniexOrderType.BuyMargin : PoloniexOrderType.SellMargin; break;
            }
            order.Price = request.Price;
            order.Amount = request.Quantity;
            order.TimeInForce = request.TimeInForce.ToPoloniexTimeInForceType(); ;
            var resultPoloOrder = PoloniexClient.PlaceOrder(order).Result;
            // A response flagged as successful but carrying no OrderId is still treated as an
            // error, using the exchange's message.
            result = !resultPoloOrder.Success || !resultPoloOrder.OrderId.HasValue
                ? TradingOperationResult.CreateError(request.RequestId, resultPoloOrder.Message)
                : TradingOperationResult.CreateSuccess(request.RequestId, resultPoloOrder.OrderId.Value.ToString());
            
            //Set information about IOC type order
            if (result.Status == TradingOperationResultStatus.Success && request.TimeInForce == TimeInForce.IOC)
            {
                // For IOC orders the status is fetched once after placement. The value is
                // discarded: only an exception from that call turns the result into the IOC
                // processing error.
                try
                {
                    _ = PoloniexClient.GetOrderStatusById(resultPoloOrder.OrderId.Value).Result;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                    return TradingOperationResult.CreateError(request.RequestId, IOCProcessingErrorText);
                }
            }

            return result;
        }

        /// <summary>
        /// Modifies placed order.
        /// </summary>
        /// <param name="request">Parameters for <see cref="SendModifyOrderRequest(ModifyOrderRequestParameters)"/> method.</param>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters request)
        {
            TradingOperationResult result = TradingOperationResult.CreateSuccess(
            request.RequestId,
            null);

            // A non-numeric order id is rejected before any request is sent.
            if (!long.TryParse(request.OrderId, out long orderId))
            {
                return TradingOperationResult.CreateError(
                    request.RequestId,
                    OrderIdIsInvalid);
            }
            var order = new PoloniexOrderRequest();
            order.OrderId = orderId;
            // A modification goes through the same PlaceOrder call with the ModifyOrder type and
            // carries only the id, price, amount and time in force; a success returns no order id.
            order.PoloniexOrderType = PoloniexOrderType.ModifyOrder;
            order.Price = request.Price;
            order.Amount = request.Quantity;
            order.TimeInForce = request.TimeInForce.ToPoloniexTimeInForceType(); ;
            var respons = PoloniexClient.PlaceOrder(order).Result;
            if (!respons.Success)
            {
                return TradingOperationResult.CreateError(
                    request.RequestId,
                    respons.Message);
            }
            result = TradingOperationResult.CreateSuccess(
             request.RequestId,
             null);
            return result;
        }

        /// <summary>
        /// Cancels placed order.
        /// </summary>
        /// <param name="request">Parameters for <see cref="SendCancelOrderRequest(CancelOrderRequestParameters)"/> method.</param>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters request)
        {
            TradingOperationResult result = TradingOperationResult.CreateSuccess(
            request.RequestId,
            null);

            if (!long.TryParse(request.Order.Id, out long orderId))
            {
                return TradingOperationResult.CreateError(
                    request.RequestId,
                    OrderIdIsInvalid);
            }
            var order = new PoloniexOrderRequest();
            order.OrderId = orderId;
            // A cancel likewise reuses PlaceOrder with only the parsed order id and the
            // CancelOrder type set.
            order.PoloniexOrderType = PoloniexOrderType.CancelOrder;
            var respons = PoloniexClient.PlaceOrder(order).Result;
            if (!respons.Success)
            {
                return TradingOperationResult.CreateError(
                 request.RequestId,
                 respons.Message);
            }
            result = TradingOperationResult.CreateSuccess(
             request.RequestId,
             null);
            return result;
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters request)
        {
            TradingOperationResult result = TradingOperationResult.CreateSuccess(
                request.RequestId,
                null);
            var symbol = request.Position.Symbol.Name;

            // MarginPositions is keyed by Poloniex symbol, so this lookup succeeds only when the
            // platform position id equals that symbol; the same id is sent as the Symbol of a full
            // close.
            if (!MarginPositions.TryGetValue(request.Position.Id, out var position))
            {
                result = TradingOperationResult.CreateError(
                    request.RequestId,
                    PositionIsAbsentError);
                return result;
            }
            // The amount is signed: closing 2 on a sell position matches an amount of -2, and on a
            // buy position it matches +2. An exact match closes the whole position with one
            // ClosePosition request.
            if (position.Amount == request.CloseQuantity * (request.Position.Side == Side.Buy ? 1 : -1))
            {
                var order = new PoloniexOrderRequest
                {
                    Symbol = request.Position.Id,
                    PoloniexOrderType = PoloniexOrderType.ClosePosition,
                };
                PoloniexResponse response = PoloniexClient.PlaceOrder(order).Result;
                result = response.Success
                    ? TradingOperationResult.CreateSuccess(request.RequestId, null)
                    : TradingOperationResult.CreateError(request.RequestId, response.Message);
            }
            else
            {
                if (!TickerById.TryGetValue(request.Position.Symbol.Id, out var ticker) ||
                    !PoloniexClient.TryGetQuoteLevel2(ticker, out var polQuote))
                {
                    result = TradingOperationResult.CreateError(request.RequestId, CurrentQuoteIsAbsentError);
                    return result;
                }
                //Process partial close
                var order = new PoloniexOrderRequest();
                order.Symbol = ticker.PoloniexSymbol;
                // Any other quantity is closed with an opposite margin limit order at the best bid
                // for a long or the best ask for a short. It is always GTC, as PlaceOrderInternal
                // requires for margin orders.
                order.PoloniexOrderType = request.Position.Side == Side.Buy ? PoloniexOrderType.SellMargin : PoloniexOrderType.BuyMargin;//Opposite order
                order.Price = request.Position.Side == Side.Buy ? polQuote.Bid : polQuote.Ask;
                order.Amount = request.CloseQuantity;
                order.TimeInForce = TimeInForce.GTC.ToPoloniexTimeInForceType();
                var resultPoloOrder = PoloniexClient.PlaceOrder(order).Result;
                result = !resultPoloOrder.Success || !resultPoloOrder.OrderId.HasValue
                ? TradingOperationResult.CreateError(request.RequestId, resultPoloOrder.Message)
                : TradingOperationResult.CreateSuccess(request.RequestId, resultPoloOrder.OrderId.Value.ToString());
            }
            return result;
        }

        /// <summary>
        /// Returns array of generated reports types metadata.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            // These ids must match the cases in GenerateReport; both reports take From and To
            // dates.
            return new List<MessageReportType>()
            {
                new MessageReportType
                {
                    Id = DepositsWithdrawalsReportId,
                    Name = DepositReportText,
                    Parameters = new List<SettingItem> { new SettingItemDateTime(From, default), new SettingItemDateTime(To, default), },
                },
                new MessageReportType
                {
                    Id = TradesReportId,
                    Name = TradesReportText,
                    Parameters = new List<SettingItem> { new SettingItemDateTime(From, default), new SettingItemDateTime(To, default), },
                }
            };
        }

        /// <summary>
        /// Generates report by provided settings.
        /// </summary>
        /// <param name="reportRequestParameters"> Parameters for Generate Report Request</param>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            // Unknown report ids fall through to the base implementation.
            switch (reportRequestParameters.ReportType.Id)
            {
                case DepositsWithdrawalsReportId: return GenerateDepositWithdrawal(reportRequestParameters);
                case TradesReportId: return GenerateTradesReport(reportRequestParameters);
                default: return base.GenerateReport(reportRequestParameters);
            }
        }

        private Report GenerateDepositWithdrawal(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();
            report.AddColumn(DateColumn, ComparingType.DateTimeAccurate);
            report.AddColumn(TypeColumn, ComparingType.String);
            report.AddColumn(CurrencyColumn, ComparingType.String);
            report.AddColumn(AmountColumn, ComparingType.Number);
            report.AddColumn(StatusColumn, ComparingType.String);
            report.AddColumn(AddressColumn, ComparingType.String);
            report.AddColumn(IPAddressColumn, ComparingType.String);
            report.AddColumn(ConfirmationsColumn, ComparingType.Int);
            report.AddColumn(TxIDColumn, ComparingType.String);
            report.AddColumn(WithdrawalNumberColumn, ComparingType.Int);

            try
            {
                int startTimestamp = 0;
                int endTimestamp = 0;
                var fromTime = reportRequestParameters.ReportType.Settings.GetItemByName(From);
                if (fromTime != null)
                {
                    var timestamp = new DateTimeOffset((DateTime)fromTime.Value);
                    startTimestamp = (int)timestamp.ToUnixTimeSeconds();
                }
                var toTime = reportRequestParameters.ReportType.Settings.GetItemByName(To);
                if (toTime != null)
                {
                    var timestamp = new DateTimeOffset((DateTime)toTime.Value);
                    endTimestamp = (int)timestamp.ToUnixTimeSeconds();
                }
                // A missing From or To setting leaves its timestamp at 0, and the report is
                // returned with its columns but no rows.
                if (startTimestamp == 0 || endTimestamp == 0)
                {
                    return report;
                }
                var dataVault = PoloniexClient.GetDepositsWithdrawals(startTimestamp, endTimestamp).Result;
                foreach (var tx in dataVault)
                {
                    var reportRow = new ReportRow();

                    reportRow.AddCell(tx.DateTime, new DateTimeFormattingDescription(tx.DateTime));

                    reportRow.AddCell(tx.Type.GetDescription());
                    reportRow.AddCell(tx.Currency);
                    reportRow.AddCell(tx.Amount);
                    reportRow.AddCell(tx.Status);
                    reportRow.AddCell(tx.Address);
                    reportRow.AddCell(tx.IpAddress);
                    reportRow.AddCell(tx.Confirmations);
                    reportRow.AddCell(tx.TxID);
                    reportRow.AddCell(tx.WithdrawalNumber);

                    report.Rows.Add(reportRow);
                }
            }
            catch (Exception ex)
            {
                // A failure is logged, and the report is returned with the rows added before it.
                Core.Instance.Loggers.Log(ex);
            }
            return report;
        }

        private Report GenerateTradesReport(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();
            report.AddColumn(SymbolColumn, ComparingType.String);
            report.AddColumn(SideColumn, ComparingType.String);
            report.AddColumn(CategoryColumn, ComparingType.String);
            report.AddColumn(PriceColumn, ComparingType.Number);
            report.AddColumn(AmountColumn, ComparingType.Number);
            report.AddColumn(FeeColumn, ComparingType.String);
            report.AddColumn(TotalColumn, ComparingType.String);
            report.AddColumn(DateColumn, ComparingType.DateTimeAccurate);
            try
            {
                int startTimestamp = 0;
                int endTimestamp = 0;
                var fromTime = reportRequestParameters.ReportType.Settings.GetItemByName(From);
                if (fromTime != null)
                {
                    var timestamp = new DateTimeOffset((DateTime)fromTime.Value);
                    startTimestamp = (int)timestamp.ToUnixTimeSeconds();
                }
                var toTime = reportRequestParameters.ReportType.Settings.GetItemByName(To);
                if (toTime != null)
                {
                    var timestamp = new DateTimeOffset((DateTime)toTime.Value);
                    endTimestamp = (int)timestamp.ToUnixTimeSeconds();
                }
                if (startTimestamp == 0 || endTimestamp == 0)
                {
                    return report;
                }
                var tradeHistory = PoloniexClient.GetTradeHistory(startTimestamp, endTimestamp).Result;
                foreach (var trade in tradeHistory)
                {
                    // A symbol such as BTC_USDT splits into a base part at index 0 and a quote
                    // part at index 1.
                    var symbolCurr = trade.Symbol.Split('_');
                    // A buy's fee is Amount times Fee, labeled with index 1; a sell's fee is Total
                    // times Fee, labeled with index 0. Example: a sell with Total 100 and Fee
                    // 0.002 gives a fee of 0.2.
                    double fee = (trade.Side == PoloniexOrderSide.Buy ? trade.Amount : trade.Total) * trade.Fee;
                    string feeStr = $"{fee.ToString(FeeFormat)} {(trade.Side == PoloniexOrderSide.Buy ? symbolCurr[1] : symbolCurr[0])}";
                    // Buys show Total unchanged and sells show Total minus the fee, so the sell
                    // above shows 99.8; both are labeled with index 0.
                    double total = trade.Side == PoloniexOrderSide.Buy ? trade.Total : trade.Total - fee;
                    var reportRow = new ReportRow();

                    reportRow.AddCell(trade.Symbol.ToSymbolName());
                    reportRow.AddCell(trade.Side == PoloniexOrderSide.Buy ? BuySide : SellSide);
                    reportRow.AddCell(trade.Category.GetDescription());
                    // Indexing TickerBySymbol throws for a symbol that GetSymbols did not load;
                    // the catch then logs the error and returns the rows built so far.
                    reportRow.AddCell(trade.Price, new PriceFormattingDescription(trade.Price, TickerBySymbol[trade.Symbol].Id.ToString()));
                    reportRow.AddCell(trade.Amount, new VolumeFormattingDescription(trade.Amount, TickerBySymbol[trade.Symbol].Id.ToString()));
                    reportRow.AddCell($"{feeStr}{FeeText}{trade.Fee.ToString(FeeValueFormat)}{UnitX}");
                    reportRow.AddCell($"{total.Format(8)} {symbolCurr[0]}");
                    reportRow.AddCell(trade.Date, new DateTimeFormattingDescription(trade.Date));

                    report.Rows.Add(reportRow);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return report;
        }

        #region Update data message methods

        /// <summary>
        /// On quote event by Poloniex socket
        /// </summary>
        private void OnQuote(PoloniexQuote quote)
        {
            if (TickerBySymbol.TryGetValue(quote.Symbol, out var ticker))
            {
                string symbol = ticker.Id.ToString();
                double bid = quote.Bid;
                double bidSize = quote.BidSize;
                double ask = quote.Ask;
                double askSize = quote.AskSize;
                var date = quote.DateTime;

                // Quotes and lasts share LastQuoteTime per symbol id, so their timestamps strictly
                // increase: a date at or before the stored ticks moves to the stored value plus
                // one tick. Example: with 1000 stored, an incoming 1000 or 990 becomes 1001.
                if (LastQuoteTime.TryGetValue(symbol, out var lastUpdated)) 
                {
                    if (date.Ticks <= lastUpdated)
                    {
                        date = new DateTime(lastUpdated + 1, DateTimeKind.Utc);
                    }
                }
                LastQuoteTime[symbol] = date.Ticks;

                var argsQ = new Quote(symbol, bid, bidSize, ask, askSize, date);
                // The quote goes to AggressorFlagCalculator, which OnLast also uses for each
                // trade, before it is pushed.
                AggressorFlagCalculator.CollectBidAsk(argsQ);
                PushMessage(argsQ);
            }
        }

        /// <summary>
        /// On quote level 2 event by Poloniex api client
        /// </summary>
        private void OnQuoteLevel2(PoloniexQuoteLevelII quote)
        {
            if (TickerBySymbol.TryGetValue(quote.Symbol, out var ticker))
            {
                string symbol = ticker.Id.ToString();
                // Level-2 messages are stamped with the platform's current UTC time, not with an
                // exchange time.
                var time = Core.Instance.TimeUtils.DateTimeUtcNow;
                // A full update becomes one DOMQuote of all bids and asks; otherwise a single
                // price level is pushed, with its price text as the level id.
                if (quote.IsFullUpdateQuote)
                {
                    var lvl2Quote = new DOMQuote(symbol, time);
                    lvl2Quote.Bids.AddRange(PoloniexExtensions.ToQuoteLevel2Collection(symbol, time, quote.Bids, PoloniexOrderSide.Bid));
                    lvl2Quote.Asks.AddRange(PoloniexExtensions.ToQuoteLevel2Collection(symbol, time, quote.Asks, PoloniexOrderSide.Ask));
                    PushMessage(lvl2Quote);
                }
                else
                {
                    var side = quote.Side == PoloniexOrderSide.Bid ? QuotePriceType.Bid : QuotePriceType.Ask;
                    double price = quote.Price;
                    double size = quote.Size;
                    var lvl2Quote = new Level2Quote(side, symbol, $"{price}", price, size, time);
                    PushMessage(lvl2Quote);
                }
            }
        }

        /// <summary>
        /// On Last trade event by Poloniex socket
        /// </summary>
        private void OnLast(PoloniexLast last)
        {
            if (TickerBySymbol.TryGetValue(last.Symbol, out var ticker))
            {
                string symbol = ticker.Id.ToString();
                double price = last.Price;
                double amount = last.Size;
                var date = last.DateTime;

                // The same timestamp adjustment as in OnQuote, on the same per-symbol value, so a
                // trade never carries a time at or before the last quote or trade pushed for that
                // symbol.
                if (LastQuoteTime.TryGetValue(symbol, out var lastUpdated))
                {
                    if (date.Ticks <= lastUpdated)
                    {
                        date = new DateTime(lastUpdated + 1, DateTimeKind.Utc);
                    }
                }
                LastQuoteTime[symbol] = date.Ticks;

                var argsT = new TradingPlatform.BusinessLayer.Last(symbol, price, amount, date);
                // The aggressor flag is computed from the bid and ask collected in OnQuote.
                argsT.AggressorFlag = AggressorFlagCalculator.CalculateAggressorFlag(argsT);
                PushMessage(argsT);
            }
        }


        /// <summary>
        /// On Order update event by Poloniex socket
        /// </summary>
        private void OnOrderUpdate(PoloniexOrder order)
        {
            // Each event for an order id stores its latest state and pushes the order messages.
            if (TickerBySymbol.TryGetValue(order.Symbol, out var ticker))
            {
                order.Ticker = ticker;
            }
            Orders[order.OrderId] = order;
            var msg = order.ToMessageOpenOrder();
            PushMessage(msg);
            var orderHistory = new MessageOrderHistory(msg);
            PushMessage(orderHistory);
        }

        /// <summary>
        /// On Order close event by Poloniex socket
        /// </summary>
        private void OnOrderClose(PoloniexOrder order)
        {
            // The order leaves the cache first, so GetPendingOrders and UpdateAccounts stop
            // counting it.
            Orders.Remove(order.OrderId);
            if (TickerBySymbol.TryGetValue(order.Symbol, out var ticker))
            {
                order.Ticker = ticker;
            }
            Message msg = null;
            // A filled order is pushed once more as an open order with its final state before the
            // close message.
            if (order.Status == PoloniexOrderStatus.Filled)
            {
                msg = order.ToMessageOpenOrder();
                PushMessage(msg);
            }
            msg = order.ToMessageClosedOrder();
            PushMessage(msg);
            // History is written only for statuses other than Open. An order placed as MARKET
            // through PlaceOrder gets that type restored here, and its id is then forgotten.
            if (order.Status != PoloniexOrderStatus.Open)
            {
                var orderHistory = order.ToMessageOrderHistory();
                if (IDsMarketOrderPositions.Contains(order.OrderId))
                {
                    orderHistory.OrderTypeId = MARKET;
                    IDsMarketOrderPositions.Remove(order.OrderId);
                }
                PushMessage(orderHistory);
            }
        }

        /// <summary>
        /// On Margin position update event by Poloniex socket
        /// </summary>
        private void OnMarginPositionUpdate(PoloniexPosition position)
        {
            if (TickerBySymbol.TryGetValue(position.Symbol, out var ticker))
            {
                position.Ticker = ticker;
            }
            var msg = position.ToMessageOpenPosition();
            PushMessage(msg);
            // The cache entry, keyed by Poloniex symbol, is replaced after the message is pushed.
            MarginPositions[position.Symbol] = position;
        }

        /// <summary>
        /// On Margin position close event by Poloniex socket
        /// </summary>
        private void OnMarginPositionClose(PoloniexPosition position)
        {
            if (TickerBySymbol.TryGetValue(position.Symbol, out var ticker))
            {
                position.Ticker = ticker;
            }
            var message = position.ToMessageClosePosition();
            PushMessage(message);

            // Removing the entry keeps closed positions out of GetPositions, ClosePosition and the
            // margin account's counts.
            MarginPositions.Remove(position.Symbol);
        }

        private void OnTradeHistoryUpdate(PoloniexTick dealUpdate)
        {
            if (TickerBySymbol.TryGetValue(dealUpdate.Symbol, out var ticker))
            {
                dealUpdate.Ticker = ticker;
            }
            // Settlement deals are skipped, in the same way as in GetTrades.
            if(dealUpdate.Category == PoloniexOrderCategory.Settlement)
            {
                return;
            }
            PushMessage(dealUpdate.ToMessageTrade());
        }

        /// <summary>
        /// On account changed event by Poloniex api client
        /// </summary>
        private void OnAccountsChanged(PoloniexAccount poloAccount)
        {
            // Counts and PnL from the caches are added to the incoming account before it is
            // converted and pushed.
            UpdateAccounts(poloAccount);

            var account = poloAccount.ToMessageAccount();
            PushMessage(account);
        }

        /// <summary>
        /// On Sockets Error event handler
        /// </summary>
        private void OnError(Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }

        /// <summary>
        /// On Sockets Disconnect event handler
        /// </summary>
        private void OnDisconnectSockets()
        {
            Core.Instance.Loggers.Log($"{VendorName} {DisconnectedAt}: {Core.Instance.TimeUtils.DateTimeUtcNow}");
        }

        /// <summary>
        /// On Sockets Connect event handler
        /// </summary>
        private void OnConnectSockets()
        {
            try
            {
                // On each socket connect, every symbol with an active Ticker subscription in the
                // client's cache gets a fresh day bar, built from one ticker fetch and pushed
                // through the buffered processor.
                var tickersList = new List<PoloniexTicker>(PoloniexClient.SubscriptionCache.CacheTickerByType[PoloniexSubscribeType.Ticker]);
                if (tickersList?.Count > 0)
                {
                    var cachedTickersDict = PoloniexClient.GetTickers().Result;
                    foreach (var cachedTicker in tickersList)
                    {
                        // The dictionary lookup runs only when the queued action executes, not
                        // inside this try.
                        BufferedProcessor.Push(() =>
                        {
                            var dayBar = cachedTickersDict[cachedTicker.PoloniexSymbol].ToDayBarMessage();
                            PushMessage(dayBar);
                        });
                    }
                }
            }
            catch
            {
                //do nothing
            }

            try
            {
                // Next, only the balances that changed since the last call are pushed; failures in
                // either block are ignored.
                foreach (var balance in UpdatedCryptoBalances())
                {
                    PushMessage(balance);
                }
            }
            catch
            {
                //do nothing
            }
        }

        /// <summary>
        /// Updates Balances values by Poloniex API data
        /// </summary>
        private List<MessageCryptoAssetBalances> UpdatedCryptoBalances()
        {
            List<MessageCryptoAssetBalances> balances = [];
            var data = PoloniexClient.GetBalances().Result;
            var tickers = PoloniexClient.GetTickers().Result;
            // USD values go through BTC: the BTC_USDT last price converts each BTCValue. Without
            // that ticker the factor stays 1, so TotalInUSD then equals the BTC value. Example: a
            // BTCValue of 0.5 with a last price of 60000 gives 30000.
            double usdtValue = 1;
            if (tickers.TryGetValue(BtcUsdtPair, out var usdtTicker))
            {
                usdtValue = usdtTicker.Last;
            }
            foreach (var pair in data)
            {
                // Balances for codes that are missing from the client's Currencies are skipped.
                if (PoloniexClient.Currencies.TryGetValue(pair.Key, out var currency))
                {
                    var value = pair.Value;
                    var message = new MessageCryptoAssetBalances()
                    {
                        AccountId = MarginAccount,
                        AssetId = currency.Id.ToString(),
                        AvailableBalance = value.Available,
                        ReservedBalance = value.OnOrders,
                        TotalBalance = value.Available + value.OnOrders,
                        TotalInBTC = value.BTCValue,
                    };
                    // USDT uses its own total balance as its USD value.
                    if (pair.Key == UsdtName)
                    {
                        message.TotalInUSD = message.TotalBalance;
                    }
                    else
                    {
                        // Multiplied as decimal, then converted back to double.
                        message.TotalInUSD = (double)((decimal)value.BTCValue * (decimal)usdtValue);
                    }

                    // Only new balances, or ones that differ by Equals from the cached copy, are
                    // stored and returned; unchanged ones are left out, so callers receive only
                    // the changes.
                    if (!Balances.TryGetValue(pair.Key, out var prevBalance) || !prevBalance.Equals(message))
                    {
                        Balances[pair.Key] = message;
                        balances.Add(message);
                    }
                }
            }
            return balances;
        }

        /// <summary>
        /// On account update event by Poloniex api client
        /// </summary>
        private void UpdateAccounts(PoloniexAccount account)
        {
            // Adds one to the OrdersCount the account arrived with for each cached order that has
            // the same account type.
            foreach (var key in Orders.Keys)
            {
                if (Orders[key].AccountType == account.Type)
                {
                    account.OrdersCount++;
                }
            }

            // Only the margin account gets the position count and the PnL of the cached positions
            // added to its OpenPnL.
            if (account.Type == PoloniexAccountType.Margin)
            {
                account.PositionsCount = MarginPositions.Count;
                foreach (var key in MarginPositions.Keys)
                {
                    account.OpenPnL += MarginPositions[key].PnL;
                }
            }
        }

        #endregion
    }
}
