/*
 * Runs one strategy backtest inside a console process whose commands arrive as requests through
 * ConsoleInteraciton. The constructor initializes Core, hooks strategy-state and log events, and
 * starts listening, and ConsoleInteraciton_MessageReceived then dispatches each request. A start
 * request creates the strategy, a meter provider and a Market Replay connection. When that
 * connection reports Connected, Connection_StateChanged applies settings, runs the strategy, sets
 * playback speed and replies. Replay messages reach the client through one of two filters chosen
 * at Connecting. Data requests run on background tasks whose token sources are stored by request
 * id, so that a cancel request can reach them.
 */
using CommandLine;
using CommandLine.Text;
using ConsoleStartup;
using ConsoleTransportProtocol;
using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomMessages;
using EmulatorBasedHelper.CustomRequests;
using OpenTelemetry;
using OpenTelemetry.Metrics;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace Console.BusinessLayer;

/// <summary>
/// Holds the state of a single backtest session: one strategy, one replay connection and one meter
/// provider at a time. A stop request ends the whole process rather than resetting this state.
/// </summary>
public  sealed  class StrategyRunner
{
    #region Fields
    /// <summary>
    /// Created stopped in the constructor. The start request sets it to fire every 500 ms, and the
    /// all-quotes-sent message sets it back to Timeout.Infinite.
    /// </summary>
    private readonly Timer asyncTimer;
    /// <summary>
    /// Socket transport to the controlling client; every response and forwarded message leaves
    /// through its SendMessage.
    /// </summary>
    private readonly ConsoleInteraciton consoleInteraciton;
    /// <summary>
    /// Maps a quote type to the set of symbol ids the client subscribed to. SendMessageInteractive
    /// reads it to decide which quote messages to forward. A key is removed as soon as its set
    /// empties, so a missing key means no subscriptions of that type.
    /// </summary>
    private readonly Dictionary<SubscribeQuoteType, HashSet<string>> symbolSubscriptionCache;
    private Strategy currentStrategy;
    /// <summary>
    /// Settings taken from the start request. When this is null at Connected, the strategy keeps
    /// its own symbol and account settings.
    /// </summary>
    private List<SettingItem> strategySettings;
    /// <summary>
    /// Speed requested at start. It is applied only once the connection is Connected, because
    /// StartBackTesting first connects with HistoryPlayerSpeed.Fast.
    /// </summary>
    private BacktestingRequestSetBackTestingSpeed startBacktestSpeed;
    private Connection backTesterConnection;
    /// <summary>
    /// Read at the Connecting state to choose between SendMessageNonInteractive and
    /// SendMessageInteractive, so it must be set before StartBackTesting is called.
    /// </summary>
    private bool isQuickBacktesting;
    /// <summary>
    /// Keyed by request id. Background tasks write and remove entries while the cancel handler
    /// reads them, which is why a concurrent map is used. A second request that reuses an id
    /// replaces the earlier source in the map.
    /// </summary>
    private readonly ConcurrentDictionary<string, CancellationTokenSource> cstForProcessingRequests = new();
    /// <summary>
    /// Filled by the in-memory exporter on each ForceFlush, and cleared by CollectMetrics just
    /// before each flush.
    /// </summary>
    private readonly List<Metric> exportedItems;
    /// <summary>
    /// Built once per start request and disposed by the stop request.
    /// </summary>
    private MeterProvider meterProvider;
    #endregion
    #region .ctor

