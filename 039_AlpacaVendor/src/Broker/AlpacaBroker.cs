/*
 * Connects the trading platform to Alpaca's REST and streaming APIs and translates data in both
 * directions. Connect builds the clients and loads active equity assets (and crypto assets when
 * crypto is enabled), the account, open orders, positions and the market clock. OnConnected then
 * starts the action processor, the clock/account refresh loop and, when server positions are used,
 * a one-second positions timer. Symbol subscriptions open per-symbol streams whose updates are
 * pushed as quotes, DOM levels, marks and day bars keyed by Alpaca asset id, while trading calls
 * and trade-update events keep openOrders and openPositions in step. Connect must succeed before
 * any other member runs, because nearly all of them read the clients, account, clock or asset
 * tables it fills.
 */
using Alpaca.Markets;
using CommandLine;
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// Keeps all per-connection state in fields: asset lookups filled by Connect, subscription
    /// tables keyed by Alpaca symbol text, and order and position tables keyed by Alpaca order id
    /// and asset id strings. The platform's symbol and position ids are these asset id strings, so
    /// each incoming stream message is mapped back through assetsBySymbol before it is pushed.
    /// </summary>
    internal class AlpacaBroker : AlpacaVendor.Internal.VendorBase
    {
        #region Constants
        /// <summary>
        /// Serves three roles: the minimum change of the currency asset seeded in the constructor,
        /// the fallback tick size in CreateVariableTicks when an asset reports no PriceIncrement,
        /// and the single tick size of every option symbol built by CreateOptionSymbol.
        /// </summary>
        private const double EMPTY_VALUE_PRICE_ALPACA = 0.01;

        private const long EMPTY_VALUE_QUANTITY_ALPACA = 1;

        /// <summary>
        /// Report type id advertised by GetReportsMetaData and matched by GenerateReport to route a
        /// request to GenerateClosedPositionsReport; the two places must keep using this same
        /// constant.
        /// </summary>
        private const int CLOSED_POSITIONS_REPORT_ID = 2;
        #endregion Constants

        #region Protected Fields
        /// <summary>
        /// Created in Connect and used for stock latest-quote, latest-trade and historical
        /// requests; the null! initializer only silences nullable warnings, so the field is really
        /// null until Connect runs.
        /// </summary>
        protected IAlpacaDataClient dataClient = null!;

        /// <summary>
        /// Created in Connect and used for assets, account, clock, orders, positions, option
        /// contracts and account activities; every trading operation blocks on its async calls with
        /// .Result.
        /// </summary>
        protected IAlpacaTradingClient tradingClient = null!;

        /// <summary>
        /// Stock and option market-data stream; Connect attaches the socket open/close/error
        /// handlers before authenticating, and the stock subscription paths create their quote,
        /// trade and daily-bar subscriptions on it.
        /// </summary>
        protected IAlpacaDataStreamingClient dataStreamingClient = null!;

        /// <summary>
        /// Trading-event stream whose OnTradeUpdate feeds ProcessTradeUpdate; its open/close events
        /// drive isTradingSocketConnected.
        /// </summary>
        protected IAlpacaStreamingClient streamingClient = null!;

        /// <summary>
        /// Created only when useOptions is set, so it stays null otherwise; Disconnect disposes it
        /// with a null-conditional call.
        /// </summary>
        protected IAlpacaOptionsDataClient optionsDataClient = null!;

        /// <summary>
        /// Created only when useCrypto is set; crypto history and latest-data snapshots use it, and
        /// those paths are reached only for crypto assets, which Connect loads only under the same
        /// flag.
        /// </summary>
        protected IAlpacaCryptoDataClient cryptoDataClient = null!;

        /// <summary>
        /// Crypto stream, created only when useCrypto is set; carries crypto quotes, trades, order
        /// books and minute and daily bars.
        /// </summary>
        protected IAlpacaCryptoStreamingClient cryptoStreamingClient = null!;

        /// <summary>
        /// Only its Host is used, as the ICMP ping target in Ping; the clients themselves are built
        /// from Environment, not from this address.
        /// </summary>
        protected readonly System.Uri socketUri;

        /// <summary>
        /// Set in Connect and replaced by UpdateAccount after every processed trade update and
        /// every clock refresh; CreateAccount, CreateOpenOrder, CreateTrade and CalculatePnL read
        /// its AccountId and Currency.
        /// </summary>
        protected IAccount account = null!;

        /// <summary>
        /// Set by UpdateClock; IsOpen decides whether stock subscriptions fetch a latest-quote or
        /// latest-trade snapshot, and CreateAccount shows its open state and next open/close times.
        /// </summary>
        protected IClock clock = null!;

        /// <summary>
        /// Moment after which RefreshLoop refreshes the clock and account; UpdateClock sets it to
        /// the next market close (when open) or next open (when closed), plus ten seconds.
        /// </summary>
        private DateTime nextClockUpdate;

        /// <summary>
        /// Keyed by AssetId.ToString(), the id the platform uses for symbols and positions; holds
        /// equities and, when crypto is enabled, crypto assets, and is the lookup for
        /// subscriptions, history, orders and position closing.
        /// </summary>
        protected Dictionary<string, IAsset> assetsById;

        /// <summary>
        /// Keyed by Alpaca symbol text so stream handlers can turn the symbol on an incoming quote,
        /// trade, book or bar back into the asset id; a later asset with the same symbol overwrites
        /// an earlier one.
        /// </summary>
        protected Dictionary<string, IAsset> assetsBySymbol;

        /// <summary>
        /// Crypto assets keyed by their symbol with the separator removed; Connect and
        /// OnPositionsTimer look up position symbols in it to find the asset id, and ClosePosition
        /// checks it before sending the separator-free name.
        /// </summary>
        protected ConcurrentDictionary<string, IAsset> cryptoAssetsByPairName;

        /// <summary>
        /// Filled by GetOptionSeries with the contracts returned for an underlier and read by
        /// GetStrikes under the same underlier id.
        /// </summary>
        protected Dictionary<string, List<IOptionContract>> optionContractsByUnderlier;

        /// <summary>
        /// Filled by GetStrikes; SubscribeSymbol, UnSubscribeSymbol and SearchSymbols can resolve
        /// an option contract only after its strikes have been requested.
        /// </summary>
        protected Dictionary<string, IOptionContract> optionContractsById;

        /// <summary>
        /// Currency assets keyed by name: the constructor seeds one, Connect adds crypto base and
        /// quote currencies and the account currency, and CreateAccount, CreateTrade and
        /// CalculatePnL index it by account.Currency, which Connect guarantees is present.
        /// </summary>
        protected Dictionary<string, MessageAsset> messageAssets;

        /// <summary>
        /// Open orders keyed by OrderId string; Connect replaces it wholesale when the server
        /// reports open orders, and ProcessTradeUpdate adds, updates and removes entries as events
        /// arrive.
        /// </summary>
        protected ConcurrentDictionary<string, MessageOpenOrder> openOrders;

        /// <summary>
        /// Positions keyed by asset id string, each a snapshot with a replaceable BasePosition and
        /// a creation time; filled by Connect, updated by fills in ProcessTradeUpdate and refreshed
        /// by OnPositionsTimer.
        /// </summary>
        protected ConcurrentDictionary<string, AlpacaVendor.Internal.PositionSnapshot> openPositions;

        /// <summary>
        /// Receives each trade update as a delegate via Push; started in OnConnected and stopped in
        /// Disconnect.
        /// </summary>
        protected ActionBufferedProcessor actionProcessor;
        #endregion Protected Fields

        #region Private Fields
        /// <summary>
        /// Trade subscriptions keyed by symbol, shared by the stock and crypto paths; presence of a
        /// key is what marks a symbol as already subscribed, so a second request for it does
        /// nothing.
        /// </summary>
        private readonly ConcurrentDictionary<string, IAlpacaDataSubscription<ITrade>> tradeSubscriptions;

        /// <summary>
        /// Quote subscriptions keyed by symbol; on the stock path one entry serves both Quote and
        /// Level2 requests.
        /// </summary>
        private readonly ConcurrentDictionary<string, IAlpacaDataSubscription<IQuote>> quoteSubscriptions;

        /// <summary>
        /// Crypto order-book subscriptions keyed by symbol, created only for Level2 requests on
        /// crypto symbols.
        /// </summary>
        private readonly ConcurrentDictionary<string, IAlpacaDataSubscription<IOrderBook>> orderBookSubscriptions;

        /// <summary>
        /// Crypto minute-bar subscriptions keyed by symbol, created for Mark requests and delivered
        /// to OnMinuteBar.
        /// </summary>
        private readonly ConcurrentDictionary<string, IAlpacaDataSubscription<IBar>> minuteBarSubscriptions;

        /// <summary>
        /// Stock symbols with a Level2 request; OnQuote builds DOM levels from top-of-book quotes
        /// only for these, and a Quote unsubscribe leaves the quote stream running while the symbol
        /// is still listed here.
        /// </summary>
        private readonly HashSet<string> domSymbols;

        /// <summary>
        /// One daily-bar subscription per symbol, created on the first subscription of any type and
        /// removed only when no trade or quote subscriptions remain.
        /// </summary>
        private readonly ConcurrentDictionary<string, IAlpacaDataSubscription<IBar>> dailyBarSubscriptions;

        /// <summary>
        /// Symbols that have already received their initial DOMQuote snapshot in OnQuote; cleared
        /// with domSymbols on a Level2 unsubscribe, so the next Level2 subscription starts with a
        /// fresh snapshot.
        /// </summary>
        private readonly HashSet<string> domInitializedSymbols;

        /// <summary>
        /// Read by OnDailyBar to compute the change from the previous close; for a symbol with no
        /// entry the day bar is pushed without PreviousClose, Change or ChangePercentage.
        /// </summary>
        private readonly ConcurrentDictionary<string, double> previousCloses;

        /// <summary>
        /// Created stopped (infinite due time and period), started with a one-second period in
        /// OnConnected only when useServerPositions is set, and disposed in Disconnect.
        /// </summary>
        private readonly Timer positionsTimer;

        private readonly System.Net.NetworkInformation.Ping ping;

        /// <summary>
        /// Cancelled in Disconnect; RefreshLoop checks it before each iteration and exits once it
        /// is set.
        /// </summary>
        protected readonly CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Passed to every Create*Client call in Connect; set only by the public constructor.
        /// </summary>
        private readonly SecretKey secretKey;

        /// <summary>
        /// Market data feed set on stock latest-quote, latest-trade and historical trade and bar
        /// requests; crypto requests do not use it.
        /// </summary>
        private readonly MarketDataFeed feed;

        /// <summary>
        /// Gates creation of the options data client, the Options symbol type, option symbols in
        /// search, AvailableOptions on symbols, option positions and option trade updates.
        /// </summary>
        private readonly bool useOptions;

        /// <summary>
        /// Gates the crypto clients and crypto asset loading, the Crypto symbol type, Bar history
        /// type, crypto positions and crypto trade updates, and whether the crypto socket counts
        /// toward IsWebSocketsConnected.
        /// </summary>
        private readonly bool useCrypto;

        /// <summary>
        /// When set, the positions timer runs and CalculatePnL returns the server-reported
        /// unrealized PnL; otherwise CalculatePnL returns null.
        /// </summary>
        private readonly bool useServerPositions;

        /// <summary>
        /// Socket state flags set and cleared only by the matching SocketOpened and SocketClosed
        /// handlers and combined in IsWebSocketsConnected.
        /// </summary>
        private bool isDataSocketConnected;

        private bool isTradingSocketConnected;

        private bool isCryptoSocketConnected;

        /// <summary>
        /// Price adjustment sent only with stock historical bar requests.
        /// </summary>
        private readonly Adjustment adjustment;

        /// <summary>
        /// Starts true and is set false the first time a history request fails with a REST client
        /// error; once false, LoadHistory trims recent intraday requests by fifteen minutes.
        /// </summary>
        private bool isHistoryAvailable = true;
        #endregion Private Fields

        #region Properties
        /// <summary>
        /// All client factories go through this property, so a derived class can override it to
        /// select a different Alpaca environment.
        /// </summary>
        protected virtual IEnvironment Environment => Alpaca.Markets.Environments.Paper;

        /// <summary>
        /// True only when the data and trading sockets are open, and the crypto socket too when
        /// crypto is enabled; Ping reports failure without pinging while this is false.
        /// </summary>
        public virtual bool IsWebSocketsConnected => isDataSocketConnected && (!useCrypto || isCryptoSocketConnected) && isTradingSocketConnected;
        #endregion Properties

        #region Constructors
        /// <summary>
        /// Private constructor.
        /// </summary>
        private AlpacaBroker()
        {
            ping = new System.Net.NetworkInformation.Ping();
            assetsById = new Dictionary<string, IAsset>();
            assetsBySymbol = new Dictionary<string, IAsset>();
            cryptoAssetsByPairName = new ConcurrentDictionary<string, IAsset>();
            optionContractsByUnderlier = new Dictionary<string, List<IOptionContract>>();
            optionContractsById = new Dictionary<string, IOptionContract>();
            openOrders = new ConcurrentDictionary<string, MessageOpenOrder>();
            openPositions = new ConcurrentDictionary<string, AlpacaVendor.Internal.PositionSnapshot>();
            cancellationTokenSource = new CancellationTokenSource();
            actionProcessor = new ActionBufferedProcessor();
            // Seeds the currency asset whose id CreateSymbol and CreateOptionSymbol use as the
            // quoting currency of every non-crypto symbol; its minimum change is 0.01.
            messageAssets = new()
            {
                [a.g.낔()] = this.CreateAsset(a.g.낔(), EMPTY_VALUE_PRICE_ALPACA)
            };
            tradeSubscriptions = new ConcurrentDictionary<string, IAlpacaDataSubscription<ITrade>>();
            quoteSubscriptions = new ConcurrentDictionary<string, IAlpacaDataSubscription<IQuote>>();
            orderBookSubscriptions = new ConcurrentDictionary<string, IAlpacaDataSubscription<IOrderBook>>();
            minuteBarSubscriptions = new ConcurrentDictionary<string, IAlpacaDataSubscription<IBar>>();
            dailyBarSubscriptions = new ConcurrentDictionary<string, IAlpacaDataSubscription<IBar>>();
            domSymbols = new HashSet<string>();
            domInitializedSymbols = new HashSet<string>();
            previousCloses = new ConcurrentDictionary<string, double>();
            // The timer calls OnPositionsTimer but is not started here; OnConnected starts it.
            positionsTimer = new Timer(this.OnPositionsTimer, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
        }

        /// <summary>
        /// Base constructor.
        /// </summary>
        private AlpacaBroker(MarketDataFeed feed, Adjustment adjustment, System.Uri socketUri, bool useOption, bool useCrypto, bool useServerPositions) :
            this()
        {
            // Runs after the parameterless constructor has created every collection, the timer and
            // the processor, so all fields are ready before settings are stored.
            this.feed = feed;
            this.adjustment = adjustment;
            this.socketUri = socketUri;
            this.useOptions = false;
            this.useCrypto = useCrypto;
            this.useServerPositions = useServerPositions;
        }

        /// <summary>
        /// Public constructor.
        /// </summary>
        public AlpacaBroker(SecretKey secretKey, MarketDataFeed feed, Adjustment adjustment, System.Uri socketUri, bool useOption, bool useCrypto, bool useServerPositions) :
            this(feed, adjustment, socketUri, useOption, useCrypto, useServerPositions)
        {
            // Assigned last, after both chained constructors have run; only Connect reads it.
            this.secretKey = secretKey;
        }
        #endregion Constructors

        #region IBroker Implementation
        /// <summary>
        /// Runs synchronously, blocking on each Alpaca call with .Result, in this order: network
        /// check, client creation, asset loading, account check, stream authentication, open
        /// orders, positions and clock. Only the account fetch is wrapped in try/catch; it returns
        /// a failure on exception, null or a blocked account. Exceptions from the other calls
        /// propagate to the caller. Cancellation is checked before client creation, after stream
        /// authentication and after the clock load.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            loc._(a.g.냩(), iLogger: a.g.냗());

            var cancel = connectRequestParameters.CancellationToken;
            // Fails before any client is created when the operating system reports no network
            // interface as available.
            if (!System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._(a.g.낰(), iLogger: a.g.냗()));

            if (cancel.IsCancellationRequested) return ConnectionResult.CreateCancelled(a.g.냐());

            // Every client is built from the same secretKey through Environment; the option and
            // crypto clients only when their flags are set.
            dataClient = CreateDataClient(secretKey);
            tradingClient = CreateTradingClient(secretKey);
            dataStreamingClient = CreateDataStreamingClient(secretKey);
            streamingClient = CreateStreamingClient(secretKey);

            if (useOptions)
                optionsDataClient = CreateOptionsDataClient(secretKey);
            if (useCrypto)
            {
                cryptoDataClient = CreateCryptoDataClient(secretKey);
                cryptoStreamingClient = CreateCryptoStreamingClient(secretKey);
            }

            //전체 거래 가능(활성화) 쌍을 조회함.
            var assetsRequest = new AssetsRequest { AssetClass = AssetClass.UsEquity, AssetStatus = AssetStatus.Active, };
            // Blocks for the active US equity assets; the null check below covers both a null task
            // and an empty list, in which case assetsById stays as it was.
            var resultAssetsList = tradingClient.ListAssetsAsync(assetsRequest, cancel)?.Result;

            if (resultAssetsList != null && resultAssetsList.Count > 0)
            {
                var listAssets = resultAssetsList.ToList();

                // The list is sorted by symbol before the dictionary is built; ToDictionary throws
                // on a duplicate AssetId, and assetsById is replaced rather than merged.
                listAssets.Sort((x, y) => x.Symbol.CompareTo(y.Symbol));
                assetsById = listAssets.ToDictionary(i => i.AssetId.ToString(), i => i);

                // Builds the symbol index from the same assets, so both dictionaries describe the
                // same equity set before crypto assets are added.
                foreach (var iAsset in assetsById)
                    assetsBySymbol[iAsset.Value.Symbol] = iAsset.Value;
            }

            if (useCrypto)
            {
                // Crypto assets are merged into assetsById and assetsBySymbol so equity and crypto
                // share the same lookups, and are also indexed by separator-free pair name.
                var cryptoAssetsRequest = new AssetsRequest { AssetClass = AssetClass.Crypto, AssetStatus = AssetStatus.Active, };
                var resultCryptoAssetsList = tradingClient.ListAssetsAsync(cryptoAssetsRequest, cancel)?.Result;
                if (resultCryptoAssetsList != null && resultCryptoAssetsList.Count > 0)
                {
                    var listAssets = resultCryptoAssetsList.ToList();

                    listAssets.Sort((x, y) => x.Symbol.CompareTo(y.Symbol));

                    foreach (var asset in listAssets.ToDictionary(i => i.AssetId.ToString(), i => i))
                    {
                        assetsById[asset.Key] = asset.Value;

                        assetsBySymbol[asset.Value.Symbol] = asset.Value;

                        cryptoAssetsByPairName[this.RemoveSeparator(asset.Value.Symbol)] = asset.Value;

                        // GetBaseCurrency returns the text before the separator, or null when the
                        // symbol does not split into exactly two parts. A currency already present
                        // is not replaced, so with symbols sorted, the first pair that names it
                        // sets its minimum change from that pair's MinTradeIncrement.
                        var currencyAsset = this.GetBaseCurrency(asset.Value.Symbol);

                        if (!string.IsNullOrEmpty(currencyAsset) && !messageAssets.ContainsKey(currencyAsset))
                            messageAssets[currencyAsset] = this.CreateAsset(currencyAsset, (double)asset.Value.MinTradeIncrement.Value);

                        // The quote currency gets the same pair's MinTradeIncrement as its minimum
                        // change, and likewise only the first pair that names it creates the
                        // asset.
                        var settlementCurrencyAsset = this.GetQuoteCurrency(asset.Value.Symbol);

                        if (!string.IsNullOrEmpty(settlementCurrencyAsset) && !messageAssets.ContainsKey(settlementCurrencyAsset))
                            messageAssets[settlementCurrencyAsset] = this.CreateAsset(settlementCurrencyAsset, (double)asset.Value.MinTradeIncrement.Value);
                    }
                }
            }

            try
            {
                // .Result wraps any failure in an exception, which the catch below turns into a
                // failed connection.
                account = tradingClient.GetAccountAsync(cancel)?.Result;

                if (account == null)
                    return ConnectionResult.CreateFail(a.g.냿());

                if (account.IsAccountBlocked)
                    return ConnectionResult.CreateFail(a.g.낫());
            }
            catch (Exception)
            {
                return ConnectionResult.CreateFail(a.g.넊());
            }

            // Ensures messageAssets has the account currency, because CreateAccount, CreateTrade
            // and CalculatePnL index it by account.Currency without checking.
            if (!messageAssets.ContainsKey(account.Currency))
                messageAssets[account.Currency] = this.CreateAsset(account.Currency, 0.0001);

            // Handlers are attached before ConnectAndAuthenticateAsync so the SocketOpened events
            // raised while connecting set the connection flags.
            dataStreamingClient.SocketOpened += this.OnDataSocketOpened;
            dataStreamingClient.SocketClosed += this.OnDataSocketClosed;
            dataStreamingClient.OnError += this.OnSocketError;

            if (useCrypto)
            {
                cryptoStreamingClient.SocketOpened += this.OnCryptoSocketOpened;
                cryptoStreamingClient.SocketClosed += this.OnCryptoSocketClosed;
                cryptoStreamingClient.OnError += this.OnSocketError;
            }

            // Order events from the trading stream go to ProcessTradeUpdate, which keeps
            // openOrders and openPositions current.
            streamingClient.OnTradeUpdate += this.OnTradeUpdate;
            streamingClient.SocketOpened += this.OnTradingSocketOpened;
            streamingClient.SocketClosed += this.OnTradingSocketClosed;
            streamingClient.OnError += this.OnSocketError;

            // Each stream is authenticated in turn; only an Unauthorized status fails the
            // connection, any other status lets it continue to the next stream.
            var auth = dataStreamingClient.ConnectAndAuthenticateAsync(cancel).Result;
            if (auth == AuthStatus.Unauthorized)
                return ConnectionResult.CreateFail(a.g.냃());

            auth = streamingClient.ConnectAndAuthenticateAsync(cancel).Result;
            if (auth == AuthStatus.Unauthorized)
                return ConnectionResult.CreateFail(a.g.냃());

            if (useCrypto)
            {
                auth = cryptoStreamingClient.ConnectAndAuthenticateAsync(cancel).Result;
                if (auth == AuthStatus.Unauthorized)
                    return ConnectionResult.CreateFail(a.g.냃());
            }

            if (cancel.IsCancellationRequested) return ConnectionResult.CreateCancelled(a.g.냐());

            // RollUpNestedOrders returns bracket and OTO children inside their parent's Legs,
            // which CreateOpenOrder turns into stop-loss and take-profit holders.
            var result = tradingClient.ListOrdersAsync(new()
            {
                OrderStatusFilter = OrderStatusFilter.Open,
                RollUpNestedOrders = true
            }, cancel)?.Result;

            // The dictionary is replaced only when the server reports at least one open order;
            // ToOpenOrder adapts CreateOpenOrder to the value selector.
            if (result.Count > 0)
                openOrders = new ConcurrentDictionary<string, MessageOpenOrder>(
                     result.ToDictionary(i => i.OrderId.ToString(), this.ToOpenOrder));

            // Equity positions are keyed by their own AssetId. A crypto position is stored under
            // the id of the crypto asset found by its symbol in cryptoAssetsByPairName, and is
            // skipped if none matches. Option positions are kept only when useOptions is set. The
            // creation time is default, so their OpenTime stays unset.
            var positions = tradingClient.ListPositionsAsync(cancel).Result;

            if (positions.Count > 0)
                foreach (var alpacaPosition in positions)
                {
                    if (alpacaPosition.AssetClass == AssetClass.UsEquity)
                        openPositions[alpacaPosition.AssetId.ToString()] = new(alpacaPosition, default);

                    if (alpacaPosition.AssetClass == AssetClass.Crypto && useCrypto && cryptoAssetsByPairName.TryGetValue(alpacaPosition.Symbol, out var asset))
                        openPositions[asset.AssetId.ToString()] = new(alpacaPosition, default);

                    if (alpacaPosition.AssetClass == AssetClass.UsOption && useOptions)
                        openPositions[alpacaPosition.AssetId.ToString()] = new(alpacaPosition, default);
                }

            // Loads the clock last; UpdateClock also sets nextClockUpdate, which decides when
            // RefreshLoop first refreshes.
            this.UpdateClock(cancel);

            if (cancel.IsCancellationRequested) return ConnectionResult.CreateCancelled(a.g.냐());

            return ConnectionResult.CreateSuccess(a.g.냐());
        }

        public override void OnConnected(CancellationToken token)
        {
            // Starts the processor that ProcessTradeUpdate pushes to; updates pushed before this
            // call are handed over before it is started.
            actionProcessor.Start();

            // RefreshLoop loops with Thread.Sleep until the token source is cancelled, so it
            // occupies a thread-pool thread for the life of the connection.
            Task.Factory.StartNew(this.RefreshLoop);

            if (useServerPositions)
                positionsTimer?.Change(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1));
        }

        /// <summary>
        /// Disposes the REST clients and the positions timer, stops the action processor and
        /// cancels RefreshLoop. Each stream is then disconnected, its handlers detached and the
        /// stream disposed. Null-conditional calls and null checks skip clients that Connect never
        /// created, such as the option and crypto clients when those flags are off.
        /// </summary>
        public override void Disconnect()
        {
            dataClient?.Dispose();
            tradingClient?.Dispose();
            optionsDataClient?.Dispose();
            cryptoDataClient?.Dispose();
            positionsTimer?.Dispose();

            actionProcessor?.Stop();

            cancellationTokenSource?.Cancel();

            if (dataStreamingClient is not null)
            {
                dataStreamingClient.DisconnectAsync();
                dataStreamingClient.SocketOpened -= this.OnDataSocketOpened;
                dataStreamingClient.SocketClosed -= this.OnDataSocketClosed;
                dataStreamingClient.OnError -= this.OnSocketError;
                dataStreamingClient.Dispose();
            }

            if (streamingClient is not null)
            {
                streamingClient.DisconnectAsync();
                streamingClient.OnTradeUpdate -= this.OnTradeUpdate;
                streamingClient.OnError -= this.OnSocketError;
                streamingClient.SocketClosed -= this.OnTradingSocketClosed;
                streamingClient.SocketOpened -= this.OnTradingSocketOpened;
                streamingClient.Dispose();
            }

            if (cryptoStreamingClient is not null)
            {
                cryptoStreamingClient.DisconnectAsync();
                cryptoStreamingClient.SocketOpened -= this.OnCryptoSocketOpened;
                cryptoStreamingClient.SocketClosed -= this.OnCryptoSocketClosed;
                cryptoStreamingClient.OnError -= this.OnSocketError;
                cryptoStreamingClient.Dispose();
            }
        }

        /// <summary>
        /// Fails at once, without sending a packet, when any required socket is down. Otherwise it
        /// sends an ICMP echo to the socket host and reports the round-trip time. A non-success
        /// reply or an exception is logged and the result stays Fail.
        /// </summary>
        public override PingResult Ping()
        {
            var pingResult = new PingResult
            {
                State = PingEnum.Fail
            };

            if (!this.IsWebSocketsConnected)
            {
                Core.Instance.Loggers.Log(a.g.냒());

                return pingResult;
            }

            try
            {
                var pingReply = ping.Send(socketUri.Host);

                if (pingReply != null && pingReply.Status == System.Net.NetworkInformation.IPStatus.Success)
                {
                    pingResult.PingTime = TimeSpan.FromMilliseconds(pingReply.RoundtripTime);
                    pingResult.State = PingEnum.Ok;
                }
                else
                {
                    Core.Instance.Loggers.Log(a.g.넇());
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            return pingResult;
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // Returns a single account built from the cached account field, which UpdateAccount
            // refreshes after trade updates and clock refreshes.
            return new MessageAccount[]
            {
                this.CreateAccount(account)
            };
        }

        /// <summary>
        /// Returns five global rules, then per-symbol overrides. The first global value is false
        /// when the account is trading-blocked or trading is suspended by the user; the other four
        /// are fixed. Each non-tradable asset gets the first rule set to false for its id. Each
        /// crypto asset additionally gets five rules set to false.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var result = new List<MessageRule>()
            {
                new()
                {
                    Name = a.g.냾(),
                    Value = !account.IsTradingBlocked && !account.TradeSuspendedByUser
                },

                new()
                {
                    Name = a.g.낖(),
                    Value = true
                },

                new()
                {
                    Name = a.g.넃(),
                    Value = false
                },

                new()
                {
                    Name = a.g.냔(),
                    Value = true
                },

                new()
                {
                    Name = a.g.냦(),
                    Value = true
                }
            };

            // Covers every loaded asset, equity and crypto alike; option contracts are not in
            // assetsById and get no per-symbol rules.
            foreach (var asset in assetsById.Values)
            {
                if (!asset.IsTradable)
                    result.Add(new()
                    {
                        SymbolId = asset.AssetId.ToString(),
                        Value = false,
                        Name = a.g.냾()
                    });

                if (asset.Class == AssetClass.Crypto)
                    result.AddRange(new[]
                    {
                        new MessageRule
                        {
                            SymbolId = asset.AssetId.ToString(),
                            Value = false,
                            Name = a.g.냳()
                        },

                        new()
                        {
                            SymbolId = asset.AssetId.ToString(),
                            Value = false,
                            Name = a.g.낖()
                        },

                        new()
                        {
                            SymbolId = asset.AssetId.ToString(),
                            Value = false,
                            Name = a.g.냔()
                        },

                        new()
                        {
                            SymbolId = asset.AssetId.ToString(),
                            Value = false,
                            Name = a.g.넃()
                        },

                        new()
                        {
                            SymbolId = asset.AssetId.ToString(),
                            Value = false,
                            Name = a.g.넋()
                        }
                    });
            }

            return result;
        }

        public override bool AllowNonFixedList => true;

        /// <summary>
        /// Equities are always listed; Options and Crypto are added only under their flags.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            var result = new List<SymbolType>
            {
                SymbolType.Equities
            };

            if (useOptions)
                result.Add(SymbolType.Options);

            if (useCrypto)
                result.Add(SymbolType.Crypto);

            return new()
            {
                SymbolTypes = result
            };
        }

        /// <summary>
        /// Matches case-insensitively by upper-casing both the filter and each symbol and testing
        /// for a substring, so an empty filter matches everything. Only option contracts already
        /// registered by GetStrikes can appear in the results.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            string filter = requestParameters.FilterName.ToUpper();

            IEnumerable<MessageSymbolInfo> result = assetsById.Values
                .Where(i => i.Symbol.ToUpper().Contains(filter))
                .Select(this.CreateSymbol);

            if (useOptions)
                result = result.Concat(optionContractsById.Values
                    .Where(i => i.Symbol.ToUpper().Contains(filter))
                    .Select(this.CreateOptionSymbol));

            return result.ToList();
        }

        /// <summary>
        /// Builds a platform symbol for every loaded asset, crypto included when it was loaded.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return assetsById.Values
                .Select(this.ToSymbol)
                .ToList();
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            //Uses a static, predefined list of exchanges.
            return AlpacaTables.Exchanges.Values
                .Select(i => new MessageExchange
                {
                    Id = i.Id.ToString(),
                    ExchangeName = i.ShortName,
                    SortIndex = i.Id
                })
                .ToList();
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // Returns the currency assets collected in messageAssets by the constructor and
            // Connect.
            return messageAssets.Values.ToArray() ?? base.GetAssets(token);
        }

        /// <summary>
        /// Fetches the underlier's option contracts from the trading client and groups them by
        /// expiration date, one series per date. Each series id is the underlier id, a separator
        /// and the date text, and its expiration is midnight of that date. The contracts are stored
        /// under the underlier id so GetStrikes can return them. Unknown underliers and empty
        /// results fall back to the base implementation.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            if (assetsById.TryGetValue(requestParameters.UnderlierId, out var alpacaAsset))
            {
                var request = new OptionContractsRequest(alpacaAsset.Symbol);
                var options = tradingClient.ListOptionContractsAsync(request, requestParameters.CancellationToken)?.Result;
                if (options == null || options.Items.Count == 0)
                    return base.GetOptionSeries(requestParameters);

                var series = new List<MessageOptionSerie>();

                foreach (var optionsByDate in options.Items
                             .GroupBy(i => i.ExpirationDate, i => i))
                {
                    var serie = new MessageOptionSerie
                    {
                        ExchangeId = alpacaAsset.Exchange.GetDescription(),
                        ExpirationDate = optionsByDate.Key.ToDateTime(TimeOnly.MinValue),
                        UnderlierId = requestParameters.UnderlierId,
                        Id = requestParameters.UnderlierId + a.g.냍() + optionsByDate.Key.ToString(),
                    };

                    optionContractsByUnderlier.Add(requestParameters.UnderlierId, optionsByDate.ToList());

                    series.Add(serie);
                }
                return series;
            }

            return base.GetOptionSeries(requestParameters);
        }

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            // Only underliers already handled by GetOptionSeries have contracts here; any other id
            // falls back to the base implementation.
            if (optionContractsByUnderlier.TryGetValue(requestParameters.UnderlierId, out var alpacaOptions))
            {
                var list = new List<MessageSymbolInfo>();

                foreach (var option in alpacaOptions)
                {
                    // Registering each contract by ContractId is what later lets SubscribeSymbol
                    // and SearchSymbols resolve option ids.
                    optionContractsById.Add(option.ContractId.ToString(), option);

                    list.Add(this.CreateOptionSymbol(option).Cast<MessageSymbolInfo>());
                }

                return list;
            }

            return base.GetStrikes(requestParameters);
        }

        /// <summary>
        /// Resolves the id first as an asset (equity or crypto), then as a registered option
        /// contract; unknown ids are ignored. Crypto goes to the crypto stream and everything else
        /// to the data stream. Each subscription type for a symbol also ensures one daily-bar
        /// subscription, created only once, so day bars flow while the symbol is subscribed.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var isEquity = assetsById.TryGetValue(parameters.SymbolId, out var asset);
            var isOption = optionContractsById.TryGetValue(parameters.SymbolId, out var option);
            if (!isEquity && !isOption)
                return;

            var (assetClass, symbol) = isEquity
                ? (asset.Class, asset.Symbol)
                : (AssetClass.UsOption, option.Symbol);
            if (assetClass == AssetClass.Crypto)
            {
                this.SubscribeCryptoData(parameters.SubscribeType, symbol, parameters.CancellationToken);
                if (!dailyBarSubscriptions.ContainsKey(symbol))
                {
                    var barSubscription = cryptoStreamingClient.GetDailyBarSubscription(symbol);
                    dailyBarSubscriptions[symbol] = barSubscription;
                    barSubscription.Received += this.OnDailyBar;
                    cryptoStreamingClient.SubscribeAsync(barSubscription, parameters.CancellationToken);
                }
            }
            else
            {
                this.SubscribeStockData(parameters.SubscribeType, symbol, assetClass, parameters.CancellationToken);
                if (!dailyBarSubscriptions.ContainsKey(symbol))
                {
                    var barSubscription = dataStreamingClient.GetDailyBarSubscription(symbol);
                    dailyBarSubscriptions[symbol] = barSubscription;
                    barSubscription.Received += this.OnDailyBar;
                    dataStreamingClient.SubscribeAsync(barSubscription, parameters.CancellationToken);
                }
            }
        }

        /// <summary>
        /// Removes the type-specific subscription, then drops the daily-bar subscription only when
        /// the trade and quote tables are empty across all symbols. For example, with quotes on two
        /// stocks, unsubscribing one of them keeps its daily bar because the other quote entry
        /// remains.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var isEquity = assetsById.TryGetValue(parameters.SymbolId, out var asset);
            var isOption = optionContractsById.TryGetValue(parameters.SymbolId, out var option);
            if (!isEquity && !isOption)
                return;

            var (assetClass, symbol) = isEquity ? (asset.Class, asset.Symbol) : (AssetClass.UsOption, option.Symbol);
            if ((isEquity ? asset.Class : AssetClass.UsOption) == AssetClass.Crypto)
            {
                this.UnsubscribeCryptoData(parameters.SubscribeType, symbol);
                if (!tradeSubscriptions.Any() && !quoteSubscriptions.Any() && dailyBarSubscriptions.TryRemove(symbol, out var subscription))
                {
                    cryptoStreamingClient.UnsubscribeAsync(subscription);
                    subscription.Received -= this.OnDailyBar;
                }
            }
            else
            {
                this.UnsubscribeStockData(parameters.SubscribeType, symbol);
                if (!tradeSubscriptions.Any() && !quoteSubscriptions.Any() && dailyBarSubscriptions.TryRemove(symbol, out var subscription))
                {
                    dataStreamingClient.UnsubscribeAsync(subscription);
                    subscription.Received -= this.OnDailyBar;
                }
            }
        }

        /// <summary>
        /// Quote and Level2 share one quote stream per symbol, and it is opened only for equities.
        /// Level2 adds the symbol to domSymbols so OnQuote derives DOM levels from the quotes. Last
        /// opens a trade stream for equities and options.
        /// </summary>
        private void SubscribeStockData(
            SubscribeQuoteType type,
            string symbol,
            AssetClass assetClass,
            CancellationToken token)
        {
            switch (type)
            {
                case SubscribeQuoteType.Quote:
                case SubscribeQuoteType.Level2:
                    if (!quoteSubscriptions.ContainsKey(symbol) && assetClass == AssetClass.UsEquity)
                    {
                        var quoteSubscription = dataStreamingClient.GetQuoteSubscription(symbol);
                        quoteSubscriptions[symbol] = quoteSubscription;
                        quoteSubscription.Received += this.OnQuote;
                        dataStreamingClient.SubscribeAsync(quoteSubscription, token);

                        try
                        {
                            // While the market is open, the latest quote is fetched and handed to
                            // OnQuote so the platform has a value before the first stream update;
                            // failures are reported through OnSubscriptionError.
                            if (clock.IsOpen)
                            {
                                var latestQuoteRequest = new LatestMarketDataRequest(symbol)
                                {
                                    Feed = feed
                                };
                                var latestQuote = dataClient.GetLatestQuoteAsync(latestQuoteRequest, token)?.Result;
                                if (latestQuote != null)
                                    this.OnQuote(latestQuote);
                            }
                        }
                        catch (Exception e)
                        {
                            this.OnSubscriptionError(symbol, type, e);
                        }
                    }
                    // Runs even when the quote stream already existed, so a Level2 request on an
                    // already-quoted symbol still turns on DOM output.
                    if (type == SubscribeQuoteType.Level2 && !domSymbols.Contains(symbol))
                        domSymbols.Add(symbol);
                    return;

                case SubscribeQuoteType.Last:
                    if (!tradeSubscriptions.ContainsKey(symbol))
                    {
                        var tradeSubscription = dataStreamingClient.GetTradeSubscription(symbol);
                        tradeSubscriptions[symbol] = tradeSubscription;
                        tradeSubscription.Received += this.OnTrade;
                        dataStreamingClient.SubscribeAsync(tradeSubscription, token);
                        // The latest-trade snapshot is skipped for options and taken for other
                        // symbols only while the market is open; the trade stream is opened either
                        // way.
                        if (assetClass != AssetClass.UsOption)
                        {
                            try
                            {
                                if (clock.IsOpen)
                                {
                                    var latestTradeRequest = new LatestMarketDataRequest(symbol)
                                    {
                                        Feed = feed
                                    };
                                    var latestTrade = dataClient.GetLatestTradeAsync(latestTradeRequest, token)?.Result;
                                    if (latestTrade != null)
                                        this.OnTrade(latestTrade);
                                }
                            }
                            catch (Exception e)
                            {
                                this.OnSubscriptionError(symbol, type, e);
                            }
                        }
                    }
                    return;
            }
        }

        /// <summary>
        /// Quote removes the table entry and unsubscribes the stream only when the symbol has no
        /// Level2 request. Level2 only clears the DOM flags, leaving the quote stream to the Quote
        /// unsubscribe. Last removes and unsubscribes the trade stream.
        /// </summary>
        private void UnsubscribeStockData(
            SubscribeQuoteType type,
            string symbol)
        {
            switch (type)
            {
                case SubscribeQuoteType.Quote:
                    if (quoteSubscriptions.TryRemove(symbol, out var quoteSubscription) && !domSymbols.Contains(symbol))
                    {
                        dataStreamingClient.UnsubscribeAsync(quoteSubscription);
                        quoteSubscription.Received -= this.OnQuote;
                    }
                    return;

                case SubscribeQuoteType.Level2:
                    domSymbols.Remove(symbol);
                    domInitializedSymbols.Remove(symbol);
                    return;

                case SubscribeQuoteType.Last:
                    if (tradeSubscriptions.TryRemove(symbol, out var tradeSubscription))
                    {
                        dataStreamingClient.UnsubscribeAsync(tradeSubscription);
                        tradeSubscription.Received -= this.OnTrade;
                    }
                    return;
            }
        }

        /// <summary>
        /// Crypto supports four types: Quote, Last, Level2 as a real order-book stream, and Mark as
        /// minute bars. Each creates its stream once per symbol. Quote, Last and Level2 then fetch
        /// a latest-value snapshot through the list endpoints without the market-clock check used
        /// for stocks; snapshot errors go to OnSubscriptionError.
        /// </summary>
        private void SubscribeCryptoData(
            SubscribeQuoteType type,
            string symbol,
            CancellationToken token)
        {
            switch (type)
            {
                case SubscribeQuoteType.Quote:
                    if (!quoteSubscriptions.ContainsKey(symbol))
                    {
                        var quoteSubscription = cryptoStreamingClient.GetQuoteSubscription(symbol);
                        quoteSubscriptions[symbol] = quoteSubscription;
                        quoteSubscription.Received += this.OnQuote;
                        cryptoStreamingClient.SubscribeAsync(quoteSubscription, token);

                        try
                        {
                            var latestQuoteRequest = new LatestDataListRequest(new[] { symbol });
                            var latestQuote = cryptoDataClient.ListLatestQuotesAsync(latestQuoteRequest, token)?.Result;
                            // The list request is keyed by symbol, so the snapshot is used only
                            // when the response has a non-null entry for this exact symbol.
                            if (latestQuote != null && latestQuote.TryGetValue(symbol, out var quote) && quote != null)
                                this.OnQuote(quote);
                        }
                        catch (Exception e)
                        {
                            this.OnSubscriptionError(symbol, type, e);
                        }
                    }
                    return;

                case SubscribeQuoteType.Last:
                    if (!tradeSubscriptions.ContainsKey(symbol))
                    {
                        var tradeSubscription = cryptoStreamingClient.GetTradeSubscription(symbol);
                        tradeSubscriptions[symbol] = tradeSubscription;
                        tradeSubscription.Received += this.OnTrade;
                        cryptoStreamingClient.SubscribeAsync(tradeSubscription, token);

                        try
                        {
                            var latestTradeRequest = new LatestDataListRequest(new[] { symbol });
                            var latestTrade = cryptoDataClient.ListLatestTradesAsync(latestTradeRequest, token)?.Result;
                            if (latestTrade != null && latestTrade.TryGetValue(symbol, out var trade) && trade != null)
                                this.OnTrade(trade);
                        }
                        catch (Exception e)
                        {
                            this.OnSubscriptionError(symbol, type, e);
                        }
                    }
                    return;

                case SubscribeQuoteType.Level2:
                    if (!orderBookSubscriptions.TryGetValue(symbol, out _))
                    {
                        var orderBookSubscription = cryptoStreamingClient.GetOrderBookSubscription(symbol);
                        orderBookSubscriptions[symbol] = orderBookSubscription;
                        orderBookSubscription.Received += this.OnOrderBook;
                        cryptoStreamingClient.SubscribeAsync(orderBookSubscription, token);

                        try
                        {
                            var latestOrderBookRequest = new LatestOrderBooksRequest(new[] { symbol });
                            var latestOrderBook = cryptoDataClient.ListLatestOrderBooksAsync(latestOrderBookRequest, token)?.Result;
                            if (latestOrderBook != null && latestOrderBook.TryGetValue(symbol, out var orderBook) && orderBook != null)
                                this.OnOrderBook(orderBook);
                        }
                        catch (Exception e)
                        {
                            this.OnSubscriptionError(symbol, type, e);
                        }
                    }
                    return;

                // Minute bars are not snapshotted; OnMinuteBar splits each bar into four Mark
                // messages.
                case SubscribeQuoteType.Mark:
                    if (!minuteBarSubscriptions.ContainsKey(symbol))
                    {
                        var barSubscription = cryptoStreamingClient.GetMinuteBarSubscription(symbol);
                        minuteBarSubscriptions[symbol] = barSubscription;
                        barSubscription.Received += this.OnMinuteBar;
                        cryptoStreamingClient.SubscribeAsync(barSubscription, token);
                    }
                    return;
            }
        }

        /// <summary>
        /// Mirrors SubscribeCryptoData: removes and unsubscribes the stream for the requested type.
        /// The daily-bar cleanup at the end is the same whole-table check used by
        /// UnSubscribeSymbol.
        /// </summary>
        private void UnsubscribeCryptoData(
            SubscribeQuoteType type,
            string symbol)
        {
            switch (type)
            {
                case SubscribeQuoteType.Quote:
                    if (quoteSubscriptions.TryRemove(symbol, out var quoteSubscription))
                    {
                        cryptoStreamingClient.UnsubscribeAsync(quoteSubscription);
                        quoteSubscription.Received -= this.OnQuote;
                    }
                    break;

                case SubscribeQuoteType.Last:
                    if (tradeSubscriptions.TryRemove(symbol, out var tradeSubscription))
                    {
                        cryptoStreamingClient.UnsubscribeAsync(tradeSubscription);
                        tradeSubscription.Received -= this.OnTrade;
                    }
                    break;

                case SubscribeQuoteType.Level2:
                    if (orderBookSubscriptions.TryRemove(symbol, out var orderBookSubscription))
                    {
                        cryptoStreamingClient.UnsubscribeAsync(orderBookSubscription);
                        orderBookSubscription.Received -= this.OnOrderBook;
                    }
                    break;

                case SubscribeQuoteType.Mark:
                    if (minuteBarSubscriptions.TryRemove(symbol, out var barSubscription))
                    {
                        cryptoStreamingClient.UnsubscribeAsync(barSubscription);
                        barSubscription.Received -= this.OnMinuteBar;
                    }
                    break;
            }

            if (!tradeSubscriptions.Any() && !quoteSubscriptions.Any() && dailyBarSubscriptions.TryRemove(symbol, out var subscription))
            {
                cryptoStreamingClient.UnsubscribeAsync(subscription);
                subscription.Received -= this.OnDailyBar;
            }
        }

        /// <summary>
        /// Tick history is offered as Last only; time aggregation is offered as Last, plus Bar when
        /// crypto is enabled. The periods are the keys of AlpacaTables.BarTimeFrames, which
        /// LoadHistoryRange indexes by period, so only advertised periods are looked up. Tick
        /// downloads are requested in three-hour steps.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var allowedHistoryTypes = new List<HistoryType>
            {
                HistoryType.Last
            };

            if (useCrypto)
                allowedHistoryTypes.Add(HistoryType.Bar);

            return new()
            {
                AllowedAggregations = new[]
                {
                    a.g.냉(),

                    a.g.냰()
                },

                AllowedPeriodsHistoryAggregationTime = AlpacaTables.BarTimeFrames.Select(i => i.Key).ToArray(),
                AllowedHistoryTypesHistoryAggregationTime = allowedHistoryTypes.ToArray(),
                AllowedHistoryTypesHistoryAggregationTick = new[]
                {
                    HistoryType.Last
                },

                DownloadingStep_Tick = TimeSpan.FromHours(3),
                BuildUncompletedBars = true
            };
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var result = new List<IHistoryItem>();

            var fromTime = requestParameters.FromTime;
            var toTime = requestParameters.ToTime;
            // The trim applies only after a history failure has cleared isHistoryAvailable, and
            // only to tick requests or bars shorter than an hour whose end falls within the last
            // fifteen minutes.
            var delayed = (requestParameters.Aggregation is not HistoryAggregationTime historyAggregationTime ||
                           historyAggregationTime.Period < Period.HOUR1) &&
                          Core.Instance.TimeUtils.DateTimeUtcNow.AddMinutes(-15) <= toTime && !isHistoryAvailable;

            // Example: now 10:05 and toTime 10:00, so 9:50 is not after 10:00 and toTime becomes
            // 9:45; a request starting at 9:50 then returns an empty list.
            if (delayed)
                toTime = toTime.AddMinutes(-15);

            if (fromTime >= toTime)
                return result;

            result.AddRange(this.LoadHistoryRange(requestParameters, fromTime, toTime));

            if (delayed && isHistoryAvailable)
                result.AddRange(this.LoadHistoryRange(requestParameters, toTime, requestParameters.ToTime));

            return result;
        }

        /// <summary>
        /// Returns an empty list for unknown symbols. Otherwise it loads pages of trades or bars
        /// for the asset's symbol from the stock or crypto client. Each next page starts from the
        /// last timestamp of the previous one, and loading stops when no page token is returned, a
        /// page is empty or a call fails.
        /// </summary>
        protected virtual IList<IHistoryItem> LoadHistoryRange(HistoryRequestParameters requestParameters, DateTime fromTime, DateTime toTime)
        {
            var result = new List<IHistoryItem>();

            if (!assetsById.TryGetValue(requestParameters.SymbolId, out var alpacaAsset))
                return result;

            string currenciesPair = alpacaAsset.Symbol;

            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick historyAggregationTick:
                    // Tick history supports only the Last type; any other tick type returns
                    // nothing.
                    if (historyAggregationTick.HistoryType != HistoryType.Last)
                        return result;

                    bool next = true;

                    while (next)
                    {
                        IMultiPage<ITrade> response = null;

                        try
                        {
                            if (alpacaAsset.Class != AssetClass.Crypto)
                            {
                                var hBarsRequest = new HistoricalTradesRequest(currenciesPair, fromTime, toTime)
                                {
                                    Feed = feed
                                };
                                response = dataClient.GetHistoricalTradesAsync(hBarsRequest,
                                    requestParameters.CancellationToken)?.Result;
                            }
                            else
                            {
                                var hBarsRequest = new HistoricalCryptoTradesRequest(currenciesPair, fromTime, toTime);
                                response = cryptoDataClient.GetHistoricalTradesAsync(hBarsRequest,
                                    requestParameters.CancellationToken)?.Result;
                            }
                        }
                        catch (Exception ex)
                        {
                            // .Result wraps the REST error, so it is found as the inner exception;
                            // it is reported, history is marked unavailable and the items loaded
                            // so far are returned. Other exceptions leave response null, and the
                            // check below ends the loop.
                            if (ex.InnerException is RestClientErrorException restClientErrorException)
                            {
                                base.PushMessage(MessageDealTicket.CreateRefuseDealTicket($"{a.g.넆()}{currenciesPair}", restClientErrorException.Message));

                                isHistoryAvailable = false;

                                return result;
                            }
                        }

                        if (response == null || response.Items.Count == 0)
                            return result;

                        // The request names one symbol, so only the first entry of the
                        // symbol-keyed Items is read.
                        var hTradesNodes = response.Items.FirstOrDefault();

                        if (hTradesNodes.Value.Count == 0)
                            return result;

                        foreach (var bar in hTradesNodes.Value)
                            result.Add(new HistoryItemLast
                            {
                                Price = (double)bar.Price,
                                Volume = (double)bar.Size,
                                TicksLeft = bar.TimestampUtc.Ticks,
                            });

                        next = !string.IsNullOrEmpty(response.NextPageToken);

                        // The next request begins at the last trade's timestamp instead of using
                        // the page token itself.
                        if (next)
                            fromTime = hTradesNodes.Value.Last().TimestampUtc;
                    }
                    break;

                case HistoryAggregationTime historyAggregationTime:
                    // Stocks accept only Last-type time aggregation and return nothing otherwise;
                    // crypto accepts only Bar and pushes a refusal message otherwise.
                    if (alpacaAsset.Class != AssetClass.Crypto && historyAggregationTime.HistoryType != HistoryType.Last)
                        return result;

                    if (alpacaAsset.Class == AssetClass.Crypto && historyAggregationTime.HistoryType != HistoryType.Bar)
                    {
                        base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(a.g.냨()));

                        return result;
                    }

                    next = true;

                    // The dictionary indexer throws for a period that is not in the table.
                    var timeFrame = AlpacaTables.BarTimeFrames[historyAggregationTime.Period];

                    while (next)
                    {
                        // Also ends paging once the advancing fromTime reaches the end of the
                        // range.
                        if (fromTime >= toTime)
                            return result;

                        IMultiPage<IBar> response = null;

                        try
                        {
                            if (alpacaAsset.Class != AssetClass.Crypto)
                            {
                                var hBarsRequest = new HistoricalBarsRequest(currenciesPair, fromTime, toTime, timeFrame)
                                {
                                    Feed = feed,
                                    Adjustment = adjustment
                                };
                                response = dataClient.GetHistoricalBarsAsync(hBarsRequest,
                                    requestParameters.CancellationToken)?.Result;
                            }
                            else
                            {
                                var hBarsRequest = new HistoricalCryptoBarsRequest(currenciesPair, fromTime, toTime, timeFrame);
                                response = cryptoDataClient.GetHistoricalBarsAsync(hBarsRequest,
                                    requestParameters.CancellationToken)?.Result;
                            }
                        }
                        catch (Exception ex)
                        {
                            if (ex.InnerException is RestClientErrorException restClientErrorException)
                            {
                                base.PushMessage(MessageDealTicket.CreateRefuseDealTicket($"{a.g.넆()}{currenciesPair}", restClientErrorException.Message));

                                isHistoryAvailable = false;

                                return result;
                            }
                        }

                        if (response == null || response.Items.Count == 0)
                            return result;

                        var hBarsNodes = response.Items.FirstOrDefault();
                        if (hBarsNodes.Value.Count == 0)
                            return result;

                        // Each Alpaca bar becomes one bar item, with the trade count carried in
                        // Ticks and the bar's UTC start time in TicksLeft.
                        foreach (IBar bar in hBarsNodes.Value)
                            result.Add(new HistoryItemBar
                            {
                                Close = (double)bar.Close,
                                High = (double)bar.High,
                                Low = (double)bar.Low,
                                Open = (double)bar.Open,
                                Volume = (double)bar.Volume,
                                TicksLeft = bar.TimeUtc.Ticks,
                                Ticks = (long)bar.TradeCount,
                            });

                        next = !string.IsNullOrEmpty(response.NextPageToken);

                        if (next)
                            fromTime = hBarsNodes.Value.Last().TimeUtc;
                    }
                    break;
            }

            return result;
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            // Returns a snapshot of the open-order table kept current by Connect and
            // ProcessTradeUpdate.
            return this.openOrders.Values.ToList();
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            // Builds one platform position per snapshot, keyed by asset id; OpenTime is set only
            // for snapshots created by a fill.
            var response = new List<MessageOpenPosition>();

            foreach (var position in this.openPositions)
                response.Add(this.CreateOpenPosition(position.Key, position.Value));

            return response;
        }

        /// <summary>
        /// Returns PnL only when server positions are used, the position id is known and the server
        /// reports an unrealized PnL. The gross value is in the account currency, with the
        /// percentage added when the server provides it; every other case returns null.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!useServerPositions)
                return null;

            if (!string.IsNullOrEmpty(parameters.PositionId) &&
                this.openPositions.TryGetValue(parameters.PositionId, out var alpacaPosition) &&
                alpacaPosition.BasePosition.UnrealizedProfitLoss.HasValue)
            {
                var pnl = new PnL
                {
                    GrossPnL = new()
                    {
                        AssetID = this.messageAssets[this.account.Currency].Id,
                        Value = (double)alpacaPosition.BasePosition.UnrealizedProfitLoss.Value
                    }
                };

                if (alpacaPosition.BasePosition.UnrealizedProfitLossPercent.HasValue)
                    pnl.GrossPnL.ValuePercent = (double)alpacaPosition.BasePosition.UnrealizedProfitLossPercent.Value;

                return pnl;
            }

            return null;
        }


        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            // Asks for orders of every status with nested legs rolled up and keeps those whose
            // UpdatedAtUtc lies within From..To inclusive; an order without UpdatedAtUtc fails
            // both lifted comparisons and is excluded.
            var result = this.tradingClient.ListOrdersAsync(new()
            {
                OrderStatusFilter = OrderStatusFilter.All,
                RollUpNestedOrders = true,
            },
            parameters.CancellationToken)?.Result;

            if (result.Count > 0)
                return result
                    .Where(i => i.UpdatedAtUtc <= parameters.To && i.UpdatedAtUtc >= parameters.From)
                    .Select(this.CreateOrderHistory)
                    .ToList();

            return new List<MessageOrderHistory>();
        }

        /// <summary>
        /// Trades are kept in local storage only; the platform is told it cannot reload them from
        /// the server.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return new()
            {
                AllowLocalStorage = true,
                AllowReloadFromServer = false
            };
        }

        /// <summary>
        /// Validates the symbol and order type, builds an Alpaca order request from the platform
        /// parameters and posts it. When the response status is PendingNew, New or Accepted, it
        /// records the order through ProcessTradeUpdate and reports success; any other status keeps
        /// the default error result. Exceptions become an error carrying their message.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            if (!assetsById.TryGetValue(parameters.Symbol.Id, out var symbolInfo))
                return TradingOperationResult.CreateError(parameters.RequestId, a.g.냺());

            // Crypto stop-limit orders are refused here, before any request is sent.
            if (symbolInfo.Class == AssetClass.Crypto
                && parameters.OrderType.Behavior == OrderTypeBehavior.StopLimit)
                return TradingOperationResult.CreateError(parameters.RequestId, a.g.낳());

            // A limit price is sent only for limit and stop-limit (the ids AlpacaConversions gives them), and
            // not when it is NaN; stop price is taken from the trigger price for stop and stop-limit.
            decimal? price = (parameters.OrderTypeId == a.g.넁()
                || parameters.OrderTypeId == a.g.넏())
                && !double.IsNaN(parameters.Price)
                    ? (decimal)parameters.Price
                    : null;

            // Stop price is set for the stop and stop-limit type ids, taken from the trigger
            // price.
            decimal? stopPrice = parameters.OrderTypeId == a.g.냇()
                || parameters.OrderTypeId == a.g.넏()
                    ? (decimal)parameters.TriggerPrice
                    : null;

            // Extended-hours flag and client order id come from the additional parameters and stay
            // null when none are given.
            bool? extendedHours = parameters.AdditionalParameters != null ? OrderSettingsReader.GetFlagSetting(parameters.AdditionalParameters) : null;
            var clientOrderId = parameters.AdditionalParameters != null ? OrderSettingsReader.GetStringSetting(parameters.AdditionalParameters) : null;

            // Both stop-loss and take-profit make a bracket order; exactly one makes a
            // one-triggers-other order; neither makes a simple order.
            var orderClass = OrderClass.Simple;

            if (parameters.StopLoss != null && parameters.TakeProfit != null)
                orderClass = OrderClass.Bracket;
            else if (parameters.StopLoss != null || parameters.TakeProfit != null)
                orderClass = OrderClass.OneTriggersOther;

            // The holders' Price values are sent as absolute prices: the stop-loss as the stop
            // price and the take-profit as the limit price.
            var stopLoss = parameters.StopLoss != null ? (decimal?)parameters.StopLoss.Price : null;
            var takeProfit = parameters.TakeProfit != null ? (decimal?)parameters.TakeProfit.Price : null;

            var result = TradingOperationResult.CreateError(parameters.RequestId, a.g.냈());

            try
            {
                // Quantity is always sent as a fractional quantity; side, order type and time in
                // force go through AlpacaBrokerConversions.
                var newOrderRequest =
                    new NewOrderRequest(parameters.Symbol.Name, OrderQuantity.Fractional((decimal)parameters.Quantity), AlpacaBrokerConversions.Convert(parameters.Side), AlpacaBrokerConversions.Convert(parameters.OrderTypeId), AlpacaBrokerConversions.Convert(parameters.TimeInForce))
                    {
                        LimitPrice = price,
                        StopPrice = stopPrice,
                        OrderClass = orderClass,
                        ExtendedHours = extendedHours,
                        StopLossStopPrice = stopLoss,
                        TakeProfitLimitPrice = takeProfit,
                        ClientOrderId = clientOrderId
                    };

                var response = tradingClient.PostOrderAsync(newOrderRequest, parameters.CancellationToken)?.Result;

                if (response is not null and { OrderStatus: Alpaca.Markets.OrderStatus.PendingNew or Alpaca.Markets.OrderStatus.New or Alpaca.Markets.OrderStatus.Accepted })
                {
                    // Feeds a synthetic New event so openOrders has the order before the stream's
                    // own event arrives; when that event comes later for the same id, the New case
                    // keeps this entry's stop-loss and take-profit.
                    this.ProcessTradeUpdate(new AlpacaVendor.Internal.TradeUpdateModel
                    {
                        Event = TradeEvent.New,
                        Order = response,
                        Price = null,
                        PositionQuantity = null,
                        TimestampUtc = response.CreatedAtUtc.Value
                    });

                    result = TradingOperationResult.CreateSuccess(parameters.RequestId);
                }

                return result;
            }
            catch (Exception e)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, e.Message ?? a.g.낛());

                return result;
            }
        }

        /// <summary>
        /// Does not use a replace request: the order is cancelled on the server and a new order is
        /// placed with the new settings. It requires the symbol and the order to be known locally.
        /// For crypto, changing the quantity and modifying a stop-limit order are refused. If the
        /// cancel returns false, no new order is placed and the default error is returned.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, a.g.냈());

            if (!assetsById.TryGetValue(parameters.Symbol.Id, out var symbolInfo))
                return TradingOperationResult.CreateError(parameters.RequestId, a.g.냺());

            if (!openOrders.TryGetValue(parameters.OrderId, out var order))
                return TradingOperationResult.CreateError(parameters.RequestId, a.g.냫());

            if (symbolInfo.Class == AssetClass.Crypto)
            {
                if (order.TotalQuantity != parameters.Quantity)
                    return TradingOperationResult.CreateError(parameters.RequestId, a.g.넀());

                if (order.OrderTypeId == a.g.넏())
                    return TradingOperationResult.CreateError(parameters.RequestId, a.g.냹());
            }

            try
            {
                // For this order type id the replacement carries only side, quantity, symbol and
                // time in force, with no prices or stop-loss/take-profit.
                if (parameters.OrderTypeId == a.g.냚())
                {
                    var isCanceled = tradingClient.CancelOrderAsync(Guid.Parse(parameters.OrderId), parameters.CancellationToken)?.Result ?? false;

                    if (isCanceled)
                    {
                        result = this.PlaceOrder(new()
                        {
                            OrderTypeId = a.g.냚(),
                            Side = parameters.Side,
                            Quantity = parameters.Quantity,
                            Symbol = parameters.Symbol,
                            TimeInForce = parameters.TimeInForce,
                            CancellationToken = parameters.CancellationToken
                        });
                    }

                    return result;
                }

                // Price is kept for the limit and stop-limit type ids and trigger price for the
                // stop and stop-limit type ids, the same ids PlaceOrder checks.
                var price = parameters.OrderTypeId == a.g.넁()
                    || parameters.OrderTypeId == a.g.넏()
                    ? (double?)parameters.Price
                    : null;

                var stopPrice = parameters.OrderTypeId == a.g.냇()
                    || parameters.OrderTypeId == a.g.넏()
                    ? (double?)parameters.TriggerPrice
                    : null;

                // The string setting is passed on as the replacement's Comment.
                var comment = parameters.AdditionalParameters != null ? OrderSettingsReader.GetStringSetting(parameters.AdditionalParameters) : null;

                // The original order is already cancelled when PlaceOrder runs, so a failed
                // re-placement leaves no order on the server.
                var isCancelled = tradingClient.CancelOrderAsync(Guid.Parse(parameters.OrderId), parameters.CancellationToken)?.Result ?? false;

                if (isCancelled)
                {
                    var priceAndStopPricePlaceOrderRequestParameters = new PlaceOrderRequestParameters
                    {
                        OrderTypeId = parameters.OrderTypeId,
                        Side = parameters.Side,
                        Quantity = parameters.Quantity,
                        Symbol = parameters.Symbol,
                        TimeInForce = parameters.TimeInForce,
                        StopLoss = parameters.StopLoss,
                        TakeProfit = parameters.TakeProfit,
                        Comment = comment,
                        CancellationToken = parameters.CancellationToken,
                    };

                    if (price.HasValue)
                        priceAndStopPricePlaceOrderRequestParameters.Price = price.Value;
                    else if (stopPrice.HasValue)
                        priceAndStopPricePlaceOrderRequestParameters.TriggerPrice = stopPrice.Value;

                    result = this.PlaceOrder(priceAndStopPricePlaceOrderRequestParameters);
                }

                return result;
            }
            catch (Exception e)
            {
                // .Result wraps the failure, so the inner exception's message is reported.
                result = TradingOperationResult.CreateError(parameters.RequestId, e.InnerException?.Message);

                return result;
            }
        }

        /// <summary>
        /// Success only when the server confirms the cancellation; the error text prefers the
        /// innermost of two nested exception messages, then the outer ones.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, a.g.냈());

            try
            {
                var response = tradingClient.CancelOrderAsync(Guid.Parse(parameters.Order.Id), parameters.CancellationToken).Result;

                if (response)
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId);

                return result;
            }
            catch (Exception e)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, e.InnerException?.InnerException?.Message ?? e.InnerException?.Message ?? e.Message);

                return result;
            }
        }

        /// <summary>
        /// Both lookups use the position id, which is the asset id. Crypto positions are closed by
        /// their separator-free symbol, which must exist in cryptoAssetsByPairName. A positive
        /// CloseQuantity closes that many shares; zero or less closes the whole position.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, a.g.냈());

            if (!openPositions.TryGetValue(parameters.Position.Id, out var alpacaPosition))
                return result;

            if (!assetsById.TryGetValue(parameters.Position.Id, out var symbolInfo))
                return result;

            try
            {
                var symbolName = symbolInfo.Symbol;

                if (alpacaPosition.BasePosition.AssetClass == AssetClass.Crypto)
                {
                    var cryptId = this.RemoveSeparator(symbolInfo.Symbol);

                    if (!cryptoAssetsByPairName.TryGetValue(cryptId, out _))
                        return TradingOperationResult.CreateError(parameters.RequestId, a.g.냺());

                    symbolName = cryptId;
                }

                var deleteRequest = new DeletePositionRequest(symbolName);

                if (parameters.CloseQuantity > 0)
                    deleteRequest.PositionQuantity = PositionQuantity.InShares((decimal)parameters.CloseQuantity);

                var response = tradingClient.DeletePositionAsync(deleteRequest, parameters.CancellationToken)?.Result;

                // Any returned status other than PendingNew counts as success.
                if (response.OrderStatus != Alpaca.Markets.OrderStatus.PendingNew)
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId);

                return result;
            }
            catch (Exception e)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, e.InnerException?.Message);

                return result;
            }
        }

        private void OnTradeUpdate(ITradeUpdate updatedInformation) => this.ProcessTradeUpdate(updatedInformation);

        /// <summary>
        /// Hands the whole handling to actionProcessor as one delegate. Per event it prepares up to
        /// four messages, pushes them in the fixed order open order, closed order, order history,
        /// trade, and then refreshes the account with a fresh five-second timeout.
        /// </summary>
        private void ProcessTradeUpdate(ITradeUpdate updatedInformation) =>
            this.actionProcessor.Push(() =>
            {
                MessageOpenOrder pendingOrder = null;
                MessageCloseOrder cancelledOrder = null;

                MessageOrderHistory message = null;
                MessageTrade trade = null;

                // Events for crypto or options are dropped when that asset class is disabled.
                if (
                    (updatedInformation.Order.AssetClass == AssetClass.Crypto && !this.useCrypto) ||
                    (updatedInformation.Order.AssetClass == AssetClass.UsOption && !this.useOptions)
                )
                    return;

                bool isCloseByNew;

                switch (updatedInformation.Event)
                {
                    case TradeEvent.New:
                        pendingOrder = this.CreateOpenOrder(updatedInformation.Order);

                        // Order history is written only the first time an order id is seen. On a
                        // repeat New, the freshly built order takes over the stored stop-loss and
                        // take-profit, because the event's order may carry them differently.
                        if (!this.openOrders.TryGetValue(pendingOrder.OrderId, out var existedOrder))
                            message = this.CreateOrderHistory(updatedInformation.Order);
                        else
                        {
                            pendingOrder.StopLoss = existedOrder.StopLoss;
                            pendingOrder.TakeProfit = existedOrder.TakeProfit;
                        }

                        this.openOrders[pendingOrder.OrderId] = pendingOrder;
                        break;

                    case TradeEvent.PartialFill:
                        isCloseByNew = this.IsClosedByNew(updatedInformation);

                        trade = this.CreateTrade(updatedInformation, isCloseByNew);

                        // The open order and history entry are updated only for an order already
                        // in openOrders; otherwise only the trade is pushed.
                        if (this.openOrders.TryGetValue(updatedInformation.Order.OrderId.ToString(), out var pOrder))
                        {
                            var order = this.CreateOpenOrder(updatedInformation.Order);

                            message = this.CreateOrderHistory(updatedInformation.Order);

                            // The stored order's total quantity becomes what is left of the order: its size less the
                            // cumulative filled quantity reported on the order (partial fills of 3 and then 2 on an
                            // order of 10 leave 7, then 5).
                            pOrder.TotalQuantity = order.TotalQuantity - order.FilledQuantity;
                            pOrder.Status = TradingPlatform.BusinessLayer.OrderStatus.PartiallyFilled;

                            pendingOrder = pOrder;

                            // The history entry carries the cumulative filled quantity as its
                            // total.
                            message.TotalQuantity = order.FilledQuantity;

                            trade = this.CreateTrade(updatedInformation, this.IsClosedByNew(updatedInformation));
                        }
                        break;

                    case TradeEvent.Fill:
                        // A known order is removed from openOrders and reported closed, with a
                        // history entry; unknown orders skip this part.
                        if (this.openOrders.TryGetValue(updatedInformation.Order.OrderId.ToString(), out var filledOrder))
                        {
                            message = this.CreateOrderHistory(updatedInformation.Order);

                            cancelledOrder = new()
                            {
                                OrderId = filledOrder.OrderId
                            };

                            this.openOrders.TryRemove(filledOrder.OrderId, out _);
                        }

                        // Position handling needs the position quantity reported with the fill;
                        // IsClosedByNew runs before the stored position is updated, so it compares
                        // against the pre-fill quantity.
                        if (updatedInformation.PositionQuantity is not null)
                        {
                            isCloseByNew = this.IsClosedByNew(updatedInformation);

                            trade = this.CreateTrade(updatedInformation, isCloseByNew);

                            var positionId = updatedInformation.Order.AssetId.ToString();

                            // A resulting quantity of zero means the position is flat: the close
                            // message is pushed and the snapshot removed.
                            if (updatedInformation.PositionQuantity == decimal.Zero)
                            {
                                var positionCloseMessage = new MessageClosePosition()
                                {
                                    PositionId = positionId
                                };

                                this.PushMessage(positionCloseMessage);

                                this.openPositions.TryRemove(positionCloseMessage.PositionId, out _);
                            }
                            else
                            {
                                var symbol = updatedInformation.Order.Symbol;

                                if (updatedInformation.Order.AssetClass == AssetClass.Crypto)
                                    symbol = this.RemoveSeparator(symbol);

                                // Otherwise the current position is fetched over REST, by
                                // separator-free symbol for crypto, blocking inside the processor
                                // delegate.
                                var positionResponse = tradingClient.GetPositionAsync(symbol)?.Result;

                                // A new snapshot takes the fill time as its creation time, which
                                // becomes the platform OpenTime; an existing snapshot keeps its
                                // time and only gets the fresh position.
                                if (!this.openPositions.ContainsKey(positionId))
                                    this.openPositions[positionId] = new(positionResponse, updatedInformation.TimestampUtc.Value);
                                else
                                    this.openPositions[positionId].BasePosition = positionResponse;

                                this.PushMessage(this.CreateOpenPosition(positionId, this.openPositions[positionId]));
                            }
                        }

                        break;
                    case TradeEvent.Canceled:
                    case TradeEvent.PartialCanceled:
                    case TradeEvent.Stopped:
                    case TradeEvent.Rejected:
                    // All five events end the order the same way: a close message always, and a
                    // history entry plus removal only when the order is known.
                    case TradeEvent.Replaced:
                        {
                            cancelledOrder = new MessageCloseOrder
                            {
                                OrderId = updatedInformation.Order.OrderId.ToString()
                            };

                            if (this.openOrders.TryGetValue(cancelledOrder.OrderId, out var openOrder))
                            {
                                message = this.CreateOrderHistory(updatedInformation.Order);

                                this.openOrders.TryRemove(openOrder.OrderId, out _);
                            }
                        }
                        break;
                }

                if (pendingOrder != null)
                    this.PushMessage(pendingOrder);

                if (cancelledOrder != null)
                    this.PushMessage(cancelledOrder);

                if (message != null)
                    this.PushMessage(message);

                if (trade != null)
                    this.PushMessage(trade);

                this.UpdateAccount(new CancellationTokenSource(5000).Token);
            });

        /// <summary>
        /// Pushes every top-of-book update as a Quote for the asset id. For DOM symbols, the first
        /// quote also sends a DOMQuote snapshot with one level per side. Every quote, including
        /// that first one, then pushes the ask and bid as Level2 quotes.
        /// </summary>
        private void OnQuote(IQuote updatedInformation)
        {
            if (!this.assetsBySymbol.TryGetValue(updatedInformation.Symbol, out var asset))
                return;

            this.PushMessage(new Quote(asset.AssetId.ToString(),
                (double)updatedInformation.BidPrice,
                (double)updatedInformation.BidSize,
                (double)updatedInformation.AskPrice,
                (double)updatedInformation.AskSize,
                updatedInformation.TimestampUtc));

            //돔.
            if (!this.domSymbols.Contains(asset.Symbol))
                return;

            if (!this.domInitializedSymbols.Contains(asset.Symbol))
            {
                // CreateLevel2Quotes returns ask first, then bid; the snapshot is sent only when
                // both are built, but the symbol is marked initialized either way.
                var (askQuote, bidQuote) = this.CreateLevel2Quotes(asset, updatedInformation);

                if (bidQuote != null && askQuote != null)
                    this.PushMessage(new DOMQuote(asset.AssetId.ToString(),
                        updatedInformation.TimestampUtc)
                    {
                        Asks = new() { askQuote },
                        Bids = new() { bidQuote }
                    });

                this.domInitializedSymbols.Add(asset.Symbol);
            }

            var (ask, bid) = this.CreateLevel2Quotes(asset, updatedInformation);

            if (ask != null)
                this.PushMessage(ask);

            if (bid != null)
                this.PushMessage(bid);
        }

        private void OnTrade(ITrade updatedInformation)
        {
            // Trades whose condition codes IsValidTrade rejects never reach the platform.
            if (!this.IsValidTrade(updatedInformation)) return;

            if (!this.assetsBySymbol.TryGetValue(updatedInformation.Symbol, out var asset))
                return;

            this.PushMessage(new Last(asset.AssetId.ToString(),
                (double)updatedInformation.Price, (double)updatedInformation.Size, updatedInformation.TimestampUtc));
        }

        /// <summary>
        /// A reset book becomes one DOMQuote holding every ask and bid level. Any other book is
        /// pushed as separate Level2 quotes per level, where a size of zero marks the level Closed.
        /// </summary>
        private void OnOrderBook(IOrderBook orderBook)
        {
            string symbol;

            if (!this.assetsBySymbol.TryGetValue(orderBook.Symbol, out var asset))
                return;
            else
                symbol = asset.AssetId.ToString();

            //돔.
            if (orderBook.IsReset)
            {
                var response = new DOMQuote(symbol, orderBook.TimestampUtc);

                foreach (var item in orderBook.Asks)
                    response.Asks.Add(this.CreateLevel2Quote(QuotePriceType.Ask, symbol, item, orderBook.TimestampUtc));

                foreach (var item in orderBook.Bids)
                    response.Bids.Add(this.CreateLevel2Quote(QuotePriceType.Bid, symbol, item, orderBook.TimestampUtc));

                this.PushMessage(response);

                return;
            }

            foreach (var item in orderBook.Asks)
                this.PushMessage(this.CreateLevel2Quote(QuotePriceType.Ask, symbol, item, orderBook.TimestampUtc));

            foreach (var item in orderBook.Bids)
                this.PushMessage(this.CreateLevel2Quote(QuotePriceType.Bid, symbol, item, orderBook.TimestampUtc));
        }

        /// <summary>
        /// One minute bar becomes four Mark messages at the bar time, in open, high, low, close
        /// order; volume rides only on the open mark, and the other three carry NaN.
        /// </summary>
        private void OnMinuteBar(IBar updatedInformation)
        {
            if (!this.assetsBySymbol.TryGetValue(updatedInformation.Symbol, out var asset))
                return;

            var source = asset.AssetId.ToString();

            //차트 차트(1분).
            this.PushMessage(new Mark(source, updatedInformation.TimeUtc, (double)updatedInformation.Open, (double)updatedInformation.Volume));

            this.PushMessage(new Mark(source, updatedInformation.TimeUtc, (double)updatedInformation.High, double.NaN));

            this.PushMessage(new Mark(source, updatedInformation.TimeUtc, (double)updatedInformation.Low, double.NaN));

            this.PushMessage(new Mark(source, updatedInformation.TimeUtc, (double)updatedInformation.Close, double.NaN));
        }

        /// <summary>
        /// Pushes a day bar with open, high, low and volume. When a previous close is known, change
        /// and percentage are added. Example: close 105 and previous close 100 give a change of 5
        /// and a percentage of (105/100 - 1) * 100 = 5.
        /// </summary>
        private void OnDailyBar(IBar updatedInformation)
        {
            if (!this.assetsBySymbol.TryGetValue(updatedInformation.Symbol, out var asset))
                return;

            var source = asset.AssetId.ToString();

            //일일 차트(일봉).
            var message = new DayBar(source, updatedInformation.TimeUtc)
            {
                High = (double)updatedInformation.High,
                Open = (double)updatedInformation.Open,
                Low = (double)updatedInformation.Low,
                Volume = (double)updatedInformation.Volume
            };

            if (this.previousCloses.TryGetValue(updatedInformation.Symbol, out var prevClose))
            {
                message.PreviousClose = prevClose;

                message.Change = (double)updatedInformation.Close - prevClose;

                message.ChangePercentage = ((double)updatedInformation.Close / prevClose - 1) * 100;
            }

            this.PushMessage(message);
        }

        private void OnDataSocketOpened()
        {
            // These six handlers only set or clear their flag and log; IsWebSocketsConnected and
            // Ping read the flags.
            isDataSocketConnected = true;

            Core.Instance.Loggers.Log(a.g.넉());
        }

        private void OnDataSocketClosed()
        {
            isDataSocketConnected = false;

            Core.Instance.Loggers.Log(a.g.낥());
        }

        private void OnTradingSocketOpened()
        {
            isTradingSocketConnected = true;

            Core.Instance.Loggers.Log(a.g.낼());
        }

        private void OnTradingSocketClosed()
        {
            isTradingSocketConnected = false;

            Core.Instance.Loggers.Log(a.g.냥());
        }

        private void OnCryptoSocketOpened()
        {
            isCryptoSocketConnected = true;

            Core.Instance.Loggers.Log(a.g.냽());
        }

        private void OnCryptoSocketClosed()
        {
            isCryptoSocketConnected = false;

            Core.Instance.Loggers.Log(a.g.낝());
        }

        private void OnSocketError(Exception ex)
        {
            // Errors from any of the three streams are shown to the user as a refused deal ticket
            // with the exception message.
            this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(ex.Message));
        }

        /// <summary>
        /// Runs every second when server positions are used, and does nothing while no positions
        /// are tracked. For each server position of a tracked asset, it replaces the snapshot's
        /// BasePosition, mapping crypto through cryptoAssetsByPairName. Server positions not
        /// already tracked are not added, and failures are logged.
        /// </summary>
        private void OnPositionsTimer(object state)
        {
            if (this.openPositions.Any())
            {
                try
                {
                    var serverPositions = tradingClient.ListPositionsAsync()?.Result;
                    if (serverPositions.Count > 0)
                        foreach (var serverPosition in serverPositions)
                        {
                            if (serverPosition.AssetClass == AssetClass.UsEquity && this.openPositions.ContainsKey(serverPosition.AssetId.ToString()))
                                this.openPositions[serverPosition.AssetId.ToString()].BasePosition = serverPosition;

                            if (serverPosition.AssetClass == AssetClass.Crypto && useCrypto && cryptoAssetsByPairName.TryGetValue(serverPosition.Symbol, out var asset) && this.openPositions.ContainsKey(asset.AssetId.ToString()))
                                this.openPositions[asset.AssetId.ToString()].BasePosition = serverPosition;

                            if (serverPosition.AssetClass == AssetClass.UsOption && useOptions && this.openPositions.ContainsKey(serverPosition.AssetId.ToString()))
                                this.openPositions[serverPosition.AssetId.ToString()].BasePosition = serverPosition;
                        }
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(a.g.낹() + e.Message + a.g.내());
                }
            }
        }

        /// <summary>
        /// Currency assets use the coin name as both id and name; without an explicit value the
        /// minimum change is 0.0001.
        /// </summary>
        protected MessageAsset CreateAsset(string coin, double minChange = 0.0001)
        {
            return new MessageAsset
            {
                Id = coin,
                Name = coin,
                MinimumChange = minChange
            };
        }

        /// <summary>
        /// Crypto symbols quote in the pair's quote currency, and all others in the currency asset
        /// seeded in the constructor. The exchange id comes from AlpacaTables.Exchanges, whose
        /// indexer throws for an exchange missing from the table. Tick size comes from
        /// CreateVariableTicks.
        /// </summary>
        private MessageSymbol CreateSymbol(IAsset asset)
        {
            var result = new MessageSymbol(asset.AssetId.ToString())
            {
                Name = asset.Symbol,
                ExchangeId = AlpacaTables.Exchanges[asset.Exchange].Id.ToString(),
                QuotingCurrencyAssetID = asset.Class == AssetClass.Crypto ? this.GetQuoteCurrency(asset.Symbol) : this.messageAssets[a.g.낔()].Id,
                SymbolType = AlpacaBrokerConversions.Convert(asset.Class),
                Description = !string.IsNullOrEmpty(asset.Name) ? asset.Name : SymbolDefaultDescriptions.GetDefaultDescription(asset.Symbol),
                HistoryType = HistoryType.Last,
                DeltaCalculationType = TradingPlatform.BusinessLayer.DeltaCalculationType.Absolute,
                VolumeType = SymbolVolumeType.Integer,
                VariableTickList = this.CreateVariableTicks(asset),
                AllowCalculateRealtimeChange = false,
                AvailableOptions = useOptions ? AvailableDerivatives.Both : AvailableDerivatives.None,
                SymbolAdditionalInfo = new List<AdditionalInfoItem>()
                {
                    new AdditionalInfoItem
                    {
                        GroupInfo = a.g.낯(),
                        SortIndex = 110,
                        Id = a.g.낪(),
                        NameKey = loc.key(a.g.낱()),
                        ToolTipKey = loc.key(a.g.낱()),
                        DataType = ComparingType.String,
                        Value = asset.Class.ToString(),
                        Hidden = false
                    },

                    new AdditionalInfoItem
                    {
                        GroupInfo = a.g.낯(),
                        SortIndex = 110,
                        Id = a.g.냓(),
                        NameKey = loc.key(a.g.냓()),
                        ToolTipKey = loc.key(a.g.냓()),
                        DataType = ComparingType.String,
                        Value = asset.Status.ToString(),
                        Hidden = false
                    },

                    new AdditionalInfoItem
                    {
                        GroupInfo = a.g.낯(),
                        SortIndex = 120,
                        Id = a.g.냷(),
                        NameKey = loc.key(a.g.냷()),
                        ToolTipKey = loc.key(a.g.냷()),
                        DataType = ComparingType.String,
                        Value = asset.IsTradable,
                        Hidden = false
                    },

                    new AdditionalInfoItem
                    {
                        GroupInfo = a.g.낯(),
                        SortIndex = 130,
                        Id = a.g.냌(),
                        NameKey = loc.key(a.g.냊()),
                        ToolTipKey = loc.key(a.g.냊()),
                        DataType = ComparingType.String,
                        Value = asset.Marginable,
                        Hidden = false
                    },

                    new AdditionalInfoItem
                    {
                        GroupInfo = a.g.낯(),
                        SortIndex = 140,
                        Id = a.g.냛(),
                        NameKey = loc.key(a.g.냛()),
                        ToolTipKey = loc.key(a.g.냛()),
                        DataType = ComparingType.String,
                        Value = asset.EasyToBorrow,
                        Hidden = false
                    }
                }
            };

            // Crypto trades per unit, with minimum lot, lot step and notional step all equal to
            // the asset's MinTradeIncrement, lot size 1, and the base currency as the product
            // asset.
            if (asset.Class == AssetClass.Crypto)
            {
                result.ProductAssetId = this.GetBaseCurrency(asset.Symbol);
                result.QuotingType = SymbolQuotingType.PerUnit;
                result.MinLot = (double)asset.MinTradeIncrement.Value;
                result.LotStep = (double)asset.MinTradeIncrement.Value;
                result.LotSize = 1;
                result.NotionalValueStep = (double)asset.MinTradeIncrement.Value;
            }

            return result;
        }
        /// <summary>
        /// Option symbols are tied to their underlier by UnderlyingAssetId, quote in the seeded
        /// currency asset, expire at midnight of the contract date and use a single 0.01 tick; any
        /// type other than Put maps to Call.
        /// </summary>
        protected MessageSymbol CreateOptionSymbol(IOptionContract option)
        {
            var result = new MessageSymbol(option.ContractId.ToString())
            {
                Name = option.Symbol,
                UnderlierId = option.UnderlyingAssetId.ToString(),
                QuotingCurrencyAssetID = this.messageAssets[a.g.낔()].Id,
                SymbolType = SymbolType.Options,
                Description = option.Name,
                HistoryType = HistoryType.Last,
                DeltaCalculationType = TradingPlatform.BusinessLayer.DeltaCalculationType.Absolute,
                StrikePrice = (double)option.StrikePrice,
                OptionType = option.OptionType == Alpaca.Markets.OptionType.Put ? TradingPlatform.BusinessLayer.OptionType.Put : TradingPlatform.BusinessLayer.OptionType.Call,
                ExpirationDate = option.ExpirationDate.ToDateTime(TimeOnly.MinValue),
                VariableTickList = new List<VariableTick>()
                {
                    new (EMPTY_VALUE_PRICE_ALPACA, 1, null)
                },
                AllowCalculateRealtimeChange = false
            };

            return result;
        }

        /// <summary>
        /// Missing limit or stop prices become 0 and a missing quantity becomes 0. Rolled-up legs
        /// set the protective orders: a stop leg becomes the stop-loss at its stop price and a
        /// limit leg becomes the take-profit at its limit price, both absolute. Each lifecycle
        /// timestamp is added as a time info item only when present.
        /// </summary>
        protected MessageOpenOrder CreateOpenOrder(IOrder order)
        {
            var result = new MessageOpenOrder(order.AssetId.ToString())
            {
                AccountId = this.account.AccountId.ToString(),
                OrderId = order.OrderId.ToString(),
                Side = AlpacaBrokerConversions.Convert(order.OrderSide),
                OrderTypeId = AlpacaBrokerConversions.Convert(order.OrderType),
                Price = order.LimitPrice != null ? (double)order.LimitPrice.Value : 0,
                TriggerPrice = order.StopPrice != null ? (double)order.StopPrice.Value : 0,
                Status = AlpacaBrokerConversions.Convert(order.OrderStatus),
                TimeInForce = AlpacaBrokerConversions.Convert(order.TimeInForce),
                TotalQuantity = order.Quantity != null ? (double)order.Quantity.Value : 0,
                FilledQuantity = (double)order.FilledQuantity,
                OriginalStatus = order.OrderStatus.ToString(),
                Comment = order.ClientOrderId,
                AdditionalInfoItems = new List<AdditionalInfoItem>()
            };

            if (order.Legs is not null && order.Legs.Count > 0)
                foreach (var item in order.Legs)
                {
                    if (item.OrderType == Alpaca.Markets.OrderType.Stop)
                        result.StopLoss = SlTpHolder.CreateSL(
                            (double)item.StopPrice.Value,
                            PriceMeasurement.Absolute,
                            false,
                            double.NaN,
                            double.NaN);

                    else if (item.OrderType == Alpaca.Markets.OrderType.Limit)
                        result.TakeProfit = SlTpHolder.CreateTP(
                            (double)item.LimitPrice.Value,
                            PriceMeasurement.Absolute,
                            double.NaN,
                            double.NaN);
                }

            if (order.UpdatedAtUtc.HasValue)
                result.LastUpdateTime = order.UpdatedAtUtc.Value;

            if (order.ExpiredAtUtc.HasValue)
                result.ExpirationTime = order.ExpiredAtUtc.Value;

            if (order.AverageFillPrice.HasValue)
                result.AverageFillPrice = (double)order.AverageFillPrice.Value;

            if (order.CreatedAtUtc.HasValue)
            {
                result.AdditionalInfoItems.Add(new()
                {
                    Id = a.g.낧(),
                    NameKey = loc.key(a.g.냲()),
                    DataType = ComparingType.Time,
                    Value = order.CreatedAtUtc.Value
                });
            }

            if (order.SubmittedAtUtc.HasValue)
            {
                result.AdditionalInfoItems.Add(new()
                {
                    Id = a.g.넂(),
                    NameKey = loc.key(a.g.냏()),
                    DataType = ComparingType.Time,
                    Value = order.SubmittedAtUtc.Value
                });
            }

            if (order.FilledAtUtc.HasValue)
            {
                result.AdditionalInfoItems.Add(new()
                {
                    Id = a.g.널(),
                    NameKey = loc.key(a.g.냢()),
                    DataType = ComparingType.Time,
                    Value = order.FilledAtUtc.Value
                });
            }

            if (order.CancelledAtUtc.HasValue)
            {
                result.AdditionalInfoItems.Add(new()
                {
                    Id = a.g.냙(),
                    NameKey = loc.key(a.g.넅()),
                    DataType = ComparingType.Time,
                    Value = order.CancelledAtUtc.Value
                });
            }

            if (order.ReplacedAtUtc.HasValue)
            {
                result.AdditionalInfoItems.Add(new()
                {
                    Id = a.g.냑(),
                    NameKey = loc.key(a.g.나()),
                    DataType = ComparingType.Time,
                    Value = order.ReplacedAtUtc.Value
                });
            }

            if (order.FailedAtUtc.HasValue)
            {
                result.AdditionalInfoItems.Add(new()
                {
                    Id = a.g.넍(),
                    NameKey = loc.key(a.g.냅()),
                    DataType = ComparingType.Time,
                    Value = order.FailedAtUtc.Value
                });
            }

            return result;
        }

        protected MessageTrade CreateTrade(
            ITradeUpdate tradeUpdate,
            bool isClosedByNew = false)
        {
            // Each call creates a new random TradeId, so building a trade twice for the same fill
            // yields two different ids. Price reads the update's price without a null check. A
            // missing trade quantity becomes 0.
            var mTradeResult = new MessageTrade
            {
                PositionId = tradeUpdate.Order.AssetId.ToString(),
                AccountId = this.account.AccountId.ToString(),
                TradeId = Guid.NewGuid().ToString(),

                Price = (double)tradeUpdate.Price.Value,
                Quantity = tradeUpdate.TradeQuantity.HasValue ? (double)tradeUpdate.TradeQuantity.Value : 0,
                Side = AlpacaBrokerConversions.Convert(tradeUpdate.Order.OrderSide),
                OrderTypeId = AlpacaBrokerConversions.Convert(tradeUpdate.Order.OrderType),
                SymbolId = tradeUpdate.Order.AssetId.ToString(),
                OrderId = tradeUpdate.Order.OrderId.ToString(),
                DateTime = tradeUpdate.Order.UpdatedAtUtc.Value,
                PositionImpactType = isClosedByNew ? PositionImpactType.CloseByNew : PositionImpactType.Regular
            };

            var result = mTradeResult;

            // PnL is set only for a closing trade on a tracked position. Example: long at 100,
            // selling 4 at 105 gives (105 - 100) * 4 * 1 = 20; short at 100, buying 4 at 95 gives
            // (95 - 100) * 4 * -1 = 20.
            if (this.openPositions.ContainsKey(result.PositionId) && isClosedByNew)
            {
                var position = this.openPositions[result.PositionId];

                // PnL is (fill price minus average entry) times quantity, negated for a buy, which closes a
                // short; net is set equal to gross because no fees are applied here.
                var pnl = (result.Price - (double)position.BasePosition.AverageEntryPrice) * result.Quantity * (result.Side == Side.Buy ? -1 : 1);

                result.NetPnl = new()
                {
                    AssetID = this.messageAssets[this.account.Currency].Id,
                    Value = pnl,
                };

                result.GrossPnl = new()
                {
                    AssetID = this.messageAssets[this.account.Currency].Id,
                    Value = pnl
                };
            }

            return result;
        }

        private MessageOrderHistory CreateOrderHistory(IOrder order)
        {
            // The history entry gets its own copy of the info-item list, so it does not share the
            // open order's list.
            var mResult = this.CreateOpenOrder(order);

            return new MessageOrderHistory(mResult)
            {
                AdditionalInfoItems = mResult.AdditionalInfoItems.ToList()
            };
        }

        /// <summary>
        /// Balance is the account's tradable cash, in the currency asset Connect guaranteed.
        /// Margin, equity and buying-power values are shown as currency items. The market state and
        /// next open and close times come from the cached clock, with the times converted to the
        /// user's selected time zone.
        /// </summary>
        private MessageAccount CreateAccount(IAccount response)
        {
            var result = new MessageAccount
            {
                AccountId = response.AccountId.ToString(),
                AccountName = response.AccountNumber,
                Balance = (double)response.TradableCash,
                AssetId = this.messageAssets[response.Currency].Id,
                NettingType = TradingPlatform.BusinessLayer.NettingType.Gross,
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
                {
                    new ()
                    {
                        Id = a.g.낞(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낮(),
                        NameKey = loc.key(a.g.낒낿()),
                        ToolTipKey = loc._(a.g.낒낒(), iLogger: a.g.냗()),
                        SortIndex = 10,
                        Value = response.LastMaintenanceMargin,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒낭(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낮(),
                        NameKey = loc.key(a.g.낒낭()),
                        ToolTipKey = loc._(a.g.낒낭(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = response.MaintenanceMargin,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒넌(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낮(),
                        NameKey = loc.key(a.g.낒넌()),
                        ToolTipKey = loc._(a.g.낒냶(), iLogger: a.g.냗()),
                        SortIndex = 30,
                        Value = response.InitialMargin,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒냎(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낮(),
                        NameKey = loc.key(a.g.낒냎()),
                        ToolTipKey = loc._(a.g.낒냎(), iLogger: a.g.냗()),
                        SortIndex = 40,
                        Value = response.LastEquity,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒낰(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낒낣(),
                        NameKey = loc.key(a.g.낒냯()),
                        ToolTipKey = loc._(a.g.낒냬(), iLogger: a.g.냗()),
                        SortIndex = 10,
                        Value = response.BuyingPower,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒납(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낒낣(),
                        NameKey = loc.key(a.g.낒낷()),
                        ToolTipKey = loc._(a.g.낒낷(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = response.RegulationBuyingPower,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒냂(),
                        DataType = ComparingType.Price,
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                        GroupInfo = a.g.낒낤(),
                        NameKey = loc.key(a.g.낒냭()),
                        ToolTipKey = loc._(a.g.낒냭(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = response.ShortingEnabled,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒너(),
                        DataType = ComparingType.String,
                        FormatingType = AdditionalInfoItemFormatingType.None,
                        GroupInfo = a.g.낒낤(),
                        NameKey = loc.key(a.g.낒난()),
                        ToolTipKey = loc._(a.g.낒난(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = this.clock.IsOpen,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒너(),
                        DataType = ComparingType.String,
                        FormatingType = AdditionalInfoItemFormatingType.None,
                        GroupInfo = a.g.낒낤(),
                        NameKey = loc.key(a.g.낒난()),
                        ToolTipKey = loc._(a.g.낒난(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = this.clock.IsOpen,
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒냣(),
                        DataType = ComparingType.String,
                        FormatingType = AdditionalInfoItemFormatingType.None,
                        GroupInfo = a.g.낒낤(),
                        NameKey = loc.key(a.g.낒넎()),
                        ToolTipKey = loc._(a.g.낒냤(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.clock.NextOpenUtc),
                        Hidden = false
                    },

                    new ()
                    {
                        Id = a.g.낒냡(),
                        DataType = ComparingType.String,
                        FormatingType = AdditionalInfoItemFormatingType.None,
                        GroupInfo = a.g.낒낤(),
                        NameKey = loc.key(a.g.낒낙()),
                        ToolTipKey = loc._(a.g.낒낗(), iLogger: a.g.냗()),
                        SortIndex = 20,
                        Value = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.clock.NextCloseUtc),
                        Hidden = false
                    }
                }
            };

            return result;
        }

        /// <summary>
        /// Quantity is always positive, with direction carried by Side, and OpenTime is set only
        /// when a creation time is given.
        /// </summary>
        internal MessageOpenPosition CreateOpenPosition(string id, IPosition position, DateTime createAt = default)
        {
            var result = new MessageOpenPosition(id)
            {
                AccountId = this.account.AccountId.ToString(),
                OpenPrice = (double)position.AverageEntryPrice,
                PositionId = id,
                Side = AlpacaBrokerConversions.Convert(position.Side),
                Quantity = (double)Math.Abs(position.Quantity)
            };

            if (createAt != default)
                result.OpenTime = createAt;

            return result;
        }

        /// <summary>
        /// Passes the snapshot's creation time, which is default for positions loaded at connect
        /// and a fill time for positions opened by a fill.
        /// </summary>
        internal MessageOpenPosition CreateOpenPosition(string id, AlpacaVendor.Internal.PositionSnapshot position) => this.CreateOpenPosition(id, position.BasePosition, position.CreateAt);

        /// <summary>
        /// Returns the ask level first, then the bid, each with a fixed per-side id text, so each
        /// side is always the same single level.
        /// </summary>
        private (Level2Quote, Level2Quote) CreateLevel2Quotes(IAsset asset, IQuote quote) =>
            new(new Level2Quote(QuotePriceType.Ask, asset.AssetId.ToString(), a.g.낒냕(), (double)quote.AskPrice, (double)quote.AskSize, quote.TimestampUtc),
                new Level2Quote(QuotePriceType.Bid, asset.AssetId.ToString(), a.g.낒냀(), (double)quote.BidPrice, (double)quote.BidSize, quote.TimestampUtc));

        /// <summary>
        /// The level id is the side description, a separator and the price, so each price has its
        /// own level; a size of zero marks the level Closed.
        /// </summary>
        private Level2Quote CreateLevel2Quote(QuotePriceType quotePriceType, string symbol,
            IOrderBookEntry orderBookItem, DateTime utcTime) =>
            new(quotePriceType,
                symbol,
                $"{quotePriceType.GetDescription()}{a.g.냍()}{orderBookItem.Price}",
                (double)orderBookItem.Price, (double)orderBookItem.Size, utcTime)
            {
                Closed = orderBookItem.Size == decimal.Zero
            };

        #endregion IBroker Implementation

        /// <summary>
        /// Every client factory passes the key to the Environment property, so overriding
        /// Environment changes all seven clients together.
        /// </summary>
        private IAlpacaDataClient CreateDataClient(SecurityKey securityKey) => Environment.GetAlpacaDataClient(securityKey);

        private IAlpacaTradingClient CreateTradingClient(SecurityKey securityKey) => Environment.GetAlpacaTradingClient(securityKey);

        private IAlpacaDataStreamingClient CreateDataStreamingClient(SecurityKey securityKey) => Environment.GetAlpacaDataStreamingClient(securityKey);

        private IAlpacaStreamingClient CreateStreamingClient(SecurityKey securityKey) => Environment.GetAlpacaStreamingClient(securityKey);

        private IAlpacaOptionsDataClient CreateOptionsDataClient(SecurityKey securityKey) => Environment.GetAlpacaOptionsDataClient(securityKey);

        private IAlpacaCryptoDataClient CreateCryptoDataClient(SecurityKey securityKey) => Environment.GetAlpacaCryptoDataClient(securityKey);

        private IAlpacaCryptoStreamingClient CreateCryptoStreamingClient(SecurityKey securityKey) => Environment.GetAlpacaCryptoStreamingClient(securityKey);

        /// <summary>
        /// Advertises the custom report with one symbol parameter and two date parameters. Their
        /// names are the same values GenerateClosedPositionsReport reads back. The dates start at
        /// default(DateTime), so the report stays empty until the user sets both.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return new List<MessageReportType>
            { 
                new MessageReportType()
                {
                    Id = CLOSED_POSITIONS_REPORT_ID,
                    Name = a.g.낒냞(),
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemSymbol(a.g.낒냼()),
                        new SettingItemDateTime(a.g.낒넄()) { Value = default(DateTime) },
                        new SettingItemDateTime(a.g.낒냮()) { Value = default(DateTime) },
                    },
                }
            };
        }

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            // 사용자 지정 보고서.
            if (reportRequestParameters.ReportType.Id == CLOSED_POSITIONS_REPORT_ID)
                return this.GenerateClosedPositionsReport(reportRequestParameters);

            // 기본 보고서(Default Reports).
            return base.GenerateReport(reportRequestParameters);
        }

        /// <summary>
        /// Reads the symbol and the from/to dates, converting the dates from the selected time zone
        /// to UTC. It returns an empty report when any of them is unset. It then lists the account
        /// activities from a single descending request and keeps fills of that symbol whose
        /// transaction time lies within the range inclusive.
        /// </summary>
        private Report GenerateClosedPositionsReport(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();

            var from = default(DateTime);
            var to = default(DateTime);

            var symbolInformationItem = reportRequestParameters.ReportType.Settings.GetItemByName(a.g.낒냼());
            var symbol = null as Symbol;
            if (symbolInformationItem != null)
                symbol = symbolInformationItem.Value as Symbol;

            var timeItem = reportRequestParameters.ReportType.Settings.GetItemByName(a.g.낒넄());
            if (timeItem != null)
                from = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)timeItem.Value);

            timeItem = reportRequestParameters.ReportType.Settings.GetItemByName(a.g.낒냮());
            if (timeItem != null)
                to = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)timeItem.Value);

            if (from == default || to == default || symbol == null)
                return report;

            var acitivities = new List<IAccountActivity>();

            var historyFromTime = from;
            var historyToTime = to;

            var req = new AccountActivitiesRequest()
            {
                Direction = Alpaca.Markets.SortDirection.Descending
            };

            // Sorted newest first, so the kept fills and the report rows are in descending time
            // order.
            var response = this.tradingClient.ListAccountActivitiesAsync(req, reportRequestParameters.CancellationToken).Result;

            var proopertylist = new List<IAccountActivity>();

            if (response.Count > 0)
            {
                foreach (var trade in response)
                    if (string.Equals(trade.Symbol, symbol.Name))
                    {
                        if (trade.TransactionTimeUtc.HasValue)
                            if (trade.ActivityType == AccountActivityType.Fill)
                                if (trade.TransactionTimeUtc.Value >= historyFromTime)
                                    if (trade.TransactionTimeUtc.Value <= historyToTime)
                                    {
                                        proopertylist.Add(trade);
                                    }
                    }

                acitivities.AddRange(proopertylist);
            }

            // Columns are added only when at least one fill matched; the nine columns and the nine
            // cells added per row must stay in the same order.
            if (acitivities.Count > 0)
            {
                report.AddColumn(a.g.낒냴(), ComparingType.String);
                report.AddColumn(a.g.낒냼(), ComparingType.String);
                report.AddColumn(a.g.낒냖(), ComparingType.Double);
                report.AddColumn(a.g.낒냄(), ComparingType.Double);
                report.AddColumn(a.g.낒냋(), ComparingType.Double);
                report.AddColumn(a.g.낒낟(), ComparingType.String);
                report.AddColumn(a.g.낒냆(), ComparingType.Price);
                report.AddColumn(a.g.낒냘(), ComparingType.String);
                report.AddColumn(a.g.낒날(), ComparingType.Time);

                foreach (var trade in acitivities)
                {
                    var newTrade = new ReportRow();
                    newTrade.AddCell(trade.ActivityId);
                    newTrade.AddCell(trade.Symbol);
                    newTrade.AddCell(trade.Quantity);
                    newTrade.AddCell(trade.LeavesQuantity);
                    newTrade.AddCell(trade.CumulativeQuantity);
                    newTrade.AddCell(trade.Side.ToString());
                    // Price formatting is tied to the chosen symbol's id and is attached only when
                    // the activity has a price.
                    newTrade.AddCell(trade.Price, trade.Price.HasValue ? new PriceFormattingDescription((double)trade.Price.Value, symbol.Id) : null);
                    newTrade.AddCell(trade.Type.ToString());
                    newTrade.AddCell(trade.TransactionTimeUtc != null ? Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(trade.TransactionTimeUtc.Value) : default);
                    report.Rows.Add(newTrade);
                }
            }

            return report;
        }

        /// <summary>
        /// Splits on the separator and returns the part before it only when there are exactly two
        /// parts; a null or empty input, or a symbol with no separator or more than one, yields
        /// null.
        /// </summary>
        private string GetBaseCurrency(string instrument)
        {
            string coin = null;

            if (string.IsNullOrEmpty(instrument))
                return coin;

            string[] splitInstrumet = instrument.Split(a.g.낒남());

            if (splitInstrumet.Length != 2)
                return coin;

            coin = splitInstrumet[0];

            return coin;
        }

        /// <summary>
        /// Same rules as GetBaseCurrency, but returns the part after the separator.
        /// </summary>
        private string GetQuoteCurrency(string instrument)
        {
            string currency = null;

            if (string.IsNullOrEmpty(instrument))
                return currency;

            string[] splitInstrumet = instrument.Split(a.g.낒남());

            if (splitInstrumet.Length != 2)
                return currency;

            currency = splitInstrumet[1];

            return currency;
        }

        /// <summary>
        /// Removes every occurrence of the separator (Replace with null deletes matches), giving
        /// the form used as keys in cryptoAssetsByPairName.
        /// </summary>
        private string RemoveSeparator(string instrument) => instrument = instrument.Replace(a.g.낒남(), null);

        private List<VariableTick> CreateVariableTicks(IAsset asset)
        {
            var variableTick = new List<VariableTick>();

            // One tick size for the whole price range: the asset's PriceIncrement, or 0.01 when
            // the asset has none.
            if (asset.PriceIncrement.HasValue)
                variableTick.Add(new VariableTick((double)asset.PriceIncrement.Value, 1));
            else
                variableTick.Add(new VariableTick(EMPTY_VALUE_PRICE_ALPACA, 1));

            return variableTick;
        }

        /// <summary>
        /// Blocks for the clock, so a failure throws to the caller: Connect lets it propagate,
        /// while RefreshLoop catches it. Example: market open with next close at 20:00 UTC gives a
        /// next refresh at 20:00:10; while closed, the next open is used the same way.
        /// </summary>
        private void UpdateClock(CancellationToken cancel)
        {
            this.clock = this.tradingClient.GetClockAsync(cancel).Result;

            if (this.clock.IsOpen)
                this.nextClockUpdate = this.clock.NextCloseUtc;
            else
                this.nextClockUpdate = this.clock.NextOpenUtc;

            this.nextClockUpdate = this.nextClockUpdate.AddSeconds(10);
        }

        private void UpdateAccount(CancellationToken cancel)
        {
            try
            {
                // If the call throws, the assignment never happens and the previous account stays;
                // the failure is logged at Trace level only.
                this.account = this.tradingClient.GetAccountAsync(cancel).Result;
                if (this.account != null)
                    base.PushMessage(this.CreateAccount(this.account));
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, loggingLevel: LoggingLevel.Trace);
            }
        }

        /// <summary>
        /// Only REST client errors found as the inner exception are shown to the user, naming the
        /// subscription type and symbol; all other errors are dropped.
        /// </summary>
        private void OnSubscriptionError(string symbol, SubscribeQuoteType type, Exception e)
        {
            if (e.InnerException != null)
            {
                if (e.InnerException is RestClientErrorException restClientErrorException)
                    base.PushMessage(MessageDealTicket.CreateRefuseDealTicket($"{a.g.낒낺()}{type.GetDescription()}{a.g.낒낚()}{symbol}{a.g.낒냸()}", restClientErrorException.Message));
            }
        }

        /// <summary>
        /// True when the update has a trade quantity, the position is tracked and the stored
        /// quantity's magnitude exceeds the new position quantity's, meaning the fill reduced the
        /// position. Example: stored 10 and new 4 give true; stored 4 and new 10 give false.
        /// </summary>
        private bool IsClosedByNew(ITradeUpdate updatedInformation) => updatedInformation.TradeQuantity.HasValue
                                                             && this.openPositions.ContainsKey(updatedInformation.Order.AssetId.ToString())
                                                             && Math.Abs(this.openPositions[updatedInformation.Order.AssetId.ToString()].BasePosition.Quantity)
                                                             > Math.Abs(updatedInformation.PositionQuantity.Value);

        /// <summary>
        /// A trade is valid when it has no condition list or none of its codes equals one of three
        /// excluded codes; the first match decides.
        /// </summary>
        private bool IsValidTrade(ITrade gotTrade)
        {
            bool result = true;

            if (gotTrade.Conditions is null)
                return result;

            foreach (var conditionCode in gotTrade.Conditions)
            {
                if (conditionCode == a.g.낒낸() || conditionCode == a.g.낒낦() || conditionCode == a.g.낒낽())
                {
                    result = false; break;
                }
            }
            return result;
        }

        /// <summary>
        /// Method-group adapter so Connect can pass CreateOpenOrder as the ToDictionary value
        /// selector.
        /// </summary>
        private MessageOpenOrder ToOpenOrder(IOrder arg) => this.CreateOpenOrder(arg);

        /// <summary>
        /// Wakes every five seconds and refreshes the clock and then the account only once
        /// nextClockUpdate has passed, that is shortly after each market open or close. Each call
        /// gets its own five-second timeout, and failures are logged at Trace level. Cancellation
        /// is seen only between sleeps, so the loop can outlive Disconnect by up to five seconds.
        /// </summary>
        private void RefreshLoop()
        {
            while (!this.cancellationTokenSource.IsCancellationRequested)
            {
                try
                {
                    if (Core.Instance.TimeUtils.DateTimeUtcNow > this.nextClockUpdate)
                    {
                        this.UpdateClock(new CancellationTokenSource(5000).Token);

                        this.UpdateAccount(new CancellationTokenSource(5000).Token);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, a.g.낒냵(), LoggingLevel.Trace);
                }

                Thread.Sleep(5000);
            }
        }

        /// <summary>
        /// Method-group adapter so GetSymbols can pass CreateSymbol to Select.
        /// </summary>
        private MessageSymbol ToSymbol(IAsset symbol) => this.CreateSymbol(symbol);
    }
}
