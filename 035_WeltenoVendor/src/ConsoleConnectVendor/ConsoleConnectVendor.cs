/*
 * Connects the platform to a separate backtesting process over a TCP socket, exchanging
 * length-prefixed protobuf messages with it. Connect turns the connection settings into strategy
 * and backtest parameters, starts a local starter process on a random loopback port when no
 * startup options are supplied, retries the socket until it connects, then sends a start request
 * and waits until the receive handler stores the start response. History, user-trade,
 * order-history and PnL calls each store a TaskCompletionSource under a new GUID request id in a
 * per-kind dictionary, send the request and block on the result. ClientConnection_DataReceived
 * completes those entries by request id and pushes incoming platform messages, either as a whole
 * backtest result or expanded into separate messages. Disconnect sends a stop request, waits for
 * the socket to drop, kills any process it started and clears the pending requests.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using CommandLine;
using ConsoleStartup;
using ConsoleTransportProtocol;
using EmulatorBasedHelper;
using EmulatorBasedHelper.CustomMessages;
using EmulatorBasedHelper.CustomRequests;
using ProtoBuf.Meta;
using AlvoTo.Modules.ServerStream;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using AlvoTo.Modules.ServerStream.Sockets;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace ConsoleConnectVendor
{
    /// <summary>
    /// Console Vendor. Runs strategies
    /// </summary>
    public sealed class ConsoleConnectVendor : Vendor
    {
        /// <summary>
        /// Name of the boolean setting that Connect copies into isOptimization; when true, backtest
        /// results are pushed as one message instead of being expanded.
        /// </summary>
        private const string SKIP_BACTEST_RESULTS_FOR_OPTIMIZATION = "SkipBactestResultsForOptimization";
        /// <summary>
        /// The nameof makes the setting name equal to the constant's own name; the setting carries
        /// ConsoleStartupOptions for an already running process, and when it is absent Connect
        /// starts one itself.
        /// </summary>
        private const string CONSOLE_START_PARAMETERS = nameof(CONSOLE_START_PARAMETERS);

        /// <summary>
        /// Private protobuf model configured in the constructor and used both ways: SendMessage
        /// serializes requests with it and ClientConnection_DataReceived deserializes
        /// TransportMessage packets with it.
        /// </summary>
        private readonly RuntimeTypeModel protoSerializer;
        /// <summary>
        /// Created by Connect for each attempt and set to null by CleanSocketStream; SendMessage
        /// writes through it, and Ping and Disconnect read its State.
        /// </summary>
        private IStream consoleSocketStream;
        /// <summary>
        /// Set only when Connect launched the process itself; Ping reports Disconnected once it has
        /// exited, and Disconnect kills and disposes it.
        /// </summary>
        private Process consoleProcess;
        /// <summary>
        /// Written by the receive handler and polled by Connect, which returns its ConnectionResult
        /// as soon as it is non-null.
        /// </summary>
        private BacktestingResponseStartBactesting startBactestingResponce;

        /// <summary>
        /// Pending requests keyed by GUID request id; the receive handler removes an entry and sets
        /// its result. Concurrent dictionaries are used because callers add entries while the
        /// handler and cancellation callbacks remove them.
        /// </summary>
        private readonly ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseCalculatePnL>> pnlCalculationResults;
        private readonly ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseGetUserTrades>> getUserTradesResults;
        private readonly ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseGetOrdersHistory>> getOrdersHistoryResults;
        private readonly ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseGetHistory>> getHistoryResults;

        /// <summary>
        /// Read by the receive handler and SendBacktestResultsAsMessages to decide whether a
        /// backtest result is pushed whole or split into separate messages.
        /// </summary>
        private bool isOptimization;

        /// <summary>
        /// Create Vendor metadata
        /// </summary>
        /// <returns></returns>
        public static VendorMetaData GetVendorMetaData()
        {
            // The setting names here must match the names Connect looks up; SymbolParams,
            // StrategySettings and both booleans are given default values, and the other items
            // start without one.
            var metadata = new VendorMetaData
            {
                VendorName = nameof(ConsoleConnectVendor),
                GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemObject("Symbols"),
                    new SettingItemDateTime("fromDateTime"),
                    new SettingItemDateTime("toDateTime"),
                    new SettingItemDateTime("quoteGenerationStartDateTime"),
                    new SettingItemObject("HistoryPlayerSpeed"),
                    new SettingItemObject("SymbolParams", new List<SymbolAdditionalParametersParameters>()),
                    new SettingItemString("StrategyKey"),
                    new SettingItemObject("StrategySettings", new List<SettingItem>()),
                    new SettingItemBoolean("IsQuickBacktesting", false),
                    new SettingItemObject("SnapshotStream"),
                    new SettingItemString("quotesCachePath"),
                    new SettingItemString("UserImportantDataFolderPath"),
                    new SettingItemBoolean(SKIP_BACTEST_RESULTS_FOR_OPTIMIZATION, false),
                    new SettingItemObject(CONSOLE_START_PARAMETERS)
                },
            };

            return metadata;
        }

        /// <summary>
        /// Console Vendor constructor
        /// </summary>
        public ConsoleConnectVendor()
        {
            // All four dictionaries exist before any request method can add to them.
            this.pnlCalculationResults = new ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseCalculatePnL>>();
            this.getUserTradesResults = new ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseGetUserTrades>>();
            this.getOrdersHistoryResults = new ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseGetOrdersHistory>>();
            this.getHistoryResults = new ConcurrentDictionary<string, TaskCompletionSource<BacktestingResponseGetHistory>>();

            // A separate model keeps the subtype registrations below from affecting protobuf-net's
            // default model.
            this.protoSerializer = RuntimeTypeModel.Create();
            // Makes the serializer keep DateTimeKind, so UTC and local time values keep their kind
            // through the round trip.
            this.protoSerializer.IncludeDateTimeKind = true;

            // For backward compatibility
            this.protoSerializer[typeof(CustomMessage)].AddSubType(1, typeof(StrategyLogCustomMessage));
            // The numbers are wire field tags for the CustomMessage subtypes; the other side must
            // use the same mapping, so changing or reusing a tag breaks decoding of those
            // messages.
            this.protoSerializer[typeof(CustomMessage)].AddSubType(2, typeof(StrategyMetricsCustomMessage));
            this.protoSerializer[typeof(CustomMessage)].AddSubType(3, typeof(CustomMessageAllQuotesHaveBeenSent));
            this.protoSerializer[typeof(CustomMessage)].AddSubType(4, typeof(CustomMessageEmulatorProgress));
            this.protoSerializer[typeof(CustomMessage)].AddSubType(5, typeof(BacktestingResultCustormMessage));
        }

        /// <inheritdoc />
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Each block below applies a setting only when the item exists with the expected type;
            // otherwise the parameter keeps its default.
            var settings = connectRequestParameters.ConnectionSettings;

            connectRequestParameters.ConnectingProgress?.Report("Prepare strategy parameters");

            //Strategy parameters
            var strategyParameters = new StrategyParameters
            {
                StrategySettings = new List<SettingItem>()
            };

            // Without this item StrategyKey stays unset on the parameters that are sent.
            if (settings.GetItemByName("StrategyKey") is SettingItemString strategyKey)
            {
                strategyParameters.StrategyKey = (string)strategyKey.Value;
            }

            if (settings.GetItemByName("StrategySettings") is SettingItemObject strategySettings)
            {
                if (strategySettings.Value is List<SettingItem> strategySettingsList)
                {
                    //Filter Strategy Settings from "Instrument" and "Account" setting items
                    var filteredStrategySettings = strategySettingsList.Where(setting => setting is not SettingItemSymbol && setting is not SettingItemAccount);
                    // Only items that are neither SettingItemSymbol nor SettingItemAccount pass
                    // the filter; a list holding a symbol, an account and two numeric inputs sends
                    // just the two inputs.
                    strategyParameters.StrategySettings.AddRange(filteredStrategySettings);
                }
            }

            // Quick mode stays off when the setting is missing.
            var quickBacktesting = false;
            if (settings.GetItemByName("IsQuickBacktesting") is SettingItemBoolean isQuickBacktesting)
            {
                quickBacktesting = (bool)isQuickBacktesting.Value;
            }

            // The pattern variable shares the field's name, so this.isOptimization is needed to
            // write the field; when the setting is missing the field keeps its earlier value.
            if (settings.GetItemByName(SKIP_BACTEST_RESULTS_FOR_OPTIMIZATION) is SettingItemBoolean isOptimization)
            {
                this.isOptimization = (bool)isOptimization.Value;
            }

            //Backtesting parameters
            var backtestingParameters = new BactestingParameters();

            // History player parameters
            if (settings.GetItemByName("HistoryPlayerSpeed") is SettingItemObject historyPlayerSpeedSettingItem)
            {
                // Speed is set only when the value is a SetHistoryPlayerSpeedRequest; the same
                // mapping is used by SendCustomRequest while the backtest runs.
                if (historyPlayerSpeedSettingItem.Value is SetHistoryPlayerSpeedRequest historyPlayerSpeed)
                {
                    backtestingParameters.Speed = new BacktestingRequestSetBackTestingSpeed()
                    {
                        BackTestingSpeed = historyPlayerSpeed.HistoryPlayerSpeed,
                        Delay = historyPlayerSpeed.Delay,
                    };
                }
            }

            if (settings.GetItemByName("fromDateTime") is SettingItemDateTime fromDateTime)
            {
                // The unboxing cast throws if Value is null or not a DateTime, and Connect fails
                // with that exception.
                backtestingParameters.FromTime = (DateTime)fromDateTime.Value;
            }

            if (settings.GetItemByName("toDateTime") is SettingItemDateTime toDateTime)
            {
                backtestingParameters.ToTime = (DateTime)toDateTime.Value;
            }

            if (settings.GetItemByName("quoteGenerationStartDateTime") is SettingItemDateTime quoteGenerationStartDateTime)
            {
                backtestingParameters.QuoteGenerationStartDateTime = (DateTime)quoteGenerationStartDateTime.Value;
            }

            if (settings.GetItemByName("SnapshotStream") is SettingItemObject snapshotStreamSettingItem)
            {
                if (snapshotStreamSettingItem.Value is SnapshotData snapshotStream)
                {
                    backtestingParameters.Snapshot = snapshotStream;
                }
            }

            // Looked up by path instead of by name; the null-conditional skips the assignment when
            // the item is missing or its value is not a string.
            if (settings.GetItemByPath("quotesCachePath")?.Value is string quotesCachePath)
            {
                backtestingParameters.QuotesCachePath = quotesCachePath;
            }

            if (settings.GetItemByName("UserImportantDataFolderPath")?.Value is string userImportantDataFolderPath)
            {
                backtestingParameters.UserImportantDataFolderPath = userImportantDataFolderPath;
            }

            // SymbolParams is also looked up by path and applied only when its value is a List of
            // SymbolAdditionalParametersParameters.
            if (settings.GetItemByPath("SymbolParams") is SettingItemObject symbolParameters)
            {
                if (symbolParameters.Value is List<SymbolAdditionalParametersParameters> symbolsParameters)
                {
                    backtestingParameters.SymbolsParameters = symbolsParameters;
                }
            }

            // Stays null unless startup options are supplied, and null makes Connect launch the
            // process below.
            ConsoleStartupOptions consoleStartupOptions = null;
            if (settings.GetItemByName(CONSOLE_START_PARAMETERS) is SettingItemObject consoleStartParameters)
            {
                consoleStartupOptions = consoleStartParameters.Value as ConsoleStartupOptions;
            }

            // Checked before any process is started, so a cancelled connect leaves nothing
            // running.
            connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();

            // If device don't have console server process then we need to create it
            if (consoleStartupOptions is null)
            {
                connectRequestParameters.ConnectingProgress?.Report("Start backtester process");
                // One options object gives both the command line for the new process and the
                // endpoint used to connect, so both sides agree on the loopback address and the
                // randomly chosen free port.
                consoleStartupOptions = new ConsoleStartupOptions
                {
                    SocketAddress = IPAddress.Parse("127.0.0.1").ToString(),
                    SocketPort = TcpIpHelper.GetRandomUnusedPort,
                };

                // The starter executable is expected in the entry assembly's directory and is
                // launched through the shell with a hidden window.
                consoleProcess = new Process
                {
                    StartInfo = new ProcessStartInfo
                    {
                        FileName = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), "Console.StarterNew.exe"),
                        Arguments = Parser.Default.FormatCommandLine(consoleStartupOptions),
                        UseShellExecute = true,
                        WindowStyle = ProcessWindowStyle.Hidden
                    }
                };

                consoleProcess.Start();
                // PriorityClass can only be set on a running process, so this has to come after
                // Start.
                consoleProcess.PriorityClass = ProcessPriorityClass.AboveNormal;

                // Polls once a second until the process reports Responding; Refresh drops the
                // Process object's cached state so the next check reads the current value.
                while (true)
                {
                    connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();

                    if (consoleProcess.Responding)
                    {
                        break;
                    }

                    // The delay and the Wait both observe the token, so cancellation throws out of
                    // Connect here.
                    Task.Delay(1000, connectRequestParameters.CancellationToken).Wait(connectRequestParameters.CancellationToken);
                    consoleProcess.Refresh();
                }
            }

            // Used only for the progress text, which reads "Attempt 1", "Attempt 2" and so on.
            var connectingAttempt = 1;
            // Retries every second with no attempt limit until a connect succeeds or the token is
            // cancelled, which allows for a process that is not yet listening.
            while (true)
            {
                connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();

                try
                {
                    connectRequestParameters.ConnectingProgress?.Report($"Connecting to backtester... (Attempt {connectingAttempt++})");
                    // A new stream is created for each attempt, and the handler is attached before
                    // Connect so packets arriving right after connecting are not lost.
                    this.consoleSocketStream = new SyncSocketStream<ProtobufPacketSeparator>();
                    this.consoleSocketStream.DataReceived += this.ClientConnection_DataReceived;
                    this.consoleSocketStream.Connect(new IPEndPoint(IPAddress.Parse(consoleStartupOptions.SocketAddress), consoleStartupOptions.SocketPort));

                    break;
                }
                catch (Exception ex)
                {
                    // Detaches the handler from the failed stream and drops it, so the next
                    // attempt starts from a fresh stream.
                    if (this.consoleSocketStream != null)
                    {
                        this.CleanSocketStream();
                    }

                    Core.Instance.Loggers.Log(ex);
                }

                Task.Delay(TimeSpan.FromSeconds(1), connectRequestParameters.CancellationToken).Wait(connectRequestParameters.CancellationToken);
            }

            // Connect may return before the stream reaches the Connected state, so this polls
            // every 500 ms before the start request is sent.
            while (this.consoleSocketStream.State != StreamState.Connected)
            {
                connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();

                Task.Delay(500, connectRequestParameters.CancellationToken).Wait(connectRequestParameters.CancellationToken);
            }

            //Send Start Backtesting command
            this.SendMessage(new BacktestingRequestStartBacktesting()
            {
                BackTestingParameters = backtestingParameters,
                StrategyParameters = strategyParameters,
                QuickBacktestingMode = quickBacktesting,
                SelectedTimeZone = new SettingItemTimeZone(name: "PlatformTimeZone", Core.Instance.TimeUtils.SelectedTimeZone)
            });

            //Waiting for start bactesting respond
            while (this.startBactestingResponce is null)
            {
                // The loop has no delay and ends only when the receive handler stores the start
                // response or the token is cancelled.
                connectRequestParameters.CancellationToken.ThrowIfCancellationRequested();
            }

            // The backtesting process decides the connection result.
            return this.startBactestingResponce.ConnectionResult;
        }

        /// <inheritdoc/>
        public override void Disconnect()
        {
            Core.Instance.Loggers.Log($"Console vendor disconnect start", LoggingLevel.Warning);

            // The base disconnect runs first; the stop request is then sent only on a stream that
            // is still connected.
            base.Disconnect();
            if (this.consoleSocketStream != null)
            {
                if (this.consoleSocketStream.State == StreamState.Connected)
                {
                    try
                    {
                        //Send stop command
                        this.SendMessage(new BacktestingRequestStopBacktesting());
                    }
                    catch (Exception ex)
                    {
                        // A failed stop send is only logged; the wait below still relies on the
                        // other side closing the connection.
                        Core.Instance.Loggers.Log(ex);
                    }

                    //Wait stop command response
                    while (this.consoleSocketStream.State == StreamState.Connected)
                    {
                        // Blocks the calling thread, checking every 500 ms, until the stream
                        // leaves the Connected state.
                        Thread.Sleep(500);
                    }
                }

                // Always detaches the handler and nulls the stream, whether or not it was
                // connected.
                this.CleanSocketStream();
            }

            // Applies only to a process this vendor started; a process given through startup
            // options keeps running.
            if (this.consoleProcess != null)
            {
                this.consoleProcess.Kill();
                this.consoleProcess.Close();
                this.consoleProcess.Dispose();
                this.consoleProcess = null;
            }

            // Removes pending request entries; any response that arrives afterwards finds no entry
            // and is ignored.
            this.pnlCalculationResults.Clear();
            this.getUserTradesResults.Clear();
            this.getOrdersHistoryResults.Clear();
            this.getHistoryResults.Clear();

            Core.Instance.Loggers.Log($"Console vendor disconnect finish", LoggingLevel.Warning);
        }

        /// <inheritdoc />
        public override PingResult Ping()
        {
            //Check process status
            if (this.consoleProcess is { HasExited: true })
            {
                // The property pattern is false when consoleProcess is null, so with an external
                // process only the socket checks below decide.
                return PingResult.Disconnected();
            }

            if (this.consoleSocketStream is null)
            {
                return PingResult.Disconnected();
            }

            //Check socket status
            if (this.consoleSocketStream.State == StreamState.Disconnected)
            {
                return PingResult.Disconnected();
            }

            // Only when the process and socket checks pass does the base class decide the result.
            return base.Ping();
        }

        /// <inheritdoc />
        public override void SendCustomRequest(RequestParameters parameters)
        {
            // The base class always sees the request; only the two history player request types
            // are also forwarded to the backtesting process.
            base.SendCustomRequest(parameters);

            if (parameters is SetHistoryPlayerSpeedRequest setHistoryPlayerSpeed)
            {
                var backtestingMessage = new BacktestingRequestSetBackTestingSpeed
                {
                    BackTestingSpeed = setHistoryPlayerSpeed.HistoryPlayerSpeed,
                    Delay = setHistoryPlayerSpeed.Delay,
                };
                this.SendMessage(backtestingMessage);
            }
            else if (parameters is HistoryPlayerStepRequest)
            {
                // A step request carries no data, so an empty message is sent.
                var backtestingMessage = new BacktestingRequestHistoryPlayerStep();
                this.SendMessage(backtestingMessage);
            }
        }

        /// <inheritdoc />
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // Returns a single rule, "Allow trading", set to false.
            return new List<MessageRule>
            {
                new()
                {
                    Name = "Allow trading",
                    Value = false
                },
            };
        }

        /// <inheritdoc />
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // The base subscription is recorded first, then the same symbol id and subscribe type
            // are sent to the process.
            base.SubscribeSymbol(parameters);

            //Send subscribe symbol command
            var subscribe = new BacktestingRequestSubscribeSymbol
            {
                SymbolId = parameters.SymbolId,
                SubscribeType = parameters.SubscribeType
            };
            this.SendMessage(subscribe);
        }

        /// <inheritdoc />
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Mirrors SubscribeSymbol with an unsubscribe message carrying the same fields.
            base.UnSubscribeSymbol(parameters);

            //Send unsubscribe symbol command
            var unsubscribe = new BacktestingRequestUnSubscribeSymbol
            {
                SymbolId = parameters.SymbolId,
                SubscribeType = parameters.SubscribeType
            };
            this.SendMessage(unsubscribe);
        }

        /// <inheritdoc />
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            // With the local cache off, every history request goes to LoadHistory and from there
            // to the backtesting process.
            return new HistoryMetadata()
            {
                UseHistoryLocalCache = false
            };
        }

        /// <inheritdoc />
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // Only tick aggregations are requested; any other aggregation returns null without
            // sending anything.
            if (requestParameters.Aggregation is not HistoryAggregationTick)
                return null;

            // The GUID ties the response to this call; the receive handler looks up the pending
            // task by it.
            var requestId = Guid.NewGuid().ToString();
            var task = new TaskCompletionSource<BacktestingResponseGetHistory>();
            // On cancellation this sends a cancel message for the id, cancels the task so the
            // blocked Result below throws an AggregateException, and removes the pending entry.
            requestParameters.CancellationToken.Register(() =>
            {
                this.SendMessage(new BacktestingRequestCancel()
                {
                    RequestId = requestId
                });
                task.TrySetCanceled();
                this.getHistoryResults.TryRemove(key: requestId, out _);
            });

            // Stored before the request is sent, so a fast response still finds its task.
            this.getHistoryResults[requestId] = task;
            this.SendMessage(new BacktestingRequestHistory()
            {
                RequestId = requestId,
                SymbolId = requestParameters.SymbolId,
                HistoryType = ((HistoryAggregationTick)requestParameters.Aggregation).HistoryType,
                FromTime = requestParameters.FromTime,
                ToTime = requestParameters.ToTime,
            });

            // Result blocks the calling thread until the receive handler sets the response or the
            // token cancels the task.
            var result = task.Task.Result.History;
            if (result is null)
                return null;

            // Each returned item is cast to IHistoryItem; an item of another type makes Cast throw
            // InvalidCastException.
            return result.Cast<IHistoryItem>().ToList();
        }

        /// <inheritdoc />
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            // Both flags off, so trade history is not stored locally.
            return new TradesHistoryMetadata()
            {
                AllowLocalStorage = false,
                LoadTradesFromCurrentTradingDate = false,
            };
        }

        /// <inheritdoc />
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            // Collects trades from every interval; when cancelled it returns what has been
            // gathered so far.
            var trades = new List<MessageTrade>();

            // The range is split by a one-day span, and one request is sent per resulting
            // interval, one after another.
            var intervals = new Interval<DateTime>(parameters.From, parameters.To).Split(TimeSpan.FromDays(1)).ToArray();
            for (var i = 0; i < intervals.Length; i++)
            {
                if (parameters.CancellationToken.IsCancellationRequested)
                {
                    return trades;
                }

                // Reports the fraction of intervals already done before each request; with 4
                // intervals it reports 0, 0.25, 0.5 and 0.75, and this loop never reports 1.
                parameters.Progress?.Report(i * 1f / intervals.Length);

                var interval = intervals[i];

                // Each interval gets its own request id, task and cancellation registration.
                var requestId = Guid.NewGuid().ToString();
                var task = new TaskCompletionSource<BacktestingResponseGetUserTrades>();
                parameters.CancellationToken.Register(() =>
                {
                    this.SendMessage(new BacktestingRequestCancel()
                    {
                        RequestId = requestId
                    });
                    task.TrySetCanceled();
                    this.getUserTradesResults.TryRemove(key: requestId, out _);
                });

                this.getUserTradesResults[requestId] = task;
                this.SendMessage(new BacktestingRequestUserTrades()
                {
                    RequestId = requestId,
                    From = interval.From,
                    To = interval.To,
                });

                // Blocks until this interval's response arrives; a cancellation before that makes
                // Result throw instead of returning.
                var result = task.Task.Result.History;
                // Checked again because the token may fire after this interval's result was
                // already set; the partial list is then returned.
                if (parameters.CancellationToken.IsCancellationRequested)
                {
                    return trades;
                }

                // An interval whose response has null History adds nothing.
                if (result is not null)
                    trades.AddRange(result);
            }

            return trades;
        }

        /// <inheritdoc/>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var requestId = Guid.NewGuid().ToString();
            var task = new TaskCompletionSource<BacktestingResponseGetOrdersHistory>();
            parameters.CancellationToken.Register(() =>
            {
                this.SendMessage(new BacktestingRequestCancel()
                {
                    RequestId = requestId
                });
                task.TrySetCanceled();
                this.getOrdersHistoryResults.TryRemove(key: requestId, out _);
            });

            // Stored before the request is sent so the receive handler can find it by id.
            this.getOrdersHistoryResults[requestId] = task;

            this.SendMessage(new BacktestingRequestOrdersHistory()
            {
                RequestId = requestId,
                From = parameters.From,
                To = parameters.To,
            });

            // Returns the response's History list as is, which can be null.
            return task.Task.Result.History;
        }

        /// <inheritdoc />
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            var requestId = Guid.NewGuid().ToString();
            var task = new TaskCompletionSource<BacktestingResponseCalculatePnL>();
            // Cancellation only cancels the task, which makes the blocked Result below throw.
            parameters.CancellationToken.Register(() =>
            {
                task.TrySetCanceled();
            });
            // The entry is removed by the receive handler when a response with this id arrives.
            this.pnlCalculationResults[requestId] = task;

            var backtestingMessage = new BacktestingRequestCalculatePnL
            {
                RequestId = requestId,
                SymbolId = parameters.Symbol.Id,
                AccountId = parameters.Account.Id,
                PositionId = parameters.PositionId,
                Quantity = parameters.Quantity,
                Side = parameters.Side,
                OpenPrice = parameters.OpenPrice,
                ClosePrice = parameters.ClosePrice,
            };
            this.SendMessage(backtestingMessage);

            // The first Result waits for the response; the second is the PnL it carries.
            return task.Task.Result.Result;
        }

        #region Private Methods

        /// <summary>
        /// Pushes the parts of a backtest result as separate messages in a fixed order: sessions,
        /// exchanges, assets, symbol types, accounts, crypto accounts, asset balances, symbols, day
        /// bars, positions, open orders and delivered assets. An exception is logged and ends the
        /// method, while messages already pushed stay pushed.
        /// </summary>
        private void SendBacktestResultsAsMessages(BacktestingResultCustormMessage bactestingResult)
        {
            try
            {
                var result = bactestingResult.Result;

                // In optimization mode nothing is pushed from here.
                if (this.isOptimization)
                {
                    return;
                }

                foreach (var sessionsContainer in result.SessionsContainers)
                {
                    this.PushMessage(sessionsContainer);
                }

                foreach (var exchange in result.ExchangeMessages)
                {
                    this.PushMessage(exchange);
                }

                foreach (var asset in result.AssetsMessages)
                {
                    this.PushMessage(asset);
                }

                // One message lists the type of every symbol message, one entry per symbol
                // including repeats, and it is pushed before the symbols themselves.
                this.PushMessage(new MessageSymbolTypes()
                {
                    SymbolTypes = result.SymbolMessages.Select(x => x.SymbolType).ToList()
                });

                foreach (var account in result.AccountMessages)
                {
                    this.PushMessage(account);
                }

                foreach (var cryptoAccount in result.CryptoAccounts)
                {
                    this.PushMessage(cryptoAccount);
                }

                foreach (var assetBalances in result.AssetBalances)
                {
                    this.PushMessage(assetBalances);
                }

                foreach (var symbol in result.SymbolMessages)
                {
                    this.PushMessage(symbol);
                }

                foreach (var dayBar in result.DayBars)
                {
                    this.PushMessage(dayBar);
                }

                foreach (var position in result.PositionMessages)
                {
                    this.PushMessage(position);
                }

                foreach (var order in result.OpenOrdersMessages)
                {
                    this.PushMessage(order);
                }

                foreach (var deliveredAsset in result.OpenDeliveredAssetMessages)
                {
                    this.PushMessage(deliveredAsset);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Serializes the request, adds the length header and writes it to the socket. Every
        /// failure is logged and not rethrown, so callers cannot tell whether a request was sent.
        /// </summary>
        private void SendMessage(BacktestingRequestBase msg)
        {
            try
            {
                byte[] result;
                using (var serializationStream = new MemoryStream())
                {
                    // Serializing as the base type makes the model write the subtype information
                    // the other side needs to decode the concrete request.
                    protoSerializer.Serialize<BacktestingRequestBase>(serializationStream, msg);
                    result = serializationStream.ToArray();
                }

                // An empty result is logged as a serialization error and nothing is sent.
                if (result is null
                    || result.Length == 0)
                {
                    Core.Instance.Loggers.Log($"{msg.GetType().Name} serialization error", LoggingLevel.Error);
                    return;
                }

                // Adds the length header that packet framing needs; ClientConnection_DataReceived
                // skips the first 4 bytes of each incoming packet.
                var lenResult = ProtobufPacketSeparator.AddDataLengthToHeader(result);
                this.consoleSocketStream.SendData(lenResult);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        #endregion

        /// <summary>
        /// Detaching first means a stream that is no longer referenced cannot deliver packets to
        /// this vendor.
        /// </summary>
        private void CleanSocketStream()
        {
            this.consoleSocketStream.DataReceived -= this.ClientConnection_DataReceived;
            this.consoleSocketStream = null;
        }

        #region On Data Recived

        /// <summary>
        /// Handles each packet from the socket: pushes any standard message to the platform, then
        /// completes the pending request or start response that matches the backtesting message.
        /// Exceptions are logged and the packet is dropped.
        /// </summary>
        private void ClientConnection_DataReceived(object sender, StreamEventArgs e)
        {
            try
            {
                // Drops the first 4 bytes of the packet before deserializing; a 14-byte packet
                // leaves a 10-byte payload.
                using var stream = new MemoryStream(e.Data.Skip(4).ToArray());
                var msg = (TransportMessage)protoSerializer.Deserialize(stream, null, typeof(TransportMessage));

                if (msg is null)
                {
                    return;
                }

                // A backtest result is pushed whole in optimization mode and expanded into
                // separate messages otherwise.
                if (msg.StandartMessage is BacktestingResultCustormMessage bmsg)
                {
                    if (isOptimization)
                    {
                        this.PushMessage(bmsg);
                    }
                    else
                    {
                        SendBacktestResultsAsMessages(bmsg);
                    }
                }
                else if (msg.StandartMessage is not null)
                {
                    // Any other standard message is pushed unchanged.
                    this.PushMessage(msg.StandartMessage);
                }

                // One packet can carry a standard message and a backtesting response at the same
                // time; both are handled.
                if (msg.BacktestingCustormMessage is BacktestingResponseStartBactesting respStart)
                {
                    // Storing this ends the wait loop in Connect.
                    this.startBactestingResponce = respStart;
                }
                else if (msg.BacktestingCustormMessage is BacktestingResponseCalculatePnL resCalculatePnL)
                {
                    // A response without a request id cannot be matched and is ignored.
                    if (string.IsNullOrEmpty(resCalculatePnL.RequestId))
                    {
                        return;
                    }

                    // TryRemove lets only one response complete a given request; unknown ids, and
                    // ids already removed on cancellation, are ignored.
                    if (this.pnlCalculationResults.TryRemove(resCalculatePnL.RequestId, out var task))
                    {
                        task.SetResult(resCalculatePnL);
                    }
                }
                else if (msg.BacktestingCustormMessage is BacktestingResponseGetUserTrades resGetUserTrades)
                {
                    if (string.IsNullOrEmpty(resGetUserTrades.RequestId))
                    {
                        return;
                    }

                    // Completes the per-interval request that GetTrades is blocked on.
                    if (this.getUserTradesResults.TryRemove(resGetUserTrades.RequestId, out var task))
                    {
                        task.SetResult(resGetUserTrades);
                    }
                }
                else if (msg.BacktestingCustormMessage is BacktestingResponseGetOrdersHistory resGetOrdersHistory)
                {
                    if (string.IsNullOrEmpty(resGetOrdersHistory.RequestId))
                    {
                        return;
                    }

                    // Completes the request that GetOrdersHistory is blocked on.
                    if (this.getOrdersHistoryResults.TryRemove(resGetOrdersHistory.RequestId, out var task))
                    {
                        task.SetResult(resGetOrdersHistory);
                    }
                }
                else if (msg.BacktestingCustormMessage is BacktestingResponseGetHistory resGetHistory)
                {
                    if (string.IsNullOrEmpty(resGetHistory.RequestId))
                    {
                        return;
                    }

                    // Completes the request that LoadHistory is blocked on.
                    if (this.getHistoryResults.TryRemove(resGetHistory.RequestId, out var task))
                    {
                        task.SetResult(resGetHistory);
                    }
                }
            }
            catch (Exception ex)
            {
                // A packet that fails to deserialize or to process is logged and dropped, and the
                // handler keeps running for later packets.
                Core.Instance.Loggers.Log(ex);
            }
        }

        #endregion
    }
}