    /// <summary>
    /// Core is initialized before its events are hooked, the timer is created without a schedule,
    /// and the message handler is attached before StartListeningSocket so that requests are handled
    /// from the moment listening begins.
    /// </summary>
    public StrategyRunner()
    {
        Core.Instance.Initialize();
        Core.Instance.Strategies.StrategyStateChanged += Strategies_StrategyStateChanged;
        Core.Instance.Loggers.NewLog += Loggers_NewLog;
        asyncTimer = new Timer(OnAsyncTimer, null, Timeout.Infinite, Timeout.Infinite);
        symbolSubscriptionCache = [];
        consoleInteraciton = new ConsoleInteraciton();
        consoleInteraciton.MessageReceived += ConsoleInteraciton_MessageReceived;
        consoleInteraciton.StartListeningSocket();
        exportedItems = [];
    }
    /// <summary>
    /// Dispatches on the runtime type of the request. Start, stop, speed, step, subscribe and
    /// cancel requests run on the calling thread. PnL, trades, orders-history and history requests
    /// run on thread-pool tasks and answer with the request's RequestId, so the client can match
    /// replies. Request types not listed here are ignored.
    /// </summary>
    private void ConsoleInteraciton_MessageReceived(BacktestingRequestBase newMsg)
    {
        switch (newMsg)
        {
            case BacktestingRequestStartBacktesting startBacktesting:
                {
                    try
                    {
                        System.Console.WriteLine("StartBackTesting");

                        // ------ BACKTESTING SPEED
                        isQuickBacktesting = startBacktesting.QuickBacktestingMode;
                        // These values are stored before the connection is created, because
                        // Connection_StateChanged reads them later when the connection state
                        // changes.
                        strategySettings = startBacktesting.StrategyParameters.StrategySettings;
                        startBacktestSpeed = startBacktesting.BackTestingParameters.Speed;

                        // The time-zone value from the request is cast directly to the platform
                        // TimeZone enum.
                        Core.Instance.TimeUtils.SelectedTimeZone = (TimeZone)startBacktesting.SelectedTimeZone.Value;

                        System.Console.WriteLine("StrategyKey = " + startBacktesting.StrategyParameters.StrategyKey);
                        // The key is parsed from its string form and compared by equality against
                        // every registered strategy. If none matches, the request is only logged:
                        // the timer is not started, no connection is made and nothing is sent
                        // back.
                        var key = ScriptKey.CreateScriptKeyFromString(startBacktesting.StrategyParameters.StrategyKey);

                        var strategyInfo = Core.Instance.Strategies.All.FirstOrDefault(x => x.Key == key);

                        if (strategyInfo == null)
                        {
                            Core.Instance.Loggers.Log("Strategy was not found");
                            return;
                        }

                        // The timer starts before the strategy exists. Ticks do nothing until
                        // CollectMetrics finds a strategy in the Stopped state.
                        var timerChangeInterval = TimeSpan.FromMilliseconds(500);
                        asyncTimer.Change(timerChangeInterval, timerChangeInterval);

                        // The strategy is created here but not run. It runs only when the replay
                        // connection reports Connected. Its log lines are forwarded to the client
                        // by CurrentStrategy_NewLog.
                        currentStrategy = Core.Instance.Strategies.CreateStrategy(strategyInfo);
                        currentStrategy.NewLog += CurrentStrategy_NewLog;

                        // The meter name includes both the strategy key and its instance id, so
                        // only this instance's instruments end up in exportedItems.
                        meterProvider = Sdk.CreateMeterProviderBuilder().
                                AddMeter($"Strategy.{currentStrategy.Key}.{currentStrategy.Id}").
                                AddInMemoryExporter(exportedItems).
                                Build();

                        // Only connects. The reply to the client is sent from
                        // Connection_StateChanged once the connection succeeds or fails.
                        StartBackTesting(startBacktesting.BackTestingParameters);
                    }
                    catch (Exception ex)
                    {
                        // A failure at any step is logged only, and the client receives no start
                        // response for it.
                        Core.Instance.Loggers.Log(ex);
                    }
                }
                break;

            // Tears down the strategy first and then the replay connection, disconnects the
            // socket, and exits the process with code 0. A stop request is therefore always the
            // last request handled.
            case BacktestingRequestStopBacktesting:
                {
                    if (currentStrategy != null)
                    {
                        System.Console.WriteLine("Stop strategy");

                        currentStrategy.Stop();

                        // The meter provider is disposed only after Stop, so any metrics the
                        // strategy emits while stopping are still recorded.
                        meterProvider?.Dispose();

                        System.Console.WriteLine("Delete Strategy");
                        // The log handler is detached before the strategy is deleted, so no
                        // further strategy log lines are forwarded after this point.
                        currentStrategy.NewLog -= CurrentStrategy_NewLog;
                        Core.Instance.Strategies.DeleteStrategy(currentStrategy);
                        currentStrategy = null;
                    }

                    System.Console.WriteLine("Stop Market Replay connection Strategy");

                    if (backTesterConnection != null)
                    {
                        // The state and progress handlers are detached only after Disconnect and
                        // RemoveConnection. Any state change raised during those calls still
                        // passes through Connection_StateChanged.
                        backTesterConnection.Disconnect();
                        Core.Instance.Connections.RemoveConnection(backTesterConnection);

                        backTesterConnection.StateChanged -= Connection_StateChanged;
                        backTesterConnection.ConnectingProgressChanged -= BackTesterConnection_ConnectingProgressChanged;
                        backTesterConnection = null;
                    }

                    consoleInteraciton.Disconnect();
                    Environment.Exit(0);
                    break;
                }

            case BacktestingRequestSetBackTestingSpeed bactestingRequestChangeSpeed:
                System.Console.WriteLine($"New speed {bactestingRequestChangeSpeed.BackTestingSpeed}");

                // The new speed goes straight to the replay player; without a connection the
                // request is silently dropped. startBacktestSpeed is not changed here.
                backTesterConnection?.SendCustomRequest(new SetHistoryPlayerSpeedRequest()
                {
                    HistoryPlayerSpeed = bactestingRequestChangeSpeed.BackTestingSpeed,
                    Delay = bactestingRequestChangeSpeed.Delay
                });
                break;

            case BacktestingRequestHistoryPlayerStep bactestingRequestActionQuote:
                System.Console.WriteLine("Step quote");
                // Advances the history player by one step. It does nothing when no replay
                // connection exists.
                backTesterConnection?.SendCustomRequest(new HistoryPlayerStepRequest());
                break;

            // Uses the first connection Core knows about. If there is no connection or the symbol
            // id is not found, neither the event handlers nor the cache change, and no reply is
            // sent.
            case BacktestingRequestSubscribeSymbol bactestingRequestSubscribeSymbol:
                {
                    var connection = Core.Instance.Connections.All.FirstOrDefault();

                    if (connection != null)
                    {
                        var symbol = connection.BusinessObjects.Symbols.FirstOrDefault(s => s.Id == bactestingRequestSubscribeSymbol.SymbolId);

                        if (symbol != null)
                        {
                            switch (bactestingRequestSubscribeSymbol.SubscribeType)
                            {
                                case SubscribeQuoteType.Quote:
                                    // The handlers attached here are empty; the client actually
                                    // receives the quote data through the cache check in
                                    // SendMessageInteractive.
                                    symbol.NewQuote += Symbol_NewQuote;
                                    break;
                                case SubscribeQuoteType.BidAsk:
                                    symbol.NewLevel2 += Symbol_NewLevel2;
                                    break;
                                case SubscribeQuoteType.Last:
                                    symbol.NewLast += Symbol_NewLast;
                                    break;
                                case SubscribeQuoteType.Mark:
                                    symbol.NewMark += Symbol_NewMark;
                                    break;
                            }

                            // update subscription cache
                            if (!symbolSubscriptionCache.TryGetValue(bactestingRequestSubscribeSymbol.SubscribeType, out var subscribedSymbols))
                                symbolSubscriptionCache[bactestingRequestSubscribeSymbol.SubscribeType] = subscribedSymbols = [];

                            // The set for the quote type is created on first use. Adding the same
                            // id twice leaves one entry, so a single unsubscribe removes it from
                            // the cache.
                            subscribedSymbols.Add(bactestingRequestSubscribeSymbol.SymbolId);
                        }
                    }

                    break;
                }
            // Mirrors the subscribe case, including the first-connection lookup and the silent
            // no-op when the symbol is not found.
            case BacktestingRequestUnSubscribeSymbol bactestingRequestUnSubscribeSymbol:
                {
                    var connection = Core.Instance.Connections.All.FirstOrDefault();

                    if (connection != null)
                    {
                        var symbol = connection.BusinessObjects.Symbols.FirstOrDefault(s => s.Id == bactestingRequestUnSubscribeSymbol.SymbolId);

                        if (symbol != null)
                        {
                            switch (bactestingRequestUnSubscribeSymbol.SubscribeType)
                            {
                                case SubscribeQuoteType.Quote:
                                    symbol.NewQuote -= Symbol_NewQuote;
                                    break;
                                case SubscribeQuoteType.BidAsk:
                                    symbol.NewLevel2 -= Symbol_NewLevel2;
                                    break;
                                case SubscribeQuoteType.Last:
                                    symbol.NewLast -= Symbol_NewLast;
                                    break;
                                case SubscribeQuoteType.Mark:
                                    symbol.NewMark -= Symbol_NewMark;
                                    break;
                            }

                            // update subscription cache
                            if (symbolSubscriptionCache.TryGetValue(bactestingRequestUnSubscribeSymbol.SubscribeType, out var subscribedSymbols))
                            {
                                subscribedSymbols.Remove(bactestingRequestUnSubscribeSymbol.SymbolId);
                                // Example: if the Last set holds only "A" and "A" is unsubscribed,
                                // the Last key disappears, and SendMessageInteractive then drops
                                // every Last message.
                                if (subscribedSymbols.Count == 0)
                                    symbolSubscriptionCache.Remove(bactestingRequestUnSubscribeSymbol.SubscribeType);
                            }
                        }
                    }

                    break;
                }

            case BacktestingRequestCalculatePnL calculatePnL:
                {
                    // This task does not register a token source, so a cancel request with its id
                    // finds nothing to cancel.
                    _= Task.Factory.StartNew(() =>
                    {

                            try
                            {
                                var connection = Core.Instance.Connections.All.FirstOrDefault();

                                if (connection != null)
                                {
                                    var symbol = connection.BusinessObjects.Symbols.FirstOrDefault(s => s.Id == calculatePnL.SymbolId);
                                    // An id that matches nothing leaves the symbol or account
                                    // null, and that null is passed to CalculatePnL as it is.
                                    var account = connection.BusinessObjects.Accounts.FirstOrDefault(s => s.Id == calculatePnL.AccountId);

                                    var result = Core.Instance.CalculatePnL(new PnLRequestParameters()
                                    {
                                        Account = account,
                                        Symbol = symbol,
                                        PositionId = calculatePnL.PositionId,
                                        Quantity = calculatePnL.Quantity,
                                        Side = calculatePnL.Side,
                                        OpenPrice = calculatePnL.OpenPrice,
                                        ClosePrice = calculatePnL.ClosePrice
                                    });

                                    // The reply carries the request's RequestId. If CalculatePnL
                                    // throws, the exception is logged and the client gets no
                                    // reply.
                                    consoleInteraciton.SendMessage(new TransportMessage()
                                    {
                                        BacktestingCustormMessage = new BacktestingResponseCalculatePnL()
                                        {
                                            RequestId = calculatePnL.RequestId,
                                            Result = result
                                        }
                                    });
                                }
                            }
                            catch (Exception ex)
                            {
                                Core.Instance.Loggers.Log(ex);
                            }
                        
                    });

                    break;
                }
            case BacktestingRequestUserTrades getUserTrades:
                {
                    _ = Task.Factory.StartNew(() =>
                    {
                        var cts = new CancellationTokenSource();

                        // The source is registered before any work starts, so a cancel that
                        // arrives during GetTrades can reach it. The finally block still runs
                        // after the early returns below.
                        cstForProcessingRequests[getUserTrades.RequestId] = cts;

                        try
                        {
                            var connection = Core.Instance.Connections.All.FirstOrDefault();

                            if (connection == null)
                                return;

                            // The token is passed into the call, so a cancel can end the fetch
                            // early.
                            var userTrades = Core.Instance.GetTrades(new TradesHistoryRequestParameters()
                                {
                                    From = getUserTrades.From,
                                    To = getUserTrades.To,
                                    CancellationToken = cts.Token
                                }, 
                                connection.Id);

                            // After a cancel, the result is discarded and no response is sent for
                            // this id.
                            if (cts.Token.IsCancellationRequested)
                                return;

                            // Each trade is converted with BuildMessage before it is sent.
                            consoleInteraciton.SendMessage(new TransportMessage()
                            {
                                BacktestingCustormMessage = new BacktestingResponseGetUserTrades()
                                {
                                    RequestId = getUserTrades.RequestId,
                                    History = userTrades.Select(t => t.BuildMessage()).ToList()
                                }
                            });
                        }
                        finally
                        {
                            // The token source is disposed before it is removed from the map. A
                            // concurrent cancel that already fetched it may then call Cancel on a
                            // disposed source, and the cancel handler ignores that exception.
                            cts.Dispose();
                            cstForProcessingRequests.TryRemove(getUserTrades.RequestId, out _);
                        }

                       
                    });

                    break;
                }

             case BacktestingRequestOrdersHistory getOrdersHistory:
                {
                    // Follows the same register, fetch, check and reply pattern as the user-trades
                    // case, but queries the connection itself through GetOrdersHistory.
                    _ = Task.Factory.StartNew(() =>
                    {
                        var cts = new CancellationTokenSource();

                        // The cancel handler can reach this request by its id for as long as this
                        // entry exists.
                        cstForProcessingRequests[getOrdersHistory.RequestId] = cts;

                        try
                        {
                            var connection = Core.Instance.Connections.All.FirstOrDefault();

                            if (connection == null)
                                return;

                            var ordersHistory = connection.GetOrdersHistory(new OrdersHistoryRequestParameters()
                                {
                                    From = getOrdersHistory.From,
                                    To = getOrdersHistory.To,
                                    CancellationToken = cts.Token
                                });
                            
                            // A cancelled request sends nothing, even if the fetch returned data.
                            if (cts.Token.IsCancellationRequested)
                                return;

                            consoleInteraciton.SendMessage(new TransportMessage()
                            {
                                BacktestingCustormMessage = new BacktestingResponseGetOrdersHistory()
                                {
                                    RequestId = getOrdersHistory.RequestId,
                                    History = ordersHistory.Select(oh => oh.BuildMessage()).ToList()
                                }
                            });
                        }
                        finally
                        {
                            cts.Dispose();
                            // Removing the entry here means a later cancel with the same id is
                            // ignored.
                            cstForProcessingRequests.TryRemove(getOrdersHistory.RequestId, out _);
                        }
                        
                    });

                   

                    break;
                }

            case BacktestingRequestHistory getHistory:
                {
                    // If the connection or the symbol is missing, the task returns without a
                    // reply, and finally still releases the token source.
                    _ = Task.Factory.StartNew(() =>
                    {
                        var cts = new CancellationTokenSource();

                        cstForProcessingRequests[getHistory.RequestId] = cts;

                        try
                        {
                            var connection = Core.Instance.Connections.All.FirstOrDefault();

                            if (connection == null)
                                return;

                            var symbol = connection.BusinessObjects.Symbols.FirstOrDefault(s => s.Id == getHistory.SymbolId);

                            if (symbol == null)
                                return;

                            // The requested history type is cast to HistoryType and wrapped in a
                            // tick aggregation. The time range comes straight from the request.
                            var requestHistoryParameters = new HistoryRequestParameters()
                            {
                                SymbolId = getHistory.SymbolId,
                                Aggregation = new HistoryAggregationTick((HistoryType)getHistory.HistoryType),
                                FromTime = getHistory.FromTime,
                                ToTime = getHistory.ToTime,
                                CancellationToken = cts.Token
                            };

                            // The token is passed in the request parameters, so a cancel can end
                            // the history load early.
                            var history = symbol.GetHistory(requestHistoryParameters);

                            if (cts.Token.IsCancellationRequested)
                                return;

                            // Each item is cast to HistoryItem before it is sent.
                            consoleInteraciton.SendMessage(new TransportMessage()
                            {
                                BacktestingCustormMessage = new BacktestingResponseGetHistory()
                                {
                                    RequestId = getHistory.RequestId,
                                    History = history.Cast<HistoryItem>().ToList()
                                }
                            });
                        }
                        finally
                        {
                            cts.Dispose();
                            cstForProcessingRequests.TryRemove(getHistory.RequestId, out _);
                        }
                       
                    });
                    break;
                }

            // An empty id, or an id with no running entry, is ignored. That covers requests that
            // already finished and PnL requests, which never register.
            case BacktestingRequestCancel backtestingRequestCancel:
                {
                    if (string.IsNullOrEmpty(backtestingRequestCancel.RequestId))
                        return;

                    if (!cstForProcessingRequests.TryGetValue(backtestingRequestCancel.RequestId, out var cts))
                        return;

                    System.Console.WriteLine("Cancel request: " + backtestingRequestCancel.RequestId);

                    try
                    {
                        // Only signals the token. The worker sees it in the running call or in its
                        // IsCancellationRequested check, then skips the response.
                        cts.Cancel();
                    }
                    catch (ObjectDisposedException)
                    {
                        // The request finished and released its token source in the meantime.
                    }
                }
                break;
        }
    }

