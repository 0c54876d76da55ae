/*
 * Connects the trading platform to the LMAX API through an LmaxClient and two helpers signed in
 * through Shared.BrowserSignIn, and turns the client's events into platform messages. Connect
 * reads the settings and opens the sessions. OnConnected subscribes instruments, replays buffered
 * client messages and starts a background loop, and Disconnect tears these down again. Every
 * client event enters lmaxGateway_NewMessage, which routes book events to the quote and depth
 * builders, order changes to ProcessOrder, executions to a pending-trade list drained by TestTask,
 * and position events through a batcher to ProcessPosition. Shared dictionaries keyed by order or
 * symbol id hold the last state pushed, so unchanged updates are not resent. close2SLOrders marks
 * stop-loss and take-profit edits that are still waiting for a position event.
 */
namespace LMAXVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using System.Net.NetworkInformation;
    using System.Threading;
    using System.Threading.Tasks;

    using Com.Lmax.Api;
    using Com.Lmax.Api.Account;
    using Com.Lmax.Api.Order;
    using Com.Lmax.Api.OrderBook;
    using Com.Lmax.Api.Position;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    using Order = Com.Lmax.Api.Order.Order;
    using OrderType = Com.Lmax.Api.Order.OrderType;
    using TimeInForce = TradingPlatform.BusinessLayer.TimeInForce;
    using OrderStatus = TradingPlatform.BusinessLayer.OrderStatus;
    using Shared = global::낗;


    /// <summary>
    /// Integration vendor for the LMAX 
    /// </summary>
    public sealed partial class LMAXVendor : Vendor
    {
        #region Static

        /// <summary>
        /// Vendor name
        /// </summary>
        private const string VendorNameKey = "LMAX";

        /// <summary>
        /// Use web browser setting
        /// </summary>
        private const string UseWebBrowserKey = "UseWebBrowser";

        /// <summary>
        /// Trading info
        /// </summary>
        private const string TradingInfoGroup = "#20.Trading info";

        /// <summary>
        /// Margin requirements
        /// </summary>
        private const string MarginRequirementsGroup = "#30.Margin requirements";

        /// <summary>
        /// Fees
        /// </summary>
        private const string FeesGroup = "#40.Fees";

        /// <summary>
        /// Retrieves vendor info
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            // Both delegates run only when the platform invokes them, so each invocation builds
            // and returns new lists rather than handing out one shared set of settings objects.
            VendorMetaData vendor = new VendorMetaData
                                            {
                                                VendorName = a.w.냎(),
                                                GetDefaultConnections = () =>
                                                    {
                                                        // The two default connection entries differ in their
                                                        // first, third and fifth arguments: the first passes
                                                        // null as the fifth, the second repeats its own name
                                                        // there. Both start Disconnected and pass true as
                                                        // the sixth argument.
                                                        IList<ConnectionInfo> result = new List<ConnectionInfo>
                                                        {
                                                            Vendor.CreateDefaultConnectionInfo(typeof(LMAXVendor).Assembly, a.w.냎(), a.w.냎(), a.w.냯남(), null, true, ConnectionState.Disconnected, null, null, null),
                                                            Vendor.CreateDefaultConnectionInfo(typeof(LMAXVendor).Assembly, a.w.냯낺(), a.w.냎(), a.w.냯낚(), a.w.냯낺(), true, ConnectionState.Disconnected, null, null, null)
                                                        };

                                                        return result;
                                                    },
                                                GetConnectionParameters = () =>
                                                    {
                                                        // The selector values are the integer values of
                                                        // LmaxClientConnectionType. Connect casts the chosen
                                                        // SelectItem.Value straight back to that enum, so
                                                        // these items must keep holding those integers.
                                                        List<SelectItem> types = new List<SelectItem>()
                                                                                    {
                                                                                        new SelectItem(a.w.냯냸(), (int)LmaxClientConnectionType.NET),
                                                                                        new SelectItem(a.w.냯낸(), (int)LmaxClientConnectionType.NET_AND_FIX)
                                                                                    };

                                                        // Two groups are returned. Connect reads items by
                                                        // group and item path: a.w.냖() with a.w.냘() or
                                                        // a.w.냄(), and a.w.냋() with the connection, user and
                                                        // password names. Renaming a group or item here
                                                        // without changing Connect makes it use its defaults
                                                        // or fail the login checks.
                                                        IList<SettingItem> result = new List<SettingItem>()
                                                                          {
                                                                              new SettingItemGroup(a.w.냖(),
                                                                                          new List<SettingItem>()
                                                                                              {
                                                                                                  new SettingItemSelectorLocalized(a.w.냘(), types.GetItemByValue((int)LmaxClientConnectionType.NET), types)
                                                                                                      {
                                                                                                          Text = loc.key(a.w.냯낦())
                                                                                                      },
                                                                                                  new SettingItemBoolean(a.w.냄(), true)
                                                                                                  {
                                                                                                      VisibilityMode = VisibilityMode.Advanced
                                                                                                  }
                                                                                              }),
                                                                              new SettingItemGroup(a.w.냋(),
                                                                                          new List<SettingItem>()
                                                                                              {
                                                                                                  new SettingItemRadioLocalized(Vendor.CONNECTION, new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                                                                                                                               new List<SelectItem>
                                                                                                                               {
                                                                                                                                   new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                                                                                                                                   new SelectItem(Vendor.CONNECTION_REAL, Vendor.CONNECTION_REAL)
                                                                                                                               }),
                                                                                                  new SettingItemString(Vendor.LOGIN_PARAMETER_USER, string.Empty),
                                                                                                  new SettingItemPassword(
                                                                                                      Vendor
                                                                                                          .
                                                                                                          LOGIN_PARAMETER_PASSWORD,
                                                                                                      new PasswordHolder(a.w.날(), true, a.w.날()))
                                                                                              })
                                                                          };

                                                        return result;
                                                    },
                                            };

            return vendor;
        }

        /// <summary>
        /// A static constructor runs once, before the first instance is created or any static
        /// member such as GetVendorMetaData is used, so these calls precede all other vendor work
        /// in the process.
        /// </summary>
        static LMAXVendor()
        {
            Shared.낗내.낿(typeof(Core).Assembly.Location);
            Shared.낗내.낿(typeof(LMAXVendor).Assembly.Location);
            Shared.낗낹.낿(typeof(Core).Assembly, typeof(LMAXVendor).Assembly);

            loc.key(a.w.냣());
            loc.key(a.w.넎());
            loc.key(a.w.냤());
            loc.key(a.w.냡());
            loc.key(a.w.낙());
            loc.key(a.w.낗());
        }
        #endregion

        #region Private fields

        /// <summary>
        /// Lmax client library
        /// </summary>
        private readonly LmaxClient lmaxClient;

        /// <summary>
        /// Helper used for open-position snapshots, mid-price lookups, the ping check and most
        /// reports. Connect initializes and connects it only when the browser setting is on, while
        /// Disconnect always disconnects it.
        /// </summary>
        private readonly Shared.TradingSiteAccount instrumentResolver;

        /// <summary>
        /// Second helper signed in with the same credentials. Connect connects it only when the
        /// browser setting is on and the connection type is NET. The expense report uses it when
        /// the client is not NET_AND_FIX, and the constructor also hands it to
        /// AccountMessageGenerator.
        /// </summary>
        private readonly Shared.AccountSiteAccount baOrdersWorker;

        /// <summary>
        /// PnL
        /// </summary>
        private readonly AccountMessageGenerator pnlCalculater;

        /// <summary>
        /// Request id
        /// </summary>
        private long requestId;

        /// <summary>
        /// User login
        /// </summary>
        private string login;

        /// <summary>
        /// Order ids
        /// </summary>
        private readonly HashSet<string> orderIds;

        /// <summary>
        /// List of symbols id
        /// </summary>
        private readonly List<long> instrumentIds;

        /// <summary>
        /// Symbols
        /// </summary>
        private readonly ConcurrentDictionary<string, MessageSymbol> symbols; // key - symbol id

        /// <summary>
        /// Subscribe symbols 
        /// </summary>
        private readonly ConcurrentDictionary<string, Shared.QuoteSubscriptionState> subscriptions; // key - symbol id

        /// <summary>
        /// Opened positions
        /// key - symbol name
        /// </summary>
        private readonly ConcurrentDictionary<string, Dictionary<string, MessageOpenPosition>> openPositions;

        /// <summary>
        /// Holds the last stop-loss and take-profit offsets seen for each position order id,
        /// written at the end of each ProcessPosition pass. The position branches of PlaceOrder,
        /// ModifyOrder and CancelOrder read it to resend the leg they are not changing.
        /// ProcessPosition compares against it to see whether a leg has disappeared.
        /// </summary>
        private readonly ConcurrentDictionary<string, Shared.SlTpOffsets> slTpOffsets;

        /// <summary>
        /// ProcessOrder fills this with the first instruction id it sees for each order id and
        /// never overwrites that entry. PlaceOrder, ModifyOrder and CancelOrder refuse to act on an
        /// id that has no entry yet.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> instructionIds; // key - orderId, value - instructionId

        /// <summary>
        /// Trades built by ProcessTrades wait here until TestTask copies and clears them. Adding
        /// and draining both happen inside lock on this list.
        /// </summary>
        private readonly List<MessageTrade> pendingTrades;

        /// <summary>
        /// Holds the last open-order message pushed for each order id, both real orders and the
        /// take-profit and stop-loss orders ProcessPosition builds. Comparing against it with Deq
        /// suppresses duplicate pushes, and TestTask reports its Count as the open order count.
        /// </summary>
        private readonly ConcurrentDictionary<string, MessageOpenOrder> openOrders;

        /// <summary>
        /// Market order ids already reported closed, so a repeated completion event does not push a
        /// second close. ProcessPosition removes an id when the position with the same id closes.
        /// </summary>
        private readonly HashSet<string> closedMarketOrders;

        /// <summary>
        /// Position order ids whose stop-loss or take-profit update has been sent but not yet seen
        /// back. The position branches add an id before calling UpdateOrder and remove it if the
        /// call returns an error text. Otherwise ProcessPosition removes it after handling that
        /// order, and WaitForModification blocks while the id is present.
        /// </summary>
        private readonly HashSet<string> close2SLOrders = new HashSet<string>();

        /// <summary>
        /// The single account message. GetAccounts creates it, and ProcessAccountState and TestTask
        /// change its fields in place and push the same object again.
        /// </summary>
        public MessageAccount AccountMessage { get; private set; }

        /// <summary>
        /// Created and started at the end of a successful Connect and stopped in Disconnect.
        /// LoadHistoryWithDelay pushes requests into it, so it needs Connect to have finished
        /// first.
        /// </summary>
        private HistoryRequestProcessor HistoryRequestResolver { get; set; }

        /// <summary>
        /// Created at the end of OnConnected and disposed in Disconnect. SubscribeSymbol calls it
        /// without a null check, so a level-one subscription needs OnConnected to have run.
        /// OnBookEvent and TestTask check it for null.
        /// </summary>
        private DayBarMessageFromHistoryCreator dayBarCreator;

        /// <summary>
        /// Instrument names found in this set after ToUpper get a LotSize of 1 in GetSymbols
        /// instead of the contract size.
        /// </summary>
        private readonly HashSet<string> upperCaseFx = new HashSet<string>()
        {
            a.w.냕(),
            a.w.냀(),
            a.w.냞(),
            a.w.냼(),
            a.w.넄(),
        };

        #endregion

        /// <summary>
        /// UTC ticks taken in OnConnected, which are also the starting value of requestId.
        /// Instruction ids that parse as numbers below it are treated as historic by
        /// isMessageFromHistoricOrder.
        /// </summary>
        private long startTrackTicks;

        /// <summary>
        /// Receives PositionEvent messages from lmaxGateway_NewMessage and hands them to
        /// ProcessPosition through OnNotify. Connect starts it before the client connects, and
        /// Disconnect stops it first.
        /// </summary>
        private readonly OpenPositionUpdateProcessor evBatcher;

        /// <summary>
        /// Controls the lifetime of TestTask: OnConnected creates it, and Disconnect cancels it,
        /// disposes it and clears the field.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;

        /// <summary>
        /// Stays true unless the connection setting holds a string other than the demo value. It is
        /// passed to the client and to the browser sign-in, and it picks the tick download step in
        /// GetHistoryMetadata.
        /// </summary>
        private bool isTestConnection = true;

        /// <summary>
        /// Starts true and is cleared at the end of the first ProcessPosition pass. While it is
        /// true, each polling round in ProcessPosition that does not match sleeps an extra second.
        /// </summary>
        private bool ignoreEventProcessing = true;

        /// <summary>
        /// Ping sets this to null and polls until the success or failure callback, or Ping's own
        /// timeout branch, assigns a result.
        /// </summary>
        PingResult testPing;

        /// <summary>
        /// Measures the heartbeat round trip. Ping resets and starts it, and whichever callback or
        /// the timeout comes first stops it and reads Elapsed.
        /// </summary>
        readonly Stopwatch testWatch = new Stopwatch();

        /// <summary>
        /// Initializes a new instance of the <see cref="LMAXVendor"/> class.
        /// </summary>
        public LMAXVendor()
        {
            this.lmaxClient = new LmaxClient();
            // The client's handlers are attached only here, once per instance, and are detached
            // again in Disconnect.
            this.lmaxClient.NewMessage += this.lmaxGateway_NewMessage;
            this.lmaxClient.OnPingSuccsess += LmaxClientOnPingSuccsess;
            this.lmaxClient.OnPingFailed += LmaxClientOnPingFailed;

            this.orderIds = new HashSet<string>();

            this.instrumentIds = new List<long>();
            this.symbols = new ConcurrentDictionary<string, MessageSymbol>();
            this.subscriptions = new ConcurrentDictionary<string, Shared.QuoteSubscriptionState>();
            this.openPositions = new ConcurrentDictionary<string, Dictionary<string, MessageOpenPosition>>();
            this.slTpOffsets = new ConcurrentDictionary<string, Shared.SlTpOffsets>();
            this.instructionIds = new ConcurrentDictionary<string, string>();
            this.pendingTrades = new List<MessageTrade>();
            this.openOrders = new ConcurrentDictionary<string, MessageOpenOrder>();
            this.closedMarketOrders = new HashSet<string>();

            this.instrumentResolver = new Shared.TradingSiteAccount();
            this.baOrdersWorker = new Shared.AccountSiteAccount();
            // At this point this.login has not been assigned, because Connect sets it later, so
            // the generator receives null for that argument.
            this.pnlCalculater = new AccountMessageGenerator(this.lmaxClient, this.instrumentResolver, this.baOrdersWorker, this, this.login);

            evBatcher = new OpenPositionUpdateProcessor
                            {
                                OnNotify = ProcessPosition
                            };

            this.isTestConnection = true;
            this.ignoreEventProcessing = true;
        }

        /// <summary>
        /// Reads the settings in a fixed order (network, user, password, connection kind, broker
        /// type), then connects the client and, with the browser setting on, the sign-in helpers.
        /// Every failure path returns a failed or cancelled result instead of throwing, and any
        /// exception is caught with its message returned. Cancellation is checked only at the
        /// explicit points, so a token cancelled during lmaxClient.Connect is left to that call to
        /// honour.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            try
            {
                // Runs before any setting is read. If it throws, the catch below turns the
                // exception message into a failed result.
                this.CheckLicenceMultiAssetVendor();

                CancellationToken token = connectRequestParameters.CancellationToken;

                if (!NetworkInterface.GetIsNetworkAvailable())
                {
                    return
                        ConnectionResult.CreateFail(
                            loc._(a.w.냮(), $"{nameof(LMAXVendor)}.{nameof(LMAXVendor.Connect)}", a.w.냴())
                            , null);
                }
                
                // Cleared here and set back to true in OnConnected just before the buffered client
                // messages are replayed.
                this.lmaxClient.IsFirstAccountEvent = false;

                // Defaults to false when the item is missing. The item's Value is unboxed straight
                // to bool, so a value of any other type throws and ends in the catch below.
                bool useWebBrowser = false;
                var itemUseWebBrowser = connectRequestParameters.ConnectionSettings.GetItemByPath(a.w.냖(), a.w.냄());

                if (itemUseWebBrowser != null)
                {
                    useWebBrowser = (bool)itemUseWebBrowser.Value;
                }

                string user = string.Empty;

                var itemUser = connectRequestParameters.ConnectionSettings.GetItemByPath(a.w.냋(), LOGIN_PARAMETER_USER);

                if (itemUser != null)
                {
                    user = itemUser.Value.ToString();
                }

                // A missing or empty user name fails before the password is even read.
                if (string.IsNullOrEmpty(user))
                {
                    return
                        ConnectionResult.CreateFail(
                            loc._(a.w.낟(), $"{nameof(LMAXVendor)}.{nameof(LMAXVendor.Connect)}", a.w.냴())
                            , null);
                }

                // A password item whose value is not a PasswordHolder leaves the password empty,
                // which fails the check below.
                string password = string.Empty;

                var itemPassword = connectRequestParameters.ConnectionSettings.GetItemByPath(a.w.냋(), LOGIN_PARAMETER_PASSWORD);

                if (itemPassword != null)
                {
                    PasswordHolder passwordHolder = itemPassword.Value as PasswordHolder;

                    if (passwordHolder != null)
                    {
                        password = passwordHolder.Password;
                    }
                }

                if (string.IsNullOrEmpty(password))
                {
                    return
                        ConnectionResult.CreateFail(
                            loc._(a.w.냆(), $"{nameof(LMAXVendor)}.{nameof(LMAXVendor.Connect)}", a.w.냴())
                            , null);
                }

                // Reset to the demo default on every attempt, so a previous attempt's choice does
                // not carry over. Only a string value different from the demo constant switches
                // the connection to real.
                this.isTestConnection = true;
                
                var itemConnection = connectRequestParameters.ConnectionSettings.GetItemByPath(a.w.냋(), Vendor.CONNECTION);

                if (itemConnection != null)
                {
                    SelectItem connection = itemConnection.Value as SelectItem;

                    if (connection != null)
                    {
                        string typeString = connection.Value as string;

                        if (typeString != null)
                        {
                            this.isTestConnection = typeString == Vendor.CONNECTION_DEMO;
                        }
                    }
                }

                // NET is kept when the item is absent or its value is not a SelectItem. The cast
                // expects one of the integer values set up in GetConnectionParameters.
                LmaxClientConnectionType brokerType = LmaxClientConnectionType.NET;

                var brokerTypeSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(a.w.냖(), a.w.냘());

                if (brokerTypeSetting != null)
                {
                    SelectItem selector = brokerTypeSetting.Value as SelectItem;

                    if (selector != null)
                    {
                        brokerType = (LmaxClientConnectionType)(selector.Value);
                    }
                }

                // Stored before the client connects; the reports built in GenerateReport pass this
                // login on.
                this.login = user;

                if (token.IsCancellationRequested)
                {
                    return
                        ConnectionResult.CreateCancelled(a.w.날());
                }

                // The batcher is running before the client connects, so position events raised
                // during the connection already have a consumer.
                this.evBatcher.Start();
                
                string failReason = string.Empty;

                // The client fills failReason when it fails, and that text becomes the message of
                // the failed result.
                if (!this.lmaxClient.Connect(user, password, brokerType, ref failReason, this.isTestConnection, token))
                {
                    return ConnectionResult.CreateFail(failReason, null);
                }
                
                // Browser sign-in reuses the same user, password and demo flag. On this path
                // instrumentResolver is always connected, baOrdersWorker only for the NET type,
                // and an Error state from either one stops the connection with its message.
                if (useWebBrowser)
                {
                    Shared.BrowserSignIn internalSetting = new Shared.BrowserSignIn(this.login, password, isTestConnection);

                    if (token.IsCancellationRequested)
                    {
                        return
                            ConnectionResult.CreateCancelled(
                                loc._(a.w.날(), $"{nameof(LMAXVendor)}.{nameof(LMAXVendor.Connect)}"));
                    }

                    // Connect via UI
                    this.instrumentResolver.Initialize();
                    ConnectionResult result = this.instrumentResolver.Connect(internalSetting, token);

                    if (result.State == ConnectionState.Error)
                    {
                        return ConnectionResult.CreateFail(result.Message, null);
                    }

                    if (brokerType == LmaxClientConnectionType.NET)
                    {
                        if (token.IsCancellationRequested)
                        {
                            return
                                ConnectionResult.CreateCancelled(
                                    loc._(a.w.날(), $"{nameof(LMAXVendor)}.{nameof(LMAXVendor.Connect)}"));
                        }

                        this.baOrdersWorker.Initialize();
                        ConnectionResult brResult = this.baOrdersWorker.Connect(internalSetting, token);

                        if (brResult.State == ConnectionState.Error)
                        {
                            return ConnectionResult.CreateFail(brResult.Message, null);
                        }
                    }                    
                }

                // History loading is wired up only after every connection step has succeeded,
                // because LoadHistoryWithDelay depends on this processor.
                HistoryRequestResolver = new HistoryRequestProcessor { HistoryLoader = this.LoadLowLevel1History };
                
                HistoryRequestResolver.Start();

                return ConnectionResult.CreateSuccess(loc._(a.w.날()));
            }
            catch (Exception ex)
            {
                return ConnectionResult.CreateFail(ex.Message, null);
            }
        }

        /// <summary>
        /// Shuts down in a fixed order. The position batcher and TestTask stop first, so no further
        /// messages are produced; then day bars, history and PnL; then the sign-in helpers; then
        /// the client handlers before the client itself. dayBarCreator and HistoryRequestResolver
        /// may still be null if OnConnected or Connect did not get that far, hence the
        /// null-conditional calls.
        /// </summary>
        public override void Disconnect()
        {
            this.evBatcher.Stop();

            // Cancelling stops TestTask at its next token check. The field is cleared so the next
            // OnConnected creates a fresh source.
            if (this.cancellationTokenSource != null)
            {
                this.cancellationTokenSource.Cancel();

                this.cancellationTokenSource.Dispose();

                this.cancellationTokenSource = null;
            }

            this.dayBarCreator?.Dispose();

            this.HistoryRequestResolver?.Stop();

            this.pnlCalculater.Enable = false;

            this.instrumentResolver.Disconnect();
            this.baOrdersWorker.Disconnect();

            // Removing the handlers before lmaxClient.Disconnect means nothing the client raises
            // while disconnecting reaches lmaxGateway_NewMessage or the ping callbacks.
            this.lmaxClient.NewMessage -= this.lmaxGateway_NewMessage;
            this.lmaxClient.OnPingSuccsess -= LmaxClientOnPingSuccsess;
            this.lmaxClient.OnPingFailed -= LmaxClientOnPingFailed;

            this.lmaxClient.Disconnect();

            base.Disconnect();
        }

        /// <summary>
        /// Runs after a successful Connect. It warns about clock skew, sets the request id base,
        /// subscribes every instrument collected by GetSymbols and replays buffered client
        /// messages. It then starts TestTask, the trading-status subscriptions and the day bar
        /// creator. An early return on cancellation inside the subscribe loop skips everything
        /// after it, including TestTask and dayBarCreator.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            int serverTimeOffset = (int)Core.Instance.TimeUtils.ServerTimeOffset.TotalMilliseconds;

            // Only a skew of more than two minutes, in either direction, is reported. For an
            // offset of -150000 ms the ticket shows 00:02:30, and the sign of the offset picks one
            // of the two text fragments.
            if (Math.Abs(serverTimeOffset) > TimeSpan.FromMinutes(2).TotalMilliseconds)
            {
                this.PushMessage(
                    MessageDealTicket.CreateInfoDealTicket(
                        a.w.남(),
                        $"{a.w.낺()}{TimeSpan.FromMilliseconds(Math.Abs(serverTimeOffset))}{a.w.낚()}{(serverTimeOffset > 0 ? a.w.낸() : a.w.냸())}{a.w.낦()}"));
            }

            // Request ids continue from the current UTC ticks, so every id GetRequestId makes
            // after this point is greater than startTrackTicks. For example, if the ticks were
            // 5000, the first id would be 5001.
            this.startTrackTicks = this.requestId = Core.Instance.TimeUtils.DateTimeUtcNow.Ticks;

            this.pnlCalculater.Enable = true;

            // Subscribes only to the ids GetSymbols collected, so the symbols must have been
            // loaded before this runs.
            for (int i = 0; i < this.instrumentIds.Count; i++)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                this.lmaxClient.Subscribe(this.instrumentIds[i]);
            }

            // Set to true before the replay; Connect had set it to false for the whole connection
            // phase.
            this.lmaxClient.IsFirstAccountEvent = true;

            // Client messages kept in the client's _packages list are dispatched through the same
            // handler as live ones, then the list is cleared so none is handled twice.
            for (int i = 0; i < this.lmaxClient._packages.Count; i++)
            {
                this.lmaxGateway_NewMessage(this.lmaxClient._packages[i]);
            }

            this.lmaxClient._packages.Clear();

            this.cancellationTokenSource = new CancellationTokenSource();

            CancellationToken tokenTest = this.cancellationTokenSource.Token;

            // TestTask gets its own token rather than the connect token, so it keeps running until
            // Disconnect cancels it.
            Task.Factory.StartNew(() => this.TestTask(tokenTest), tokenTest);

            // Trading-status subscriptions run in the background under the connect token.
            // Cancelling that token stops only this loop, while TestTask keeps running.
            Task.Factory.StartNew(() =>
                                      {
                                          for (int i = 0; i < this.instrumentIds.Count; i++)
                                          {
                                              if (token.IsCancellationRequested)
                                              {
                                                  return;
                                              }

                                              this.lmaxClient.SubscribeOnTradingStatus(this.instrumentIds[i]);
                                          }
                                      }, token);

            // Day bars are generated on three threads from history loaded with delay 1 and pushed
            // through PushMessage. The Ticks of each bar is reset to 0 by CorrectDayBar.
            this.dayBarCreator = new DayBarMessageFromHistoryCreator()
                        {
                            GenerationThreadsCount = 3,
                            LoadHistory = historyParameters => this.LoadHistoryWithDelay(historyParameters, 1),
                            CorrectDayBar = dayBar => { dayBar.Ticks = 0; },
                            PushMessage = this.PushMessage
                        };

            ((DayBarMessageCreator)this.dayBarCreator).Initialize();
        }

        /// <summary>
        /// Gets account information 
        /// </summary>
        /// <returns>Account information</returns>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // A null balance gives an empty list and leaves AccountMessage unchanged.
            AccountDetails account = this.lmaxClient.GetBalance();

            if (account == null)
            {
                return new List<MessageAccount>();
            }
            
            // The account currency is announced as an asset before the account message that refers
            // to it.
            this.PushAssetInfo(account.Currency);
            
            // ProcessAccountState later looks up three of these items by Id to write available
            // funds, margin and unrealised PnL from the event, and TestTask looks up two more to
            // write position and order counts. Each Id here must stay identical to the one those
            // methods search for, or their update is silently skipped.
            MessageAccount message = new MessageAccount { AccountName = account.Username, AccountId = account.AccountId.ToString(), AssetId = account.Currency
                , AccountAdditionalInfo =
                    new List<AdditionalInfoItem>
                        {
                            new AdditionalInfoItem()
                                {
                                    Id = a.w.낽(), NameKey = loc.key(a.w.낽()), GroupInfo = a.w.냵(), SortIndex = 2, ToolTipKey = loc.key(a.w.낽()), DataType = ComparingType.Double, Hidden = false, FormatingType = AdditionalInfoItemFormatingType.AssetAmount
                                },
                            new AdditionalInfoItem()
                                {
                                    Id = a.w.냚(), NameKey = loc.key(a.w.냚()), GroupInfo = a.w.냵(), SortIndex = 4, ToolTipKey = loc.key(a.w.냚()), DataType = ComparingType.Double, Hidden = false, FormatingType = AdditionalInfoItemFormatingType.AssetAmount
                                },
                            new AdditionalInfoItem()
                                {
                                    Id = a.w.냇(), NameKey = loc.key(a.w.냇()), GroupInfo = a.w.넁(), SortIndex = 12, ToolTipKey = loc.key(a.w.냇()), DataType = ComparingType.Double, Hidden = false, FormatingType = AdditionalInfoItemFormatingType.AssetAmount
                                },
                            new AdditionalInfoItem()
                                {
                                    Id = a.w.넏(), NameKey = loc.key(a.w.넏()), GroupInfo = a.w.넁(), SortIndex = 201, ToolTipKey = loc.key(a.w.넏()), DataType = ComparingType.Double, Hidden = false
                                },
                            new AdditionalInfoItem()
                                {
                                    Id = a.w.냧(), NameKey = loc.key(a.w.냧()), GroupInfo = a.w.넁(), SortIndex = 202, ToolTipKey = loc.key(a.w.냧()), DataType = ComparingType.Double, Hidden = false
                                },
                            new AdditionalInfoItem
                                {
                                    Id = a.w.냪(), NameKey = loc.key(a.w.냪()), GroupInfo = a.w.냟(), SortIndex = 410, ToolTipKey = loc.key(a.w.냪()), DataType = ComparingType.Double, Hidden = false
                                },
                            new AdditionalInfoItem
                                {
                                    Id = a.w.넑(), NameKey = loc.key(a.w.넑()), GroupInfo = a.w.냟(), SortIndex = 420, ToolTipKey = loc.key(a.w.넑()), DataType = ComparingType.Double, Hidden = false
                                }
                        }
                };
            
            // Stored before CheckAccountStateRequest, so an account-state reply that arrives at
            // once finds a non-null AccountMessage in ProcessAccountState.
            this.AccountMessage = message;

            this.lmaxClient.CheckAccountStateRequest();

            return new List<MessageAccount>() { message };
        }

        /// <summary>
        /// Returns a fixed rule set in which every rule is false except the last. Three rule names
        /// appear twice, once for each of the order type ids a.w.낕() and a.w.낢(), which PlaceOrder
        /// maps to limit and stop specifications.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            IList<MessageRule> rules = new List<MessageRule>
                                           {
                                               new MessageRule
                                                   {
                                                       Name = a.w.낵(), 
                                                       Value = false
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.났(), 
                                                       Value = false
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낡(), 
                                                       Value = false
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낲(), 
                                                       Value = false,
                                                       OrderTypeId = a.w.낕()
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낲(), 
                                                       Value = false,
                                                       OrderTypeId = a.w.낢()
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낶(), 
                                                       Value = false,
                                                       OrderTypeId = a.w.낕()
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낶(), 
                                                       Value = false,
                                                       OrderTypeId = a.w.낢()
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낾(), 
                                                       Value = false,
                                                       OrderTypeId = a.w.낕()
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낾(), 
                                                       Value = false,
                                                       OrderTypeId = a.w.낢()
                                                   },
                                               new MessageRule
                                                   {
                                                       Name = a.w.낓(), 
                                                       Value = true
                                                   }
                                           };

            return rules;
        }

        /// <summary>
        /// Gets symbols that are supported by the vendor
        /// </summary>
        /// <param name="token">Cancellation token</param>
        /// <returns>List of vendor symbols</returns>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            // Divisor for the commission rate shown in the non-fixed branch below; a rate of 2.5,
            // for example, is shown as 0.025 followed by a suffix.
            int contractSize = 100;

            List<MessageSymbol> messages = new List<MessageSymbol>();

            // Each instrument that is kept is also added to instrumentIds and symbols. Calling
            // GetSymbols again appends its ids a second time and overwrites the symbol entries.
            List<Instrument> tmpInstrument = this.lmaxClient.GetInstruments();

            for (int i = 0; i < tmpInstrument.Count; i++)
            {
                Instrument instrument = tmpInstrument[i];

                // Instruments whose name contains this fragment, compared ignoring case, are
                // skipped entirely and are never subscribed in OnConnected.
                if (instrument.Name.Contains(a.w.낻(), StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }

                // The symbol id is the numeric instrument id as a string, the same key used by
                // subscriptions, symbols and the session containers. MaxLot is clamped to
                // int.MaxValue and truncated by the int cast, so 1500.7 becomes 1500. MinLot
                // equals LotStep, and the single variable tick entry holds the price increment.
                MessageSymbol message = new MessageSymbol(instrument.Id.ToString())
                {
                    Name = instrument.Name.ToUpperInvariant(),
                    QuotingType = SymbolQuotingType.Normal,
                    LotStep = (double)instrument.OrderBook.QuantityIncrement,
                    MinLot = (double)instrument.OrderBook.QuantityIncrement,
                    MaxLot = (double)(instrument.Risk.MaximumPosition > int.MaxValue ? int.MaxValue : (int)instrument.Risk.MaximumPosition),
                    NettingType = NettingType.OTC,
                    AllowCalculateRealtimeTicks = false,
                    VolumeType = SymbolVolumeType.Simple,
                    DeltaCalculationType = DeltaCalculationType.NoDeltaCalculation,
                    SessionsContainerId = instrument.Id.ToString(),
                    VariableTickList = new List<VariableTick> { new VariableTick((double)instrument.OrderBook.PriceIncrement, 1.0) }
                };

                message.Description = SymbolDefaultDescriptions.GetDefaultDescription(message.Name);

                string assetClass = instrument.Underlying.AssetClass;

                // Under the first asset class, names found in the shared crypto list become Crypto
                // with their own group, and the rest become Forex with no group. The second asset
                // class is always Crypto, split into two groups by another list. Names in neither
                // class keep the default symbol type.
                if (assetClass == a.w.냐())
                {
                    if (Shared.VendorToolKit.CryptoCurrencies.Contains(message.Name))
                    {
                        message.SymbolType = SymbolType.Crypto;
                        message.GroupId = a.w.냜();
                    }
                    else
                    {
                        message.SymbolType = SymbolType.Forex;
                    }
                }
                else if (assetClass == a.w.냝())
                {
                    message.SymbolType = SymbolType.Crypto;

                    if (Shared.VendorToolKit.SecondGroupCryptoInstruments.Contains(message.Name))
                    {
                        message.GroupId = a.w.냻();
                    }
                    else
                    {
                        message.GroupId = a.w.냁();
                    }
                }

                // With a QuantityIncrement of 0.1 and a contract size of 10000, LotSize is 10000
                // and NotionalValueStep is 1000. For a name in upperCaseFx, LotSize is 1 and the
                // step is 0.1. The contract size is cast to int first, dropping any fraction.
                message.LotSize = (double)(this.upperCaseFx.Contains(instrument.Name.ToUpper()) ? 1 : (int)instrument.Contract.ContractSize);
                message.NotionalValueStep = message.LotStep * message.LotSize;

                // Only Forex symbols get a product asset taken from the unit of measure. Every
                // symbol has its quoting currency pushed as an asset before that id is used.
                if (message.SymbolType == SymbolType.Forex)
                {
                    this.PushAssetInfo(instrument.Contract.UnitOfMeasure);
                    message.ProductAssetId = instrument.Contract.UnitOfMeasure;
                }

                this.PushAssetInfo(instrument.Contract.Currency);
                message.QuotingCurrencyAssetID = instrument.Contract.Currency;

                // Margin is shown as MarginRate / 100, so 5 becomes 0.05 before formatting. The
                // minimum commission is a number, and the other entries are strings built from
                // instrument fields.
                message.SymbolAdditionalInfo = new List<AdditionalInfoItem>
                    {
                        new AdditionalInfoItem
                            {
                                Id = a.w.냠(), NameKey = loc.key(a.w.낔()), GroupInfo = a.w.냱(), SortIndex = 50, ToolTipKey = loc.key(a.w.낔()), DataType = ComparingType.String, Value = String.Join(a.w.냩(), instrument.Calendar.TradingDays.Select(d => d.GetDescription())), Hidden = false
                            },
                        
                        new AdditionalInfoItem
                            {
                                Id = a.w.냗(), NameKey = loc.key(a.w.냿()), GroupInfo = a.w.냱(), SortIndex = 60, ToolTipKey = loc.key(a.w.냿()), DataType = ComparingType.String, Value = $"{instrument.OrderBook.VolatilityBandPercentage}{a.w.낫()}", Hidden = false
                            },

                        new AdditionalInfoItem
                            {
                                Id = a.w.냃(), NameKey = loc.key(a.w.냒()), GroupInfo = a.w.넊(), SortIndex = 50, ToolTipKey = loc.key(a.w.냒()), DataType = ComparingType.String, Value = (instrument.Risk.MarginRate / 100).ToString(a.w.넇()), Hidden = false
                            },
                        new AdditionalInfoItem
                            {
                                Id = a.w.낖(), NameKey = loc.key(a.w.넃()), GroupInfo = a.w.냾(), SortIndex = 50, ToolTipKey = loc.key(a.w.넃()), DataType = ComparingType.Double, Value = ((double)instrument.Commercial.MinimumCommission), Hidden = false
                            },
                    };

                // Both funding entries share one condition: a premium percentage is present and
                // the base rate is non-empty. The second entry shows FundingReductionPercentage in
                // its text.
                if (instrument.Underlying.AssetClass == a.w.냝())
                {
                    if (instrument.Commercial.FundingPremiumPercentage.HasValue && !string.IsNullOrEmpty(instrument.Commercial.FundingBaseRate))
                    {
                        message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                                {
                                    Id = a.w.냔(), NameKey = loc.key(a.w.냦()), GroupInfo = a.w.냾(), SortIndex = 70, ToolTipKey = loc.key(a.w.냦()), DataType = ComparingType.String, Value = $"{instrument.Commercial.FundingBaseRate}{a.w.냳()}{instrument.Commercial.FundingPremiumPercentage}{a.w.넋()}", Hidden = false
                            });
                    }

                    if (instrument.Commercial.FundingPremiumPercentage.HasValue && !string.IsNullOrEmpty(instrument.Commercial.FundingBaseRate))
                    {
                        message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                                {
                                    Id = a.w.냍(), NameKey = loc.key(a.w.냉()), GroupInfo = a.w.냾(), SortIndex = 80, ToolTipKey = loc.key(a.w.냉()), DataType = ComparingType.String, Value = $"{instrument.Commercial.FundingBaseRate}{a.w.냰()}{instrument.Commercial.FundingReductionPercentage}{a.w.넋()}", Hidden = false
                            });
                    }
                }
                else
                {
                    // Each swap entry is added only when its own swap value is present, so a
                    // symbol can show one, both or neither.
                    if (instrument.Commercial.LongSwapPoints.HasValue)
                    {
                        message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                                {
                                    Id = a.w.넆(), NameKey = loc.key(a.w.냨()), GroupInfo = a.w.냾(), SortIndex = 70, ToolTipKey = loc.key(a.w.냨()), DataType = ComparingType.Double, Value = ((double)instrument.Commercial.LongSwapPoints.Value), Hidden = false
                            });
                    }

                    if (instrument.Commercial.ShortSwapPoints.HasValue)
                    {
                        message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                                {
                                    Id = a.w.냺(), NameKey = loc.key(a.w.낳()), GroupInfo = a.w.냾(), SortIndex = 80, ToolTipKey = loc.key(a.w.낳()), DataType = ComparingType.Double, Value = ((double)instrument.Commercial.ShortSwapPoints.Value), Hidden = false
                            });
                    }
                }
                
                // Fixed-commission symbols show an amount per contract followed by the unit of
                // measure; the others show the rate divided by contractSize. Both branches use the
                // same Id, so each symbol has exactly one commission entry.
                if (LMAXToolKit.IsUsesFixedCommission(instrument))
                {
                    message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                            {
                                Id = a.w.냈(),
                                NameKey = loc.key(a.w.냈()),
                                GroupInfo = a.w.냾(),
                                SortIndex = 60,
                                ToolTipKey = loc.key(a.w.냈()),
                                DataType = ComparingType.String,
                                Value =
                                        instrument.Commercial.AggressiveCommissionPerContract
                                        +
                                        a.w.낚()
                                        +
                                        instrument.Contract.UnitOfMeasure,
                                Hidden = false
                            });
                }
                else
                {
                    message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                            {
                                Id = a.w.냈(), NameKey = loc.key(a.w.냈()), GroupInfo = a.w.냾(), SortIndex = 60, ToolTipKey = loc.key(a.w.냈()), DataType = ComparingType.String, Value = $"{instrument.Commercial.AggressiveCommissionRate / contractSize}{a.w.낛()}", Hidden = false
                            });
                }

                messages.Add(message);
                this.instrumentIds.Add(instrument.Id);

                this.symbols[message.Id] = message;
            }

            return messages;
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes() { SymbolTypes = new List<SymbolType> { SymbolType.Crypto, SymbolType.Forex } };
        }

        public override IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token)
        {
            // The three group ids match those assigned in GetSymbols; Forex symbols get no group
            // and are not listed here.
            IList<MessageSymbolGroup> messages = new List<MessageSymbolGroup> { new MessageSymbolGroup { Id = a.w.냁(), GroupName = loc.key(a.w.냫()) }, new MessageSymbolGroup { Id = a.w.냜(), GroupName = loc.key(a.w.넀()) }, new MessageSymbolGroup { Id = a.w.냻(), GroupName = loc.key(a.w.냹()) }};

            return messages;
        }

        /// <summary>
        /// Gets sessions information
        /// </summary>
        /// <param name="token">Cancellation token</param>
        /// <returns>List of sessions</returns>
        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            // Builds one container per instrument, keyed by instrument id to match
            // SessionsContainerId. Each holds one day session from Calendar.Open to
            // Calendar.Close, converted to a UTC time of day. Instruments are fetched before the
            // cancellation check, and an unknown time zone falls back to UTC.
            List<Instrument> instruments = this.lmaxClient.GetInstruments();

            if (token.IsCancellationRequested)
            {
                return new List<MessageSessionsContainer>();
            }

            return instruments
                .Select(
                    instrument => new MessageSessionsContainer
                    {
                        Id = instrument.Id.ToString(),
                        SessionsSets = new[]
                            {
                                new SessionsSet
                                    {
                                        Sessions = new[]
                                                       {
                                                           new Session(a.w.냯낽(), TimeSpan_To_TradingPlatformTimeSpan(instrument.Calendar.Open, Shared.TimeZoneLookup.Find(instrument.Calendar.TimeZone) ?? TimeZoneInfo.Utc), TimeSpan_To_TradingPlatformTimeSpan(
                                                                instrument.Calendar.Close, Shared.TimeZoneLookup.Find(instrument.Calendar.TimeZone) ?? TimeZoneInfo.Utc), SessionType.Day, false)
                                                       },
                                        Days = instrument.Calendar.TradingDays.ToArray()
                                    }
                            },
                    }).ToList();
        }

        /// <summary>
        /// Subscribes the specified symbol for quotes 
        /// </summary>
        /// <param name="parameters"></param>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Subscription flags are kept per symbol id, and the state object is created on first
            // use. OneLevel also starts day bar creation from Bid history, and AllLevels asks the
            // client for depth. Any other type returns before the replay below.
            string symbolId = parameters.SymbolId;

            Shared.QuoteSubscriptionState temp;

            if (!this.subscriptions.TryGetValue(symbolId, out temp))
            {
                this.subscriptions[symbolId] = temp = new Shared.QuoteSubscriptionState();
            }

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.OneLevel:
                    {
                        temp.IsLevelOneSubscribed = true;

                        // dayBarCreator is created in OnConnected, so this branch needs
                        // OnConnected to have run.
                        this.dayBarCreator.CreateDbFromHistory(parameters.SymbolId, HistoryType.Bid, null);

                        break;
                    }

                case SubscribeQuoteType.AllLevels:
                    {
                        temp.IsAllLevelsSubscribed = true;

                        this.lmaxClient.LevelSubsription(symbolId, true);

                        break;
                    }

                default:
                    {
                        return;
                    }
            }

            // Replays the last stored book event, so a new subscriber gets a quote or depth at
            // once instead of waiting for the next market change.
            if (temp.LastBookEvent != null)
            {
                this.OnBookEvent(temp.LastBookEvent);
            }
        }

        /// <summary>
        /// Unsubscribes the specified symbol from quotes 
        /// </summary>
        /// <param name="parameters"></param>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Does nothing for a symbol that was never seen. OneLevel only clears its flag and
            // leaves the day bar work alone. For AllLevels only the client subscription is
            // changed, and the IsAllLevelsSubscribed flag is left as it is.
            string symbolId = parameters.SymbolId;

            Shared.QuoteSubscriptionState temp;

            if (!this.subscriptions.TryGetValue(symbolId, out temp))
            {
                return;
            }

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.OneLevel:
                    {
                        temp.IsLevelOneSubscribed = false;

                        break;
                    }

                case SubscribeQuoteType.AllLevels:
                    {
                        this.lmaxClient.LevelSubsription(this.lmaxClient.GetInstrumentID(symbolId).ToString(), false);

                        break;
                    }
            }
        }

        /// <summary>
        /// Stores every book event per symbol, even when nothing is subscribed, so SubscribeSymbol
        /// can replay it later. With level one subscribed it builds a top-of-book quote and feeds
        /// the day bar creator. For NET connections OnLevel2 then builds depth from the same event.
        /// </summary>
        private void OnBookEvent(OrderBookEvent orderBookEvent)
        {
            Instrument instrument = this.lmaxClient.GetInstrument(orderBookEvent.InstrumentId);

            if (instrument == null)
            {
                return;
            }

            string symbolId = instrument.Id.ToString();

            Shared.QuoteSubscriptionState temp;
            if (!this.subscriptions.TryGetValue(symbolId, out temp))
            {
                this.subscriptions[symbolId] = temp = new Shared.QuoteSubscriptionState();
            }

            temp.LastBookEvent = orderBookEvent;

            if (!temp.IsLevelOneSubscribed && !temp.IsAllLevelsSubscribed)
            {
                return;
            }

            // The LMAX timestamp is converted by LMAXToolKit into .NET ticks before it becomes a
            // DateTime.
            DateTime timestamp = new DateTime(LMAXToolKit.LMAXTicksToMicrosoftTicks(orderBookEvent.Timestamp));

            if (temp.IsLevelOneSubscribed)
            {
                // An empty side stays NaN. Bids with no asks give a quote with a NaN ask, which is
                // still pushed because one side is a number; a quote with both sides NaN is not
                // pushed.
                double bid = double.NaN;
                double bidSize = double.NaN;

                if (orderBookEvent.BidPrices.Count > 0)
                {
                    bid = (double)orderBookEvent.BidPrices[0].Price;
                    bidSize = (double)orderBookEvent.BidPrices[0].Quantity;
                }

                double ask = double.NaN;
                double askSize = double.NaN;

                if (orderBookEvent.AskPrices.Count > 0)
                {
                    ask = (double)orderBookEvent.AskPrices[0].Price;
                    askSize = (double)orderBookEvent.AskPrices[0].Quantity;
                }

                Quote quote = new Quote(symbolId, bid, bidSize, ask, askSize, timestamp);

                if (!double.IsNaN(quote.Bid) || !double.IsNaN(quote.Ask))
                {
                    this.PushMessage(quote);
                }

                // Every level-one quote goes to the day bar creator, and a bar is pushed only when
                // the creator returns one.
                if (this.dayBarCreator != null)
                {
                    DayBar dayBar = this.dayBarCreator.ProcessQuote(quote);

                    if (dayBar != null)
                    {
                        this.PushMessage(dayBar);
                    }
                }
            }

            // Only NET connections derive depth from this event. Level2OrderBookEvent messages
            // reach OnLevel2 straight from the dispatcher.
            if (this.lmaxClient.connectionType == LmaxClientConnectionType.NET)
            {
                this.OnLevel2(orderBookEvent);
            }
        }

        /// <summary>
        /// Builds a full depth snapshot with one Level2Quote per ask and bid level, in the order
        /// the event lists them. Nothing is pushed unless depth is subscribed for the symbol. The
        /// second IsAllLevelsSubscribed check is always true after the early return.
        /// </summary>
        private void OnLevel2(OrderBookEvent orderBookEvent)
        {
            Instrument instrument = this.lmaxClient.GetInstrument(orderBookEvent.InstrumentId);

            if (instrument == null)
            {
                return;
            }

            string symbolId = instrument.Id.ToString();

            Shared.QuoteSubscriptionState temp;
            if (!this.subscriptions.TryGetValue(symbolId, out temp))
            {
                this.subscriptions[symbolId] = temp = new Shared.QuoteSubscriptionState();
            }

            if (!temp.IsAllLevelsSubscribed)
            {
                return;
            }

            DateTime timestamp = new DateTime(LMAXToolKit.LMAXTicksToMicrosoftTicks(orderBookEvent.Timestamp));

            if (temp.IsAllLevelsSubscribed)
            {
                DOMQuote domQuote = new DOMQuote(symbolId, timestamp);

                // Asks
                for (int i = 0; i < orderBookEvent.AskPrices.Count; i++)
                {
                    // The index suffix i makes each level id unique within its side. Asks and bids
                    // share the same id pattern and are told apart by QuotePriceType.
                    Level2Quote level2Quote = new Level2Quote(QuotePriceType.Ask, symbolId, a.w.냎() + a.w.넉() + i, (double)orderBookEvent.AskPrices[i].Price, (double)orderBookEvent.AskPrices[i].Quantity, timestamp);
                    domQuote.Asks.Add(level2Quote);
                }

                // Bids
                for (int i = 0; i < orderBookEvent.BidPrices.Count; i++)
                {
                    Level2Quote level2Quote = new Level2Quote(QuotePriceType.Bid, symbolId, a.w.냎() + a.w.넉() + i, (double)orderBookEvent.BidPrices[i].Price, (double)orderBookEvent.BidPrices[i].Quantity, timestamp);
                    domQuote.Bids.Add(level2Quote);
                }

                this.PushMessage(domQuote);
            }
        }

        /// <summary>
        /// Gets history metadata info
        /// </summary>
        /// <returns>History metadata object</returns>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            // Time bars are offered only as one-minute and one-day Bid or Ask history, and ticks
            // only as Last. LoadLowLevel1History throws for any other base period, so these lists
            // and that method must change together.
            HistoryMetadata metadata = new HistoryMetadata();
            {
                metadata.AllowedAggregations = new[] { a.w.낥(), a.w.낼() };

                metadata.AllowedPeriodsHistoryAggregationTime = new[]
                    {
                        Period.MIN1,
                        Period.DAY1,
                    };

                metadata.AllowedHistoryTypesHistoryAggregationTime = new[]
                    {
                        HistoryType.Bid,
                        HistoryType.Ask,
                    };

                metadata.AllowedHistoryTypesHistoryAggregationTick = new[]
                    {
                        HistoryType.Last
                    };

                // Tick history downloads in steps of five days on demo connections and three days
                // on real ones.
                metadata.DownloadingStep_Tick = TimeSpan.FromDays(isTestConnection ? 5 : 3);
            }

            return metadata;
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return LoadHistoryWithDelay(requestParameters, 0);
        }

        /// <summary>
        /// Turns the asynchronous processor into a blocking call. It queues the request with a
        /// callback that stores the result and sets a flag, then polls every 200 ms until the flag
        /// is set. Intervals shorter than one millisecond return an empty list at once. The delay
        /// is 0 for platform requests and 1 for day bar loads, and the symbol text is passed as the
        /// third argument.
        /// </summary>
        private IList<IHistoryItem> LoadHistoryWithDelay(HistoryRequestParameters requestParameters, int delay)
        {
            IList<IHistoryItem> tempList = new List<IHistoryItem>();

            if (requestParameters.Interval.GetLength().TotalMilliseconds < 1)
                return tempList;

            var isDone = false;

            Action<IList<IHistoryItem>> callback = (history) =>
                    {
                        tempList = history;
                        isDone = true;
                    };

            HistoryRequestResolver.Push(new HistoryRequestItem { Parameters = requestParameters, Callback = callback }, delay, $"{requestParameters.Symbol}");

            while (!isDone)
            {
                // Waiting on the request's token means that a cancellation throws
                // OperationCanceledException out of this method instead of returning a list.
                Task.Delay(200, requestParameters.CancellationToken).Wait(requestParameters.CancellationToken);
            }

            return tempList;
        }

        /// <summary>
        /// Loads ticks directly. For time bars the client returns the completed bars, and the
        /// unfinished tail after them is rebuilt from finer data: one-minute bars for minute
        /// periods, Last ticks for day periods. The platform's processor aggregates that data into
        /// the requested period and appends it.
        /// </summary>
        private IList<IHistoryItem> LoadLowLevel1History(HistoryRequestParameters requestParameters)
        {
            // tick history is requested either for a specific period or from the current day BUT NOT FOR EARLIER DATES
            if (requestParameters.Aggregation is HistoryAggregationTick)
            {
                return this.lmaxClient.HistoryTickDataRequest(requestParameters);
            }

            if (requestParameters.Aggregation is HistoryAggregationTime bars)
            {
                List<IHistoryItem> historyItemsList = this.lmaxClient.HistoryBarDataRequest(requestParameters);
                
                long fromTicks = requestParameters.FromTime.Ticks;
                var lastItem = historyItemsList.LastOrDefault();

                // With MIN1 bars, if the last bar starts at 10:05 the tail request starts at
                // 10:06.
                if (lastItem != null)
                {
                    fromTicks = lastItem.TicksLeft + bars.Period.Ticks;
                }
                else
                {
                    // With no bars at all, a FromTime at least one period in the past means
                    // nothing more is expected, and the empty list is returned. Otherwise the tail
                    // starts at the current day or minute; with MIN1 and now at 10:07:42, that is
                    // 10:07:00.
                    var nowtm = Core.Instance.TimeUtils.DateTimeUtcNow;

                    if ((nowtm - requestParameters.FromTime).Ticks >= bars.Period.Ticks)
                    {
                        // all history received
                        return historyItemsList;
                    }

                    switch (bars.Period.BasePeriod)
                    {
                        case BasePeriod.Day:
                            fromTicks = nowtm.Date.Ticks;
                            break;

                        case BasePeriod.Minute:
                            fromTicks = new DateTime(
                                nowtm.Year,
                                nowtm.Month,
                                nowtm.Day,
                                nowtm.Hour,
                                nowtm.Minute,
                                0,
                                DateTimeKind.Utc).Ticks;
                            break;
                    }
                }

                HistoryRequestParameters barsRequestParameter = new HistoryRequestParameters(requestParameters);

                // A minute tail request comes back through this method as a time aggregation, so
                // it gets its own tail step in turn. The day tail request becomes a tick request
                // and stops at the first branch. Any other base period throws here, including one
                // that passed the earlier switch unchanged.
                switch (bars.Period.BasePeriod)
                {
                    case BasePeriod.Minute:
                        barsRequestParameter.Aggregation = new HistoryAggregationTime(Period.MIN1, bars.HistoryType);
                        break;
                    case BasePeriod.Day:
                        barsRequestParameter.Aggregation = new HistoryAggregationTick(HistoryType.Last);
                        break;
                    default:
                        throw new Exception(a.w.냥());
                }

                barsRequestParameter.FromTime = new DateTime(fromTicks, DateTimeKind.Utc);

                // On cancellation, either before or after loading the tail, only the completed
                // bars are returned.
                if (barsRequestParameter.CancellationToken.IsCancellationRequested)
                {
                    return historyItemsList;
                }

                List<IHistoryItem> subItems = new List<IHistoryItem>(this.LoadLowLevel1History(barsRequestParameter));

                if (barsRequestParameter.CancellationToken.IsCancellationRequested)
                {
                    return historyItemsList;
                }

                // The processor is built from the original request, so it aggregates into the
                // requested period, and the finally block disposes it even if aggregation throws.
                // The HistoryHolder receives 100 as its third argument.
                IHistoryProcessor processor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(requestParameters);

                try
                {
                    var historyItems = processor.AggregateHistory(new HistoryHolder(subItems, barsRequestParameter, 100));
                    historyItemsList.AddRange(historyItems);
                    return historyItemsList;
                }
                finally
                {
                    if (processor != null) processor.Dispose();
                }
            }

            return new List<IHistoryItem>();
        }
        #region Trade
        
        public override IList<TradingPlatform.BusinessLayer.OrderType> GetAllowedOrderTypes(CancellationToken token) => OrderTypePatterns.Allowed();

        /// <summary>
        /// Places order
        /// </summary>
        /// <param name="request"></param>
        /// <returns>Operation result</returns>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters request)
        {
            // Without a PositionId it places a new limit, market or stop order. With a PositionId
            // it instead changes the stop-loss or take-profit of that position's order, and it
            // rejects the call while an earlier change to the same order is still pending. Unknown
            // symbols, instruments and order types return errors before anything is sent.
            TradingOperationResult result = TradingOperationResult.CreateSuccess(request.RequestId);

            MessageSymbol message;

            if (!this.symbols.TryGetValue(request.Symbol.Id, out message))
            {
                result = TradingOperationResult.CreateError(
                    request.RequestId,
                    a.w.냽());
                return result;
            }

            // The instrument is looked up by symbol name, and a result of -1 is treated as not
            // found.
            long instrumentId = this.lmaxClient.GetInstrumentID(message.Name);

            if (instrumentId == -1)
            {
                result = TradingOperationResult.CreateError(
                    request.RequestId,
                    a.w.냽());
                return result;
            }

            string orderType = request.OrderTypeId;

            Com.Lmax.Api.TimeInForce timeInForce = LMAXToolKit.ConvertToLMAXTimeInForce(request.TimeInForce);
            // LMAX takes signed quantities: selling 3 lots is sent as -3, and buying 3 lots stays
            // 3.
            decimal quantity = (request.Side == Side.Sell ? -1 : 1) * (decimal)request.Quantity;
            // SL and TP arrive in ticks and are turned into price offsets using the first tick
            // size; 20 ticks × 0.00001 gives 0.0002. ProcessOrder divides by PriceIncrement to
            // turn them back into ticks.
            double ties = message.VariableTickList[0].TickSize;

            if (string.IsNullOrEmpty(request.PositionId))
            {
                SlTpHolder sl = request.StopLoss;
                SlTpHolder tp = request.TakeProfit;

                decimal? stopLossOffset = sl == null ? (decimal?)null :
                    (decimal)(sl.Price * ties);

                decimal? takeProfitOffset = tp == null ? (decimal?)null :
                    (decimal)(tp.Price * ties);

                OrderSpecification OrderSpecification;

                if (orderType == a.w.낕())
                {
                    // Each specification gets a fresh request id from GetRequestId, which also
                    // records that id in orderIds.
                    OrderSpecification = new LimitOrderSpecification(this.GetRequestId(), instrumentId, (decimal)request.Price, quantity, timeInForce, stopLossOffset, takeProfitOffset);
                }
                else if (orderType == a.w.낝())
                {
                    OrderSpecification = new MarketOrderSpecification(this.GetRequestId(), instrumentId, quantity, timeInForce, stopLossOffset, takeProfitOffset);
                }
                else if (orderType == a.w.낢())
                {
                    OrderSpecification = new StopOrderSpecification(this.GetRequestId(), instrumentId, (decimal)request.TriggerPrice, quantity, timeInForce, stopLossOffset, takeProfitOffset);
                }
                else
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낹());
                    return result;
                }

                string msg;

                // The client's message text becomes the text of both the success result and the
                // error result.
                if (this.lmaxClient.PlaceOrder(OrderSpecification, out msg))
                {
                    result = TradingOperationResult.CreateSuccess(request.RequestId, msg);
                }
                else
                {
                    result = TradingOperationResult.CreateError(request.RequestId, msg);
                }
            }
            else
            {
                string hex;

                // The position id must already have an instruction id recorded by ProcessOrder,
                // and the order is then fetched by that same id.
                if (!this.instructionIds.TryGetValue(request.PositionId, out hex))
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.내());
                    return result;
                }

                string positionOrderId = hex;

                Order order = this.lmaxClient.GetOrderByOrderId(request.PositionId);

                if (order == null)
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낯());
                    return result;
                }

                // Waits up to 15 s for a pending change to this order to be seen back. On timeout
                // an error is returned and nothing is sent.
                if (this.WaitForModification(order.OrderId))
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낰());

                    return result;
                }

                // Marks the order as pending before sending. ProcessPosition, or the error branch
                // below, removes the mark.
                this.close2SLOrders.Add(order.OrderId);

                Shared.SlTpOffsets close2SData;

                this.slTpOffsets.TryGetValue(order.OrderId, out close2SData);

                // Offsets are measured from the limit price if present, else the stop price, else
                // the stop reference price.
                decimal? openPrice = order.LimitPrice ?? order.StopPrice ?? order.StopReferencePrice;

                string requestId;

                // A stop request changes the stop-loss and keeps the stored take-profit; any other
                // type changes the take-profit and keeps the stored stop-loss. For a short
                // position opened at 1.1000, a Buy stop at 1.1050 gives a stop-loss offset of
                // 0.0050, and a Buy limit at 1.0950 gives a take-profit offset of 0.0050.
                if (orderType == a.w.낢())
                {
                    decimal? trailingStopLossOffset = request.Side == Side.Buy ? ((decimal)request.TriggerPrice - openPrice) : (openPrice - (decimal)request.TriggerPrice);

                    requestId = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), positionOrderId, trailingStopLossOffset, close2SData == null ? null : close2SData.TakeProfitOffset);
                }
                else
                {
                    decimal? stopProfitOffset = request.Side == Side.Buy ? (openPrice - (decimal)request.Price) : ((decimal)request.Price - openPrice);

                    requestId = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), positionOrderId, close2SData == null ? null : close2SData.StopLossOffset, stopProfitOffset);
                }

                // UpdateOrder returns an empty string on success; a non-empty value is the error
                // text. On error the pending mark is cleared because no confirmation will follow.
                // On success the result stays the success created at the top.
                if (!string.IsNullOrEmpty(requestId))
                {
                    this.close2SLOrders.Remove(order.OrderId);
                    result = TradingOperationResult.CreateError(request.RequestId, requestId);
                }
            }
            
            return result;
        }

        /// <summary>
        /// Follows PlaceOrder. Without a PositionId it rewrites the SL and TP offsets of a pending
        /// order. With a PositionId it moves the position's stop-loss or take-profit leg, using the
        /// same pending check and arithmetic as PlaceOrder's position branch.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters request)
        {
            TradingOperationResult result = TradingOperationResult.CreateSuccess(request.RequestId);

            MessageSymbol message;

            if (!this.symbols.TryGetValue(request.Symbol.Id, out message))
            {
                result = TradingOperationResult.CreateError(
                    request.RequestId,
                    a.w.냽());
                return result;
            }

            if (string.IsNullOrEmpty(request.PositionId))
            {
                // работает с ордерами что были созданы без указания SL/TP 
                string hex;

                if (!this.instructionIds.TryGetValue(request.OrderId, out hex))
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낪());
                    return result;
                }

                string orderId = hex;

                Order order = this.lmaxClient.GetOrderByOrderId(request.OrderId);

                if (order == null)
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낯());
                    return result;
                }

                // Offsets are ticks × tick size, and negative results are rejected: -5 ticks with
                // a tick size of 0.00001 gives -0.00005 and an error. A null holder sends null for
                // that leg.
                double tickList = message.VariableTickList[0].TickSize;

                SlTpHolder sl = request.StopLoss;
                SlTpHolder tp = request.TakeProfit;

                decimal? setStopLossOffset = sl == null ? (decimal?)null :
                    (decimal)(sl.Price * tickList);

                decimal? setTakeProfitOffset = tp == null ? (decimal?)null :
                    (decimal)(tp.Price * tickList);

                if (setStopLossOffset.HasValue)
                {
                    if (setStopLossOffset.Value < 0m)
                    {
                        result = TradingOperationResult.CreateError(
                            request.RequestId,
                            a.w.낱());

                        return result;
                    }
                }

                if (setTakeProfitOffset.HasValue)
                {
                    if (setTakeProfitOffset.Value < 0m)
                    {
                        result = TradingOperationResult.CreateError(
                            request.RequestId,
                            a.w.냓());
                        return result;
                    }
                }

                // The order's instruction id is recorded in orderIds before UpdateOrder is called.
                this.orderIds.Add(orderId);

                string requestId = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), orderId, setStopLossOffset, setTakeProfitOffset);

                // On success the platform order id is returned as the result text.
                if (string.IsNullOrEmpty(requestId))
                {
                    result = TradingOperationResult.CreateSuccess(request.RequestId, request.OrderId);
                }
                else
                {
                    result = TradingOperationResult.CreateError(request.RequestId, requestId);
                }
            }
            else
            {
                // работает с ордерами что были созданы с указанием SL/TP 
                string hex;

                if (!this.instructionIds.TryGetValue(request.PositionId, out hex))
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.내());
                    return result;
                }

                string positionOrderId = hex;

                Order order = this.lmaxClient.GetOrderByOrderId(request.PositionId);

                if (order == null)
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낯());
                    return result;
                }

                if (this.WaitForModification(order.OrderId))
                {
                    result = TradingOperationResult.CreateError(
                        request.RequestId,
                        a.w.낰());
                    return result;
                }

                this.close2SLOrders.Add(order.OrderId);

                Shared.SlTpOffsets close2SData;

                this.slTpOffsets.TryGetValue(order.OrderId, out close2SData);

                decimal? openPrice = order.LimitPrice ?? order.StopPrice ?? order.StopReferencePrice;

                string requestId;

                // The leg is chosen by request.OrderTypeId, with the same offset arithmetic as the
                // matching branch of PlaceOrder.
                if (request.OrderTypeId == a.w.낢())
                {
                    decimal? trailingStopLossOffset = request.Side == Side.Buy ? ((decimal)request.TriggerPrice - openPrice) : (openPrice - (decimal)request.TriggerPrice);

                    requestId = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), positionOrderId, trailingStopLossOffset, close2SData == null ? null : close2SData.TakeProfitOffset);
                }
                else
                {
                    decimal? stopProfitOffset = request.Side == Side.Buy ? (openPrice - (decimal)request.Price) : ((decimal)request.Price - openPrice);

                    requestId = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), positionOrderId, close2SData == null ? null : close2SData.StopLossOffset, stopProfitOffset);
                }

                if (!string.IsNullOrEmpty(requestId))
                {
                    this.close2SLOrders.Remove(order.OrderId);
                    result = TradingOperationResult.CreateError(request.RequestId, requestId);
                }
            }

            return result;
        }

        /// <summary>
        /// A plain pending order is cancelled with a CancelOrderRequest. An order tied to a
        /// position is removed by sending null for its leg while keeping the stored value of the
        /// other leg.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters modifyData)
        {
            TradingOperationResult result = TradingOperationResult.CreateSuccess(modifyData.RequestId);

            // The instrument id comes from the order's symbol name and is used as the client
            // returns it.
            long instrumentId = this.lmaxClient.GetInstrumentID(modifyData.Order.Symbol.Name);

            if (string.IsNullOrEmpty(modifyData.Order.PositionId))
            {
                //отменяем ордер, который создан без SLTP
                string hex;

                if (!this.instructionIds.TryGetValue(modifyData.Order.Id, out hex))
                {
                    result = TradingOperationResult.CreateError(
                        modifyData.RequestId,
                        a.w.낪());
                    return result;
                }

                string orderId = hex;

                // The same fresh request id goes both into the request and into the client call as
                // its second argument.
                string symbolId = this.GetRequestId();

                CancelOrderRequest request = new CancelOrderRequest(symbolId,
                    instrumentId,
                    orderId);

                string error;
                if (!this.lmaxClient.CancelOrder(request, symbolId, out error))
                {
                    result = TradingOperationResult.CreateError(
                        modifyData.RequestId,
                        error);
                }

                return result;
            }

            //отменяем ордер, созданный с SL/TP. 
            // это будет уже не PendingOrder, а уже Position. 
            // Для отмены позиции нужно передать SLTP с цифрой 0
            {
                string hex;
                if (!this.instructionIds.TryGetValue(modifyData.Order.PositionId, out hex))
                {
                    result = TradingOperationResult.CreateError(
                        modifyData.RequestId,
                        a.w.내());
                    return result;
                }

                string positionOrderId = hex;

                Order order = this.lmaxClient.GetOrderByOrderId(modifyData.Order.PositionId);

                if (order == null)
                {
                    result = TradingOperationResult.CreateError(
                        modifyData.RequestId,
                        a.w.낯());
                    return result;
                }

                if (this.WaitForModification(order.OrderId))
                {
                    result = TradingOperationResult.CreateError(
                        modifyData.RequestId,
                        a.w.낰());
                    return result;
                }

                this.close2SLOrders.Add(order.OrderId);

                Shared.SlTpOffsets data;

                this.slTpOffsets.TryGetValue(order.OrderId, out data);

                string error;
                // A stop order clears the stop-loss and keeps the stored take-profit; any other
                // type clears the take-profit and keeps the stored stop-loss. Without stored
                // offsets, both legs are sent as null.
                if (modifyData.Order.OrderTypeId == a.w.낢())
                {
                    error = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), positionOrderId, null, data == null ? null : data.TakeProfitOffset);
                }
                else
                {
                    error = this.lmaxClient.UpdateOrder(order.InstrumentId, this.GetRequestId(), positionOrderId, data == null ? null : data.StopLossOffset, null);
                }

                if (!string.IsNullOrEmpty(error))
                {
                    this.close2SLOrders.Remove(order.OrderId);
                    result = TradingOperationResult.CreateError(
                        modifyData.RequestId,
                        error);
                }
            }

            return result;
        }

        /// <summary>
        /// Sends a closing order whose sign is opposite to the position. A CloseQuantity of 0
        /// closes the whole position, so closing a Buy of 5 sends -5 and closing a Sell of 5 sends
        /// 5. If the position's order is not found, the instruction id is sent as null.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters positionInfo)
        {
            TradingOperationResult result = TradingOperationResult.CreateSuccess(positionInfo.RequestId);

            if (positionInfo == null)
            {
                result = TradingOperationResult.CreateError(
                    positionInfo.RequestId,
                    a.w.냷());
                return result;
            }

            long instrumentId = this.lmaxClient.GetInstrumentID(positionInfo.Position.Symbol.Name);

            Order order = this.lmaxClient.GetOrderByOrderId(positionInfo.Position.Id);

            double quantity = positionInfo.CloseQuantity;

            if (quantity == 0)
            {
                quantity = positionInfo.Position.Quantity;
            }

            quantity = Math.Abs(quantity);

            if (positionInfo.Position.Side == Side.Buy)
            {
                quantity = -quantity;
            }

            ClosingOrderSpecification spec = new ClosingOrderSpecification(this.GetRequestId(), instrumentId, order == null ? null : order.InstructionId, (decimal)quantity);

            string pos = string.Empty;

            if (!this.lmaxClient.ClosePosition(spec, out pos))
            {
                result = TradingOperationResult.CreateError(
                    positionInfo.RequestId,
                    pos);
            }

            return result;
        }
        #endregion

        #region ReportCreator
        /// <summary>
        /// Ids 1, 2 and 3 must match the cases in GenerateReport. TestTask also finds report 3 by
        /// Id and sets the two date items by the same names used here.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            List<MessageReportType> reports = new List<MessageReportType>
                        {
                            new MessageReportType // PnL
                                {
                                    Id = 1,
                                    Name = a.w.냌(),
                                    Parameters = new List<SettingItem>
                                        {
                                            new SettingItemDateTime(a.w.냊(), default(DateTime)),
                                            new SettingItemDateTime(a.w.냛(), default(DateTime))
                                        }
                                },
                            new MessageReportType // Margin
                                {
                                    Id = 2,
                                    Name = a.w.낧(),
                                    Parameters = new List<SettingItem>
                                        {
                                            new SettingItemDateTime(a.w.냊(), default(DateTime)),
                                            new SettingItemDateTime(a.w.냛(), default(DateTime))
                                        }
                                },
                            new MessageReportType // Expense
                                {
                                    Id = 3,
                                    Name = a.w.냲(),
                                    Parameters = new List<SettingItem>
                                        {
                                            new SettingItemDateTime(a.w.냊(), default(DateTime)),
                                            new SettingItemDateTime(a.w.냛(), default(DateTime))
                                        }
                                }
                        };
            return reports;
        }

        /// <summary>
        /// Ids 98 and 99 are handled here although GetReportsMetaData does not list them, and
        /// unknown ids fall back to the base vendor. The expense report uses FIX data on
        /// NET_AND_FIX connections and baOrdersWorker otherwise. The margin report's leverages
        /// output is discarded here, while TestTask calls the same builder with true as the last
        /// argument.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            Report result;

            switch (reportRequestParameters.ReportType.Id)
            {
                case 1: // PnL 
                    result = LMAXReport.BuildOrdersHistoryReport(reportRequestParameters, this.instrumentResolver, this.symbols.Values);
                    break;
                case 2: // Margin
                    Dictionary<string, Dictionary<double,double>> leverages;
                    result = LMAXReport.BuildAccountStatementReport(
                            reportRequestParameters,
                            this.instrumentResolver,
                            out leverages,
                            false);
                    break;
                case 3:
                    result = this.lmaxClient.connectionType == LmaxClientConnectionType.NET_AND_FIX
                                 ? LMAXReport.BuildFixTradesReport(
                                     reportRequestParameters,
                                     this.lmaxClient,
                                     this.login,
                                     null)
                                 : LMAXReport.BuildCsvTradesReport(
                                     reportRequestParameters,
                                     this.baOrdersWorker,
                                     this.instrumentResolver.PageCultureInfo,
                                     this.login,
                                     this.lmaxClient,
                                     null);
                    break;
                case 98:
                    result = LMAXReport.BuildTradesExportReport(
                        reportRequestParameters,
                        this.instrumentResolver,
                        this.login);
                    break;
                case 99:
                    result = LMAXReport.BuildTradesReport(
                        reportRequestParameters,
                        this.lmaxClient,
                        this.baOrdersWorker,
                        this.instrumentResolver,
                        this.login);
                    break;

                default:
                    result = base.GenerateReport(reportRequestParameters);
                    break;
            }

            return result;
        }
        #endregion

        /// <summary>
        /// Routes each client message by its runtime type to one handler, stopping at the first
        /// match; other types are ignored. A handler exception is logged here and not rethrown to
        /// the client.
        /// </summary>
        private void lmaxGateway_NewMessage(object message)
        {
            try
            {
                // Level2OrderBookEvent is tested before OrderBookEvent, so these messages go to
                // OnLevel2 alone.
                Level2OrderBookEvent levelmsg = message as Level2OrderBookEvent;

                if (levelmsg != null)
                {
                    this.OnLevel2(levelmsg);

                    return;
                }

                OrderBookEvent obEvent = message as OrderBookEvent;

                if (obEvent != null)
                {
                    this.OnBookEvent(obEvent);

                    return;
                }

                AccountStateEvent accstatemsg = message as AccountStateEvent;

                if (accstatemsg != null)
                {
                    this.ProcessAccountState(accstatemsg);

                    return;
                }

                OrderChangedEventsArg orderChanged = message as OrderChangedEventsArg;

                if (orderChanged != null)
                {
                    this.ProcessOrder(orderChanged);

                    return;
                }

                Execution execution = message as Execution;

                if (execution != null)
                {
                    this.ProcessTrades(execution);

                    return;
                }

                PositionEvent pe = message as PositionEvent;

                if (pe != null)
                {
                    // Position events go to the batcher rather than being handled on this thread.
                    // ProcessPosition sleeps and polls for seconds, which would otherwise hold up
                    // this handler.
                    this.evBatcher.Push(pe);
                    return;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Rebuilds the open positions of one instrument from the records of instrumentResolver,
        /// once their total agrees with the client's position cache. For each record it pushes the
        /// position and its take-profit and stop-loss orders, cancelling legs that have vanished.
        /// Positions missing compared with the previous snapshot are then closed along with their
        /// legs, and the snapshot for the symbol is replaced.
        /// </summary>
        public void ProcessPosition(PositionEvent position)
        {
            Instrument instrument = this.lmaxClient.GetInstrument(position.InstrumentId);

            if (instrument == null)
            {
                return;
            }

            // The key is the upper-case instrument name, which must match WebPositionRecord.Symbol
            // and the openPositions key.
            string symbolId = instrument.Name.ToUpper();

            Dictionary<string, Shared.WebPositionRecord> open_positions = new Dictionary<string, Shared.WebPositionRecord>();

            int counter = 0;

            // Polls until the summed quantity of the records matches the client's cached quantity
            // within 0.0001, or the counter passes 250. Each round sleeps 20 ms, so once
            // ignoreEventProcessing is false the wait is at most about 251 × 20 ms ≈ 5 s. Before
            // that, each unmatched round adds another second.
            while (true)
            {
                Thread.Sleep(20);

                counter++;

                Dictionary<string, Shared.WebPositionRecord> openPostion = this.instrumentResolver.GetOpenPositions();

                double currentQnt = 0;
                open_positions.Clear();

                foreach (KeyValuePair<string, Shared.WebPositionRecord> openPos in openPostion.Where(kvp => kvp.Value.Symbol == symbolId))
                {
                    currentQnt += openPos.Value.Qty;
                    open_positions.Add(openPos.Key, openPos.Value);
                }

                if (Math.Abs((double)this.lmaxClient.positionsCache.GetCurrentQnt(position.InstrumentId) - currentQnt) < 0.0001 || counter > 250)
                {
                    break;
                }

                if (ignoreEventProcessing)
                {
                    Thread.Sleep(1000);
                }
            }
            
            Dictionary<string, MessageOpenPosition> tempPositions = new Dictionary<string, MessageOpenPosition>();

            foreach (KeyValuePair<string, Shared.WebPositionRecord> kvp in open_positions)
            {
                Shared.WebPositionRecord tempPosItem = kvp.Value;

                // The record key is an order id. The newest version of that order is used so its
                // offsets are current, and records whose order is unknown are skipped.
                Order order_bid1 = this.lmaxClient.GetOrderByOrderId(kvp.Key);
                
                if (order_bid1 != null)
                {
                    order_bid1 = this.lmaxClient.GetLatestOrderByOrderId(order_bid1.OrderId);
                }

                if (order_bid1 == null)
                {
                    continue;
                }

                // This starting value is kept when every resolver lookup below returns 0.0;
                // otherwise the first non-zero answer from the resolver replaces it.
                double openPrice = (double?)order_bid1.StopReferencePrice ?? tempPosItem.OpenPrice;

                // Up to 30 tries 100 ms apart, so each position can wait about 3 s for a non-zero
                // mid price.
                for (int i = 0; i < 30; i++)
                {
                    double resolvedPrice = this.instrumentResolver.GetMidPrice(order_bid1.OrderId);
                    if (resolvedPrice != 0.0)
                    {
                        openPrice = resolvedPrice;
                        break;
                    }
                    Thread.Sleep(100);
                }

                // The side comes from the event's net OpenQuantity, while the quantity comes from
                // the individual record. The order id serves as both the position id and the open
                // order id.
                MessageOpenPosition messageOpenPosition = new MessageOpenPosition(instrument.Id.ToString())
                {
                    Side = position.OpenQuantity > decimal.Zero ? Side.Buy : Side.Sell,
                    Quantity = Math.Abs(tempPosItem.Qty),
                    OpenTime = tempPosItem.OpenTime,
                    PositionId = order_bid1.OrderId,
                    OpenOrderId = order_bid1.OrderId,
                    OpenPrice = openPrice,
                    AccountId = position.AccountId.ToString(),
                };

                tempPositions[messageOpenPosition.PositionId] = messageOpenPosition;

                // Protective orders take the side opposite to the position.
                Side type = messageOpenPosition.Side == Side.Buy ? Side.Sell : Side.Buy;

                Shared.SlTpOffsets close2SData;
                this.slTpOffsets.TryGetValue(order_bid1.OrderId, out close2SData);

                #region TakeProfit

                // The take-profit order id is derived from the position id, so the same leg always
                // maps to the same openOrders key.
                string tpOrderId = LMAXToolKit.CreateTakeProfit(messageOpenPosition.PositionId);
                // A take-profit offset on the order produces a limit order whose price
                // GetProfitLost derives from the side, the open price and the offset. It is
                // pushed, with a history entry unless historic, only when it is new or differs
                // from the stored message by Deq.
                if (order_bid1.StopProfitOffset != null)
                {
                    MessageOpenOrder tpOrder = new MessageOpenOrder(messageOpenPosition.SymbolId)
                    {
                        OrderId = tpOrderId,
                        OrderTypeId = a.w.낕(),
                        Price = LMAXToolKit.GetProfitLost(messageOpenPosition.Side, (double)messageOpenPosition.OpenPrice, (double)(order_bid1.StopProfitOffset.Value)),
                        PositionId = messageOpenPosition.PositionId,
                        AccountId = messageOpenPosition.AccountId,
                        Side = type,
                        TotalQuantity = Math.Abs(messageOpenPosition.Quantity),
                        TimeInForce = TimeInForce.GTC,
                        Status = OrderStatus.Opened,
                        LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                    };

                    MessageOpenOrder tmpOpenOrder;
                    if (!this.openOrders.TryGetValue(tpOrder.OrderId, out tmpOpenOrder) || !Deq(tpOrder, tmpOpenOrder))
                    {
                        this.openOrders[tpOrder.OrderId] = tpOrder;

                        if (close2SData != null && close2SData.TakeProfitOffset != null)
                        {
                            tpOrder.Status = OrderStatus.Opened;
                        }

                        this.PushMessage(tpOrder);

                        if (!this.isMessageFromHistoricOrder(order_bid1.InstructionId))
                        {
                            MessageOrderHistory tpOrderHistory = new MessageOrderHistory(tpOrder);
                            this.PushMessage(tpOrderHistory);
                        }
                    }
                }
                else if (close2SData != null && close2SData.TakeProfitOffset != null)
                {
                    MessageCloseOrder closeMsgTp = new MessageCloseOrder { OrderId = tpOrderId };

                    MessageOpenOrder tpOrder;
                    this.openOrders.TryRemove(closeMsgTp.OrderId, out tpOrder);

                    this.PushMessage(closeMsgTp);

                    if (!this.isMessageFromHistoricOrder(order_bid1.InstructionId))
                    {
                        MessageOrderHistory tpOrderHistory = new MessageOrderHistory(instrument.Id.ToString())
                        {
                            OrderId = closeMsgTp.OrderId,
                            AccountId = messageOpenPosition.AccountId,
                            OrderTypeId = a.w.낕(),
                            Side = type,
                            Price = LMAXToolKit.GetProfitLost(messageOpenPosition.Side, (double)messageOpenPosition.OpenPrice, (double)close2SData.TakeProfitOffset.Value),
                            PositionId = messageOpenPosition.PositionId,
                            TotalQuantity = Math.Abs(messageOpenPosition.Quantity),
                            TimeInForce = TimeInForce.GTC,
                            Status = OrderStatus.Cancelled,
                            LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                        };

                        this.PushMessage(tpOrderHistory);
                    }
                }

                #endregion TakeProfit

                #region StopLoss

                string slOrderId = LMAXToolKit.CreateStopLoss(messageOpenPosition.PositionId);
                // The stop-loss leg follows the same rules as the take-profit, but as a stop order
                // whose trigger is computed from the negated offset.
                if (order_bid1.StopLossOffset != null)
                {
                    MessageOpenOrder slOrder = new MessageOpenOrder(messageOpenPosition.SymbolId)
                                                    {
                                                        OrderId = slOrderId,
                                                        OrderTypeId = a.w.낢(),
                                                        TriggerPrice = LMAXToolKit.GetProfitLost(messageOpenPosition.Side, (double)messageOpenPosition.OpenPrice, -(double)order_bid1.StopLossOffset.Value),
                                                        PositionId = messageOpenPosition.PositionId,
                                                        AccountId = messageOpenPosition.AccountId,
                                                        Side = type,
                                                        TotalQuantity = Math.Abs(messageOpenPosition.Quantity),
                                                        TimeInForce = TimeInForce.GTC,
                                                        Status = OrderStatus.Opened,
                                                        LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                                                    };

                    MessageOpenOrder tmpOpenOrder;
                    if (!this.openOrders.TryGetValue(slOrder.OrderId, out tmpOpenOrder) || !Deq(slOrder, tmpOpenOrder))
                    {
                        this.openOrders[slOrder.OrderId] = slOrder;

                        if ((close2SData != null) && (close2SData.StopLossOffset != null))
                        {
                            slOrder.Status = OrderStatus.Opened;
                        }

                        this.PushMessage(slOrder);

                        if (!this.isMessageFromHistoricOrder(order_bid1.InstructionId))
                        {
                            MessageOrderHistory slOrderHistory = new MessageOrderHistory(slOrder);
                            this.PushMessage(slOrderHistory);
                        }
                    }
                }
                else if ((close2SData != null) && (close2SData.StopLossOffset != null))
                {
                    MessageCloseOrder closeMsgSl = new MessageCloseOrder { OrderId = slOrderId };

                    MessageOpenOrder slOrder;
                    this.openOrders.TryRemove(closeMsgSl.OrderId, out slOrder);

                    this.PushMessage(closeMsgSl);

                    if (!this.isMessageFromHistoricOrder(order_bid1.InstructionId))
                    {
                        MessageOrderHistory slOrderHistory = new MessageOrderHistory(instrument.Id.ToString())
                                                                  {
                                                                      OrderId = closeMsgSl.OrderId,
                                                                      AccountId = messageOpenPosition.AccountId,
                                                                      OrderTypeId = a.w.낢(),
                                                                      Side = type,
                                                                      TriggerPrice = LMAXToolKit.GetProfitLost(messageOpenPosition.Side, (double)messageOpenPosition.OpenPrice, -(double)close2SData.StopLossOffset.Value),
                                                                      PositionId = messageOpenPosition.PositionId,
                                                                      TotalQuantity = Math.Abs(messageOpenPosition.Quantity),
                                                                      TimeInForce = TimeInForce.GTC,
                                                                      Status = OrderStatus.Cancelled,
                                                                      LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                                                                  };

                        this.PushMessage(slOrderHistory);
                    }
                }
                #endregion StopLoss


                // Stores this pass's offsets for the next comparison and for later modify and
                // cancel calls, then clears the pending mark that WaitForModification waits on.
                this.slTpOffsets[order_bid1.OrderId] = new Shared.SlTpOffsets(order_bid1.StopLossOffset, order_bid1.StopProfitOffset);

                this.close2SLOrders.Remove(order_bid1.OrderId);
            }

            // Positions are pushed after all protective orders for this instrument have been
            // handled.
            foreach (KeyValuePair<string, MessageOpenPosition> pos in tempPositions)
            {
                this.PushMessage(pos.Value);
            }

            Dictionary<string, MessageOpenPosition> tempDictionary;
            
            // A position in the previous snapshot that is missing from this one has closed. Its
            // close message is pushed, its id leaves closedMarketOrders, and any stored legs are
            // cancelled with history entries. Its slTpOffsets entry is left in place.
            if (this.openPositions.TryGetValue(symbolId, out tempDictionary))
            {
                foreach (KeyValuePair<string, MessageOpenPosition> tempPositionPair in tempDictionary)
                {
                    if (!tempPositions.ContainsKey(tempPositionPair.Key))
                    {
                        MessageOpenPosition tempPosition = tempPositionPair.Value;
                        MessageClosePosition cpm = LMAXToolKit.GetClosePositionMessage(tempPosition);
                        this.PushMessage(cpm);

                        this.closedMarketOrders.Remove(cpm.PositionId);

                        Shared.SlTpOffsets value;
                        if (this.slTpOffsets.TryGetValue(tempPosition.PositionId, out value))
                        {
                            Side type = tempPosition.Side == Side.Buy ? Side.Sell : Side.Buy;

                            if (value != null && value.TakeProfitOffset != null)
                            {
                                MessageCloseOrder closeMsgTp = new MessageCloseOrder { OrderId = LMAXToolKit.CreateTakeProfit(tempPosition.PositionId) };

                                MessageOpenOrder tpOrder;
                                this.openOrders.TryRemove(closeMsgTp.OrderId, out tpOrder);

                                MessageOrderHistory messageOrderHistoryTp = new MessageOrderHistory(instrument.Id.ToString())
                                {
                                    OrderId = closeMsgTp.OrderId,
                                    AccountId = tempPosition.AccountId,
                                    OrderTypeId = a.w.낕(),
                                    Side = type,
                                    PositionId = cpm.PositionId,
                                    TotalQuantity = Math.Abs(tempPosition.Quantity),
                                    TimeInForce = TimeInForce.GTC,
                                    Status = OrderStatus.Cancelled,
                                    Price = LMAXToolKit.GetProfitLost(tempPosition.Side, tempPosition.OpenPrice, (double)value.TakeProfitOffset.Value),
                                    LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                                };

                                this.PushMessage(closeMsgTp);
                                this.PushMessage(messageOrderHistoryTp);
                            }
                            if (value != null && value.StopLossOffset != null)
                            {
                                MessageCloseOrder closeMsgSl = new MessageCloseOrder { OrderId = LMAXToolKit.CreateStopLoss(tempPosition.PositionId) };

                                MessageOpenOrder slOrder;
                                this.openOrders.TryRemove(closeMsgSl.OrderId, out slOrder);

                                MessageOrderHistory messageOrderHistorySl = new MessageOrderHistory(instrument.Id.ToString())
                                {
                                    OrderId = closeMsgSl.OrderId,
                                    AccountId = tempPosition.AccountId,
                                    OrderTypeId = a.w.낢(),
                                    Side = type,
                                    PositionId = cpm.PositionId,
                                    TotalQuantity = Math.Abs(tempPosition.Quantity),
                                    TimeInForce = TimeInForce.GTC,
                                    Status = OrderStatus.Cancelled,
                                    TriggerPrice = LMAXToolKit.GetProfitLost(tempPosition.Side, tempPosition.OpenPrice, -(double)value.StopLossOffset.Value),
                                    LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                                };

                                this.PushMessage(closeMsgSl);
                                this.PushMessage(messageOrderHistorySl);
                            }
                        }
                    }
                }
            }

            // The new snapshot replaces the old one even when empty, and ignoreEventProcessing
            // stays false for every later event.
            this.openPositions[symbolId] = tempPositions;

            this.ignoreEventProcessing = false;
        }

        /// <summary>
        /// Turns one order change into either a close or an open update. It closes once filled plus
        /// cancelled covers the quantity: 10 ordered, 6 filled, 4 cancelled closes as Cancelled,
        /// and 10 filled with none cancelled closes as Filled. Otherwise the open message shows
        /// quantity minus cancelled, so 10 ordered, 2 cancelled and 3 filled gives a total of 8 and
        /// filled 3.
        /// </summary>
        private void ProcessOrder(OrderChangedEventsArg orderChanged)
        {
            Order order = orderChanged.Order;

            if (order.OrderType == OrderType.AggressorStopLossOrder || // Это ордера по SL или
                order.OrderType == OrderType.AggressorTakeProfitOrder) // прибыль, срабатывающие, когда цена достигает определенной точки
            {                                                          // по сигналу которые PositionCloseEvents обработает : 
                return;                                                // создаст новые или изменит существующие
            }

            string orderTypeId = LMAXToolKit.ConvertLmaxOrderTypeToPlatformOrderType(order.OrderType);

            // Only the first instruction id seen for an order is kept; later changes do not
            // overwrite it.
            if (!this.instructionIds.ContainsKey(order.OrderId))
            {
                this.instructionIds[order.OrderId] = order.InstructionId;
            }

            Instrument instrument = this.lmaxClient.GetInstrument(order.InstrumentId);

            if (instrument == null)
            {
                return;
            }

            double executedQty = (double)Math.Abs(order.FilledQuantity);
            double orderQty = (double)Math.Abs(order.Quantity);
            double cancelledQty = (double)Math.Abs(order.CancelledQuantity);
            Side type = order.Quantity > decimal.Zero ? Side.Buy : Side.Sell;

            if (executedQty + cancelledQty >= orderQty)
            {
                MessageCloseOrder closeMsg = new MessageCloseOrder { OrderId = order.OrderId };

                // Market orders close once per id through closedMarketOrders. Other orders close
                // only if they are removed from openOrders, so a close for an order never shown as
                // open is dropped.
                if (orderTypeId == a.w.낝())
                {
                    if (this.closedMarketOrders.Contains(order.OrderId))
                    {
                        return;
                    }

                    this.closedMarketOrders.Add(order.OrderId);
                }
                else if (!this.openOrders.TryRemove(closeMsg.OrderId, out _))
                {
                    return;
                }

                this.PushMessage(closeMsg);

                // Changes whose instruction id dates from before OnConnected update the order list
                // but add no history entry.
                if (this.isMessageFromHistoricOrder(order.InstructionId))
                {
                    return;
                }

                MessageOrderHistory orderHistory = new MessageOrderHistory(instrument.Id.ToString())
                {
                    OrderId = closeMsg.OrderId,
                    AccountId = order.AccountId.ToString(),
                    OrderTypeId = orderTypeId,
                    Side = type,
                    TotalQuantity = orderQty,
                    FilledQuantity = executedQty,
                    TimeInForce = LMAXToolKit.ConvertLMAXTimeInForceToPlatformTimeInForce(order.TimeInForce),
                    LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow,
                    Status = cancelledQty == 0 ? OrderStatus.Filled : OrderStatus.Cancelled
                };

                // For market orders and unknown type ids, the history price is taken from the stop
                // reference price, and the type id is set to market when that price exists.
                if (orderTypeId == a.w.낝() || string.IsNullOrEmpty(orderTypeId))
                {
                    if (order.StopReferencePrice != null)
                    {
                        orderHistory.OrderTypeId = a.w.낝();
                        orderHistory.Price = (double)order.StopReferencePrice.Value;
                    }
                }
                else if (orderTypeId == a.w.낕())
                {
                    if (order.LimitPrice != null)
                    {
                        orderHistory.Price = (double)order.LimitPrice.Value;
                    }
                }
                else if (orderTypeId == a.w.낢())
                {
                    if (order.StopPrice != null)
                    {
                        orderHistory.TriggerPrice = (double)order.StopPrice.Value;
                    }
                }

                this.PushMessage(orderHistory);
            }
            else
            {
                MessageOpenOrder openOrderMsg = new MessageOpenOrder(instrument.Id.ToString())
                                                    {
                                                        AccountId = order.AccountId.ToString(),
                                                        OrderId = order.OrderId,
                                                        OrderTypeId = orderTypeId,
                                                        Side = type,
                                                        TotalQuantity = orderQty - cancelledQty,
                                                        FilledQuantity = executedQty,
                                                        TimeInForce = LMAXToolKit.ConvertLMAXTimeInForceToPlatformTimeInForce(order.TimeInForce),
                                                        LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow
                                                    };

                if (order.StopLossOffset != null)
                {
                    // Offsets are converted back to ticks, so 0.0020 / 0.00001 gives 200 ticks,
                    // the reverse of the ticks × tick size used in PlaceOrder.
                    openOrderMsg.StopLoss = SlTpHolder.CreateSL((double)(order.StopLossOffset / instrument.OrderBook.PriceIncrement), PriceMeasurement.Offset);
                }
                if (order.StopProfitOffset != null)
                {
                    openOrderMsg.TakeProfit = SlTpHolder.CreateTP((double)(order.StopProfitOffset / instrument.OrderBook.PriceIncrement), PriceMeasurement.Offset);
                }

                if (openOrderMsg.OrderTypeId == a.w.낝())
                {
                    // The market price falls back to the limit price and then to 0.
                    openOrderMsg.Price = (double)(order.StopReferencePrice ?? order.LimitPrice ?? 0m);
                }
                else if (openOrderMsg.OrderTypeId == a.w.낕())
                {
                    if (order.LimitPrice != null)
                    {
                        openOrderMsg.Price = (double)order.LimitPrice.Value;
                    }
                }
                else if (openOrderMsg.OrderTypeId == a.w.낢())
                {
                    if (order.StopPrice != null)
                    {
                        openOrderMsg.TriggerPrice = (double)order.StopPrice.Value;
                    }
                }

                MessageOpenOrder msgOrder;

                // A known order becomes PartiallyFilled when its filled quantity changed and is
                // above zero, and Opened when any field Deq checks has changed. Otherwise the
                // update is dropped without a push.
                if (this.openOrders.TryGetValue(openOrderMsg.OrderId, out msgOrder))
                {
                    if (executedQty > 0 && msgOrder.FilledQuantity != executedQty)
                    {
                        openOrderMsg.Status = OrderStatus.PartiallyFilled;
                    }
                    else
                    {
                        if (!Deq(openOrderMsg, msgOrder))
                        {
                            openOrderMsg.Status = OrderStatus.Opened;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
                else
                {
                    openOrderMsg.Status = OrderStatus.Opened;
                }

                // The stored message is replaced before pushing, so the next change is compared
                // against this one.
                this.openOrders[openOrderMsg.OrderId] = openOrderMsg;

                this.PushMessage(openOrderMsg);

                if (this.isMessageFromHistoricOrder(order.InstructionId))
                    return;

                MessageOrderHistory orderHistory = new MessageOrderHistory(openOrderMsg);
                this.PushMessage(orderHistory);
            }
        }

        /// <summary>
        /// Builds one trade for each execution with a non-zero quantity and queues it for TestTask,
        /// which later adds gross PnL. Executions with no order, or with an unmapped order type
        /// other than SettlementOrder, are ignored. Settlement trades get the market type id.
        /// </summary>
        private void ProcessTrades(Execution execution)
        {
            if (execution.Order == null)
            {
                return;
            }

            if (execution.Quantity == decimal.Zero)
            {
                return;
            }

            double executedQty = (double)Math.Abs(execution.Quantity);

            string orderTypeId = LMAXToolKit.ConvertLmaxOrderTypeToPlatformOrderType(execution.Order.OrderType);

            if (string.IsNullOrEmpty(orderTypeId) || executedQty == 0.0)
            {
                if (execution.Order.OrderType != OrderType.SettlementOrder)
                {
                    return;
                }
            }

            MessageTrade trade = new MessageTrade
                                    {
                                        TradeId = Guid.NewGuid().ToString(),
                                        DateTime = Core.Instance.TimeUtils.DateTimeUtcNow,
                                        Quantity = executedQty,
                                        Side = execution.Quantity > decimal.Zero ? Side.Buy : Side.Sell,
                                        Price = (double)execution.Price,
                                        AccountId = execution.Order.AccountId.ToString(),
                                        OrderId = execution.Order.OrderId,
                                        SymbolId = execution.Order.InstrumentId.ToString()
                                    };

            Instrument instrument = this.lmaxClient.GetInstrument(execution.Order.InstrumentId);

            trade.OrderTypeId = !string.IsNullOrEmpty(orderTypeId) ? orderTypeId : a.w.낝();

            // The order's commission is split by the executed fraction: 2 of 5 filled with a
            // commission of 10 gives 4, stored as a fee and net PnL of -4, with gross PnL 0 until
            // TestTask sets it.
            double fees = (double)(Math.Abs(execution.Quantity / execution.Order.FilledQuantity) * execution.Order.Commission);
            fees *= -1;
            trade.Fee = new PnLItem { Value = fees, AssetID = instrument.Contract.Currency };
            trade.GrossPnl = new PnLItem { Value = 0, AssetID = instrument.Contract.Currency };
            trade.NetPnl = new PnLItem { Value = fees, AssetID = instrument.Contract.Currency };

            // This lock pairs with the one in TestTask that copies and clears the list.
            lock (this.pendingTrades)
            {
                this.pendingTrades.Add(trade);
            }
        }

        /// <summary>
        /// Ignored until GetAccounts has created AccountMessage. Updates the balance and the three
        /// info items found by the Ids set in GetAccounts, then pushes the same object again.
        /// </summary>
        private void ProcessAccountState(AccountStateEvent accStateEvent)
        {
            if (this.AccountMessage == null)
            {
                return;
            }

            this.AccountMessage.Balance = (double)accStateEvent.Balance;

            AdditionalInfoItem availableFunds = this.AccountMessage.AccountAdditionalInfo.FirstOrDefault(x => x.Id == a.w.낽());
            if (availableFunds != null)
            {
                availableFunds.Value = (double)accStateEvent.AvailableFunds;
            }

            AdditionalInfoItem requiredFunds = this.AccountMessage.AccountAdditionalInfo.FirstOrDefault(x => x.Id == a.w.냚());
            if (requiredFunds != null)
            {
                requiredFunds.Value = (double)accStateEvent.Margin;
            }

            AdditionalInfoItem upnl = this.AccountMessage.AccountAdditionalInfo.FirstOrDefault(x => x.Id == a.w.냇());
            if (upnl != null)
            {
                upnl.Value = (double)accStateEvent.UnrealisedProfitAndLoss;
            }

            this.PushMessage(this.AccountMessage);
        }

        /// <summary>
        /// Returns ConnectionFailed when no network is available or the ping of instrumentResolver
        /// fails. Otherwise it sends a heartbeat and waits in 100 ms steps, for up to 20 s, until a
        /// callback sets testPing. On success it returns the larger of the two ping times; a 300 ms
        /// helper ping and a 120 ms heartbeat give 300 ms.
        /// </summary>
        public override PingResult Ping()
        {
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                Core.Instance.Loggers.Log(a.w.넂());
                return new PingResult { State = PingEnum.ConnectionFailed };
            }

            PingResult p = this.instrumentResolver.Ping();

            if (p.State == PingEnum.ConnectionFailed)
            {
                Core.Instance.Loggers.Log(a.w.냏());
                return p;
            }

            // The heartbeat id is the current millisecond as text, from 0 to 999.
            string n = DateTime.UtcNow.Millisecond.ToString();
            // Cleared before the watch starts, so only a callback or the timeout below can end the
            // wait loop.
            testPing = null;

            testWatch.Reset();
            testWatch.Start();

            lmaxClient.SendHeartBeatRequest(n);

            TimeSpan maxTimeout = TimeSpan.FromSeconds(20);

            while (testPing == null)
            {
                if (testWatch.Elapsed > maxTimeout)
                {
                    Core.Instance.Loggers.Log(a.w.널());
                    testWatch.Stop();
                    testPing = new PingResult { PingTime = testWatch.Elapsed, State = PingEnum.ConnectionFailed };
                    break;
                }

                Thread.Sleep(100);
            }

            // сервер слебонит, поэтому выбираем максимальное значение)
            if (testPing.State == PingEnum.Success)
            {
                if (p.PingTime > testPing.PingTime)
                {
                    testPing.PingTime = p.PingTime;
                }
            }

            return testPing;
        }

        #region Ping

        /// <summary>
        /// Stopping the watch before reading Elapsed gives the round trip measured from the moment
        /// Ping started it.
        /// </summary>
        private void LmaxClientOnPingSuccsess()
        {
            testWatch.Stop();
            testPing = new PingResult { PingTime = testWatch.Elapsed, State = PingEnum.Success };
        }
        
        private void LmaxClientOnPingFailed()
        {
            Core.Instance.Loggers.Log(a.w.냢());

            testWatch.Stop();
            testPing = new PingResult { PingTime = testWatch.Elapsed, State = PingEnum.ConnectionFailed };
        }

        #endregion Ping

        /// <summary>
        /// Returns true when the order is still marked pending after more than 15 seconds of
        /// polling every 200 ms. Returns false at once when nothing is pending.
        /// </summary>
        private bool WaitForModification(string orderId)
        {
            DateTime now = Core.Instance.TimeUtils.DateTimeUtcNow;
            TimeSpan maxSpan = new TimeSpan(0, 0, 15);

            bool fail = false;

            while (this.close2SLOrders.Contains(orderId))
            {
                Thread.Sleep(200);
                if (Core.Instance.TimeUtils.DateTimeUtcNow - now > maxSpan)
                {
                    fail = true;
                    break;
                }
            }
            return fail;
        }

        /// <summary>
        /// Gross PnL is the price difference × quantity × side sign × lot size, so a Buy of 2 at
        /// 1.1000 closed at 1.1050 with a lot size of 100000 gives 0.005 × 2 × 100000 = 1000. The
        /// commission from LMAXToolKit is negated and added to give net PnL. Null is returned for a
        /// missing symbol or instrument, or for a NaN close price.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (parameters.Symbol == null)
            {
                return null;
            }

            // Symbol ids are the numeric instrument ids set in GetSymbols; Convert.ToInt64 throws
            // for an id that is not numeric.
            Instrument instrument = this.lmaxClient.GetInstrument(Convert.ToInt64(parameters.Symbol.Id));

            if (instrument == null)
            {
                return null;
            }

            bool isBuy = parameters.Side == Side.Buy;

            double closeP = parameters.ClosePrice;

            if (double.IsNaN(closeP))
            {
                return null;
            }
            
            decimal PositionPnl = ((decimal)closeP - ((decimal)parameters.OpenPrice)) * (decimal)parameters.Quantity * ((decimal)(isBuy ? 1 : -1)) * (decimal)parameters.Symbol.LotSize;
            decimal fee = (decimal)LMAXToolKit.CalculateCommission(instrument, parameters.Quantity, (decimal)(parameters.Quantity * closeP) * instrument.Contract.ContractSize, (decimal)parameters.Quantity);
            fee *= -1;

            // The multiplier is 1, so both values stay as computed above.
            long leaveMultiplier = 1;

            PositionPnl *= leaveMultiplier;
            fee *= leaveMultiplier;

            return new PnL()
            {
                GrossPnL = new PnLItem() { Value = (double)PositionPnl, AssetID = instrument.Contract.Currency },
                Fee = new PnLItem() { Value = (double)fee, AssetID = instrument.Contract.Currency },
                NetPnL = new PnLItem() { Value = (double)(PositionPnl + fee), AssetID = instrument.Contract.Currency }
            };
        }

        /// <summary>
        /// Background loop that runs roughly every 500 ms until its token is cancelled. It
        /// refreshes the position and order counts and pushes the account, settles pending trades,
        /// and lets the day bar creator check for updates.
        /// </summary>
        private void TestTask(CancellationToken token)
        {
            while (true)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                if (this.AccountMessage != null && this.AccountMessage.AccountAdditionalInfo != null)
                {
                    AdditionalInfoItem posCount = this.AccountMessage.AccountAdditionalInfo.FirstOrDefault(x => x.Id == a.w.넏());

                    if (posCount != null && openPositions != null)
                    {
                        int count = 0;

                        // Counts every position across all per-symbol snapshots.
                        foreach (KeyValuePair<string, Dictionary<string, MessageOpenPosition>> kvp in openPositions)
                        {
                            count += kvp.Value.Count;
                        }

                        posCount.Value = count;
                    }

                    AdditionalInfoItem ordCount = this.AccountMessage.AccountAdditionalInfo.FirstOrDefault(x => x.Id == a.w.냧());
                    if (ordCount != null)
                    {
                        ordCount.Value = this.openOrders.Count;
                    }

                    this.PushMessage(this.AccountMessage);
                }

                if (token.IsCancellationRequested)
                {
                    return;
                }

                // Pending trades are moved out under the lock, so ProcessTrades can keep adding
                // while the report is being built.
                if (this.pendingTrades.Count > 0)
                {
                    List<MessageTrade> tempTrades = new List<MessageTrade>();
                    lock (this.pendingTrades)
                    {
                        tempTrades.AddRange(this.pendingTrades);
                        this.pendingTrades.Clear();
                    }

                    // The report window runs from one hour before the oldest pending trade to one
                    // hour after now.
                    DateTime dtFrom = tempTrades.Min(x => x.DateTime).AddHours(-1);
                    DateTime dtTo = Core.Instance.TimeUtils.DateTimeUtcNow.AddHours(1);

                    ReportType reportType = Core.Instance.ReportTypes.FirstOrDefault(r => r.Id == 3);

                    if (reportType == null)
                    {
                        // Without a report type with Id 3 the method returns, which ends this loop
                        // for the rest of the connection.
                        return;
                    }

                    reportType.Settings.GetItemByName(a.w.냊()).Value = dtFrom;

                    reportType.Settings.GetItemByName(a.w.냛()).Value = dtTo;

                    ReportRequestParameters req = new ReportRequestParameters { ReportType = reportType };

                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    Dictionary<string, Dictionary<double, double>> marginPercents;

                    // Only the margin percentages output is used; the report object itself is
                    // discarded.
                    LMAXReport.BuildAccountStatementReport(req, this.instrumentResolver, out marginPercents, true);

                    // Trades are pushed only when the percentages exist and the symbol is known,
                    // and drained trades that fail either test are not queued again. A zero result
                    // keeps the fee-only PnL set by ProcessTrades.
                    if (marginPercents != null)
                    {
                        foreach (MessageTrade t in tempTrades)
                        {
                            MessageSymbol symbol;
                            if (this.symbols.TryGetValue(t.SymbolId, out symbol))
                            {
                                double grossPnL = LMAXToolKit.GetDepositCollateralRequirement(marginPercents, t.OrderId, t.Quantity);
                                if (grossPnL != 0)
                                {
                                    t.NetPnl = new PnLItem() { Value = grossPnL + t.Fee.Value, AssetID = symbol.QuotingCurrencyAssetID };
                                    t.GrossPnl = new PnLItem() { Value = grossPnL, AssetID = symbol.QuotingCurrencyAssetID };
                                }

                                this.PushMessage(t);
                            }
                        }
                    }
                }

                if (token.IsCancellationRequested)
                {
                    return;
                }
                
                this.dayBarCreator?.CheckIfNeedUpdate();

                Thread.Sleep(500);
            }
        }

        #region Utility Methods

        /// <summary>
        /// Interlocked.Increment keeps ids unique across threads. Ids start from startTrackTicks
        /// set in OnConnected, so they are numeric and greater than it, and each one is also added
        /// to orderIds.
        /// </summary>
        private string GetRequestId()
        {
            string instructionId = Interlocked.Increment(ref this.requestId).ToString();
            this.orderIds.Add(instructionId);
            return instructionId;
        }

        /// <summary>
        /// Null or empty asset ids are skipped. Others are pushed with the name equal to the id and
        /// a minimum change of 0.01, which can happen many times for the same asset.
        /// </summary>
        private void PushAssetInfo(string assetId)
        {
            if (string.IsNullOrEmpty(assetId))
            {
                return;
            }

            this.PushMessage(new MessageAsset
            {
                Id = assetId,
                Name = assetId,
                MinimumChange = 0.01
            });
        }

        /// <summary>
        /// With startTrackTicks at 5000, id 4999 is historic, 5001 is not, and an id that does not
        /// parse as a number never is.
        /// </summary>
        private bool isMessageFromHistoricOrder(string requestId)
        {
            long id;
            return long.TryParse(requestId, out id) && id < startTrackTicks;
        }
        
        /// <summary>
        /// Compares two open-order messages field by field so unchanged orders are not pushed
        /// again. A NaN Price or TriggerPrice on the left skips that comparison. Stop-loss compares
        /// measurement, trailing flag and price, while take-profit compares only measurement and
        /// price. FilledQuantity, Status and LastUpdateTime are not compared, which is why
        /// ProcessOrder checks the filled quantity separately.
        /// </summary>
        private static bool Deq(MessageOpenOrder left, MessageOpenOrder right)
        {
            if (left.AccountId != right.AccountId)
            {
                return false;
            }
            if (left.SymbolId != right.SymbolId)
            {
                return false;
            }
            if (left.OrderId != right.OrderId)
            {
                return false;
            }
            if (left.OrderTypeId != right.OrderTypeId)
            {
                return false;
            }
            if (left.PositionId != right.PositionId)
            {
                return false;
            }
            if (left.Side != right.Side)
            {
                return false;
            }
            if (left.TotalQuantity != right.TotalQuantity)
            {
                return false;
            }
            if (left.TimeInForce != right.TimeInForce)
            {
                return false;
            }
            if (!double.IsNaN(left.Price) && left.Price != right.Price)
            {
                return false;
            }
            if (!double.IsNaN(left.TriggerPrice) && left.TriggerPrice != right.TriggerPrice)
            {
                return false;
            }
            if (left.StopLoss != null && right.StopLoss == null)
            {
                return false;
            }
            if (left.StopLoss == null && right.StopLoss != null)
            {
                return false;
            }
            if (left.StopLoss != null && right.StopLoss != null)
            {
                if (left.StopLoss.PriceMeasurement != right.StopLoss.PriceMeasurement)
                {
                    return false;
                }
                if (left.StopLoss.IsTrailing != right.StopLoss.IsTrailing)
                {
                    return false;
                }
                if (left.StopLoss.Price != right.StopLoss.Price)
                {
                    return false;
                }
            }
            if (left.TakeProfit != null && right.TakeProfit == null)
            {
                return false;
            }
            if (left.TakeProfit == null && right.TakeProfit != null)
            {
                return false;
            }
            if (left.TakeProfit != null && right.TakeProfit != null)
            {
                if (left.TakeProfit.PriceMeasurement != right.TakeProfit.PriceMeasurement)
                {
                    return false;
                }
                if (left.TakeProfit.Price != right.TakeProfit.Price)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Takes today's date in the exchange time zone, adds the local session time, converts the
        /// result to UTC and keeps only the time of day. An open of 09:00 in a zone at UTC+2 gives
        /// 07:00, and 01:00 at UTC+2 wraps to 23:00. A local time that the zone skips at a
        /// daylight-saving change makes ConvertTimeToUtc throw.
        /// </summary>
        private static TimeSpan TimeSpan_To_TradingPlatformTimeSpan(TimeSpan localTime, TimeZoneInfo timeZone)
        {
            DateTime utcTime = TimeZoneInfo.ConvertTimeToUtc(TimeZoneInfo.ConvertTimeFromUtc(Core.Instance.TimeUtils.DateTimeUtcNow, timeZone).Date + localTime, timeZone);
            return utcTime.TimeOfDay;
        }

        #endregion
    }
}