    #endregion
    #region Methods

    /// <summary>
    /// Creates a technical Market Replay connection with synchronous message processing and the
    /// LocalActiveBroker type, attaches handlers, hands it its settings, and connects. A failure is
    /// logged only, and backTesterConnection keeps whatever was assigned before the failure.
    /// </summary>
    private void StartBackTesting(BactestingParameters bactestingParameters)
    {
        try
        {
           var connectionInfo = Core.Instance.Connections.CreateTechnicalConnectionInfo("Market Replay", "Market Replay", null);
           connectionInfo.SyncMsgProcessing = true;

            backTesterConnection = Core.Instance.Connections.CreateConnection(connectionInfo);

             backTesterConnection.Type = ConnectionType.LocalActiveBroker;
             // Handlers are attached before Connect so the Connecting state, where message
             // forwarding is installed, is not missed.
             backTesterConnection.StateChanged += Connection_StateChanged;
             backTesterConnection.ConnectingProgressChanged += BackTesterConnection_ConnectingProgressChanged;

            // Playback starts at Fast. The speed the client asked for is sent only after
            // Connected. Date range, quote generation start, snapshot stream, cache paths and
            // per-symbol parameters are passed through from the request.
            var controllerSettings = new List<SettingItem>
             {
                 new SettingItemInteger("TimerChange", 0),
                 new SettingItemDateTime("fromDateTime", bactestingParameters.FromTime),
                 new SettingItemDateTime("toDateTime", bactestingParameters.ToTime),
                 new SettingItemDateTime("quoteGenerationStartDateTime", bactestingParameters.QuoteGenerationStartDateTime),
                 new SettingItemObject("HistoryPlayerSpeed", new SetHistoryPlayerSpeedRequest() { HistoryPlayerSpeed = HistoryPlayerSpeed.Fast}),
                 new SettingItemObject("SnapshotStream", bactestingParameters.Snapshot),
                 new SettingItemString("quotesCachePath", bactestingParameters.QuotesCachePath),
                 new SettingItemString("UserImportantDataFolderPath", bactestingParameters.UserImportantDataFolderPath),
                 new SettingItemObject("SymbolParams", bactestingParameters.SymbolsParameters.Select(x=>new SymbolAdditionalParametersParameters(x)).ToList())
             };

            backTesterConnection.Settings = controllerSettings;
            // The strategy run and the client reply both follow from the state changes this call
            // triggers.
            backTesterConnection.Connect();
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }
    }

    /// <summary>
    /// Logs every strategy state change. On Stopped, it also prints each final setting to the
    /// console.
    /// </summary>
    private void Strategies_StrategyStateChanged(Strategy strategy, StrategyEventArgs e)
    {
        Core.Instance.Loggers.Log($"{strategy.Name} strategy state: {e.StrategyState}");

        if (e.StrategyState == StrategyState.Stopped)
        {
            System.Console.WriteLine();
            System.Console.WriteLine("Strategy Settings:");
            System.Console.WriteLine();
            foreach (var setting in strategy.Settings)
            {
                System.Console.WriteLine(setting);
            }
            System.Console.WriteLine();
        }
    }

    /// <summary>
    /// Reacts to replay connection states. Connecting installs message forwarding; Connected
    /// configures and runs the strategy and replies; the failure and disconnect states reply with
    /// the last connection result. Other states are only printed.
    /// </summary>
    private void Connection_StateChanged(object sender, ConnectionStateChangedEventArgs e)
    {
        System.Console.WriteLine($"Market Replay connection state {e.NewState}");
        switch (e.NewState)
        {
            case ConnectionState.Connecting:

                if (sender is Connection connection && consoleInteraciton != null)
                {
                    // Looks up a non-public instance method named SubscribeOnMessage on the
                    // connection's runtime type and calls it with a single Action<Message>. Quick
                    // mode passes the non-interactive filter, any other mode the interactive one.
                    // If the method is not found, the null-conditional call does nothing and no
                    // replay messages reach the client.
                    var m_MessageReceived = connection.GetType().GetMethod("SubscribeOnMessage", BindingFlags.NonPublic | BindingFlags.Instance);
                    m_MessageReceived?.Invoke(connection, [
                        isQuickBacktesting
                                        ? new Action<Message>(SendMessageNonInteractive)
                                        : new Action<Message>(SendMessageInteractive)
                        ]);
                }

                break;
            case ConnectionState.Connected:

                // With no symbols or no accounts, the strategy is not run and no start response is
                // sent.
                if (!Core.Instance.Symbols.Any())
                {
                    System.Console.WriteLine("No symbols on connection");
                    break;
                }
                if (!Core.Instance.Accounts.Any())
                {
                    System.Console.WriteLine("No accounts on connection");
                    break;
                }

                // These fallbacks are used for any strategy symbol or account setting that the
                // request does not resolve.
                var defaultSymbol = Core.Instance.Symbols.FirstOrDefault();
                var defaultAccount = Core.Instance.Accounts.FirstOrDefault();

                // Each symbol setting of the strategy looks up the request item named "Symbol_"
                // plus its own name, whose selected value holds a symbol id string. Example: a
                // setting "Main" reads "Symbol_Main". If that item is missing, or its id matches
                // no symbol, Main gets the first symbol.
                if (strategySettings != null)
                {
                    var psm = new List<SettingItem>();
                    foreach (var setting in currentStrategy.Settings.Where(x => x is SettingItemSymbol))
                    {
                        Symbol newSymbol = null;

                        if (strategySettings.GetItemByName("Symbol_"
                            + setting.Name) is SettingItemSelectorLocalized slSymb)
                        {
                            var currentSymbolId = (slSymb.Value as SelectItem)?.Value as string;
                            newSymbol = Core.Instance
                                                .Symbols
                                                .FirstOrDefault(x => x.Id == currentSymbolId);
                        }

                        setting.Value = newSymbol ?? defaultSymbol;
                        psm.Add(setting);

                        System.Console.WriteLine($"Set strategy symbol: {setting.Value}");
                    }

                    // Resolves accounts the same way, through request items named "Account_" plus
                    // the setting name, with the first account as fallback.
                    foreach (var setting in currentStrategy.Settings.Where(x => x is SettingItemAccount))
                    {
                        Account newAccount = null;

                        if (strategySettings.GetItemByName("Account_"
                            + setting.Name) is SettingItemSelectorLocalized slSymb)
                        {
                            var currentAccountId = (slSymb.Value as SelectItem)?.Value as string;
                            newAccount = Core.Instance
                                                .Accounts
                                                .FirstOrDefault(x => x.Id == currentAccountId);
                        }

                        setting.Value = newAccount ?? defaultAccount;
                        psm.Add(setting);

                        System.Console.WriteLine($"Set strategy account: {setting.Value}");
                    }

                    currentStrategy.Settings = strategySettings;
                    currentStrategy.Settings = psm;
                }

                // The strategy runs only after its symbol and account settings are assigned.
                currentStrategy.Run();

                // --- Apply BACKTESTING SPEED
                if (sender is Connection conn)
                {
                    // Applies the speed recorded at start, which replaces the Fast speed the
                    // connection started with.
                    conn.SendCustomRequest(new SetHistoryPlayerSpeedRequest()
                    {
                        HistoryPlayerSpeed = startBacktestSpeed.BackTestingSpeed,
                        Delay = startBacktestSpeed.Delay
                    });
                }

                // Confirms the start to the client, together with the connection's last result.
                consoleInteraciton.SendMessage(new TransportMessage()
                {
                    BacktestingCustormMessage = new BacktestingResponseStartBactesting()
                    {
                        ConnectionResult = backTesterConnection.LastConnectionResult
                    }
                });
                break;

            // Every one of these states sends the same start response carrying the last connection
            // result and logs a failure, including a Disconnecting that follows a stop request.
            case ConnectionState.RecoveryFailed:
            case ConnectionState.Failed:
            case ConnectionState.Disconnected:
            case ConnectionState.Disconnecting:
                consoleInteraciton.SendMessage(new TransportMessage()
                {
                    BacktestingCustormMessage = new BacktestingResponseStartBactesting()
                    {
                        ConnectionResult = backTesterConnection.LastConnectionResult
                    }
                });

                Core.Instance.Loggers.Log("Market replay connection fail: " + e.LastConnectionResult.Message);
                break;
        }
    }

    /// <summary>
    /// Strategy log lines are not of a type the interactive filter drops, so they are always
    /// forwarded to the client.
    /// </summary>
    private void CurrentStrategy_NewLog(Strategy strategy, StrategyEventArgs e)
    {
        SendMessageInteractive(new StrategyLogCustomMessage()
        {
            Event = e.LoggerEvent.Event,
            Time = e.LoggerEvent.Date,
            EventType = e.LoggerEvent.Type
        });
    }

    /// <summary>
    /// Used in quick mode: only emulator progress and the all-quotes-sent marker are forwarded, and
    /// every other replay message is dropped.
    /// </summary>
    private void SendMessageNonInteractive(Message msg)
    {
        switch (msg)
        {
            case CustomMessageEmulatorProgress:
                consoleInteraciton.SendMessage(new TransportMessage()
                {
                    StandartMessage = msg
                });
                break;
            case CustomMessageAllQuotesHaveBeenSent:
                // No further timer ticks are scheduled. Metrics and the snapshot are sent before
                // the completion message is forwarded, so the client receives them first. If the
                // strategy is not yet Stopped, CollectMetrics sends nothing.
                asyncTimer.Change(Timeout.Infinite, Timeout.Infinite);
                CollectMetrics();
                SendBacktestingResults();
                consoleInteraciton.SendMessage(new TransportMessage()
                {
                    StandartMessage = msg
                });
                break;
        }

    }
    /// <summary>
    /// Drops deal tickets, rules and account operations. Quote, Last and Mark messages pass only if
    /// their symbol id is in the cache set for that type, and DOMQuote and Level2Quote both use the
    /// BidAsk set. Other quote kinds and all other messages are forwarded. Example: a Last for "A"
    /// is sent only if the Last set contains "A".
    /// </summary>
    private void SendMessageInteractive(Message msg)
    {
        switch (msg)
        {
            case MessageDealTicket _:
            case MessageRule _:
            case MessageAccountOperation _:
                return;
            case MessageQuote msgQuote:
                {
                    switch (msgQuote)
                    {
                        case TradingPlatform.BusinessLayer.Quote:
                            if (!symbolSubscriptionCache.TryGetValue(SubscribeQuoteType.Quote, out var quoteSubs) || !quoteSubs.Contains(msgQuote.SymbolId))
                                return;
                            break;
                        case TradingPlatform.BusinessLayer.Last:
                            if (!symbolSubscriptionCache.TryGetValue(SubscribeQuoteType.Last, out var lastSubs) || !lastSubs.Contains(msgQuote.SymbolId))
                                return;
                            break;
                        case TradingPlatform.BusinessLayer.Mark:
                            if (!symbolSubscriptionCache.TryGetValue(SubscribeQuoteType.Mark, out var markSubs) || !markSubs.Contains(msgQuote.SymbolId))
                                return;
                            break;
                        case DOMQuote _:
                        case Level2Quote _:
                            if (!symbolSubscriptionCache.TryGetValue(SubscribeQuoteType.BidAsk, out var bidAskSubs) || !bidAskSubs.Contains(msgQuote.SymbolId))
                                return;
                            break;
                    }

                    break;
                }
        }

        consoleInteraciton.SendMessage(new TransportMessage()
        {
            StandartMessage = msg
        });
    }

    /// <summary>
    /// Takes the snapshot from the first connection in the Connected state, not the first
    /// connection overall. It sends through SendMessageInteractive, which forwards this message
    /// type unchanged. Errors are logged only.
    /// </summary>
    private void SendBacktestingResults()
    {
        System.Console.WriteLine("SendBacktestingResults");
        try
        {
            var connection = Core.Instance.Connections.Connected.FirstOrDefault();

            if (connection == null)
            {
                System.Console.WriteLine("No connection to get snapshot data");
                return;
            }
            SendMessageInteractive(new BacktestingResultCustormMessage()
                {
                    Result = SnapshotData.Create(connection)
                });
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    /// <summary>
    /// Runs on timer threads as well as on the replay message path. It combines the strategy's own
    /// metrics with those exported from its meter and sends them together in one message.
    /// </summary>
    private void CollectMetrics()
    {
        try
        {
            // Until the strategy is Stopped, every call returns here, so timer ticks during the
            // run send nothing.
            if (currentStrategy == null || currentStrategy.State != StrategyState.Stopped)
                return;

            var metricsResult = currentStrategy.GetMetrics();

            // The list is cleared first, so it holds only the result of this flush. A timeout of
            // -1 waits without limit.
            exportedItems.Clear();
            meterProvider.ForceFlush(-1);
            metricsResult.AddRange(from metric in exportedItems
                                   select new StrategyMetric
                                   {
                                       // Example: a metric named "orders" with an empty
                                       // description is shown as "orders"; a non-empty description
                                       // replaces the name.
                                       Name = string.IsNullOrEmpty(metric.Description) ? metric.Name : metric.Description,
                                       FormattedValue = MetricExtension.FormatMetricValue(metric)
                                   });

            SendMessageInteractive(new StrategyMetricsCustomMessage()
            {
                Metrics = metricsResult
            });
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }
    /// <summary>
    /// The timer is created with a null state object, so the argument is not used.
    /// </summary>
    private void OnAsyncTimer(object sender)
    {
        CollectMetrics();
    }
    #endregion
    #region Event handlers
    /// <summary>
    /// Prints connection progress values to the console only; nothing is sent to the client.
    /// </summary>
    private void BackTesterConnection_ConnectingProgressChanged(object sender, ConnectionConnectingProgressChangedEventArgs e)
    {
        System.Console.WriteLine("Market replay connection progress: " + e.Progress);
    }
    /// <summary>
    /// Every application log entry is echoed to the console as date, type, event and message.
    /// </summary>
    private void Loggers_NewLog(ApplicationLoggerEvent obj)
    {
        System.Console.WriteLine($"{obj.Date} : {obj.Type} : {obj.Event} : {obj.Message}");
    }
    private void Symbol_NewLast(Symbol symbol, Last last)
    {

    }
    private void Symbol_NewLevel2(Symbol symbol, Level2Quote level2, DOMQuote dom)
    {

    }
    private void Symbol_NewQuote(Symbol symbol, TradingPlatform.BusinessLayer.Quote quote)
    {

    }
    private void Symbol_NewMark(Symbol symbol, TradingPlatform.BusinessLayer.Mark mark)
    {

    }
    #endregion


}
