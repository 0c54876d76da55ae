/*
 * Singleton that sends screener operand and scan requests as custom requests and completes them
 * when matching custom messages arrive. Each request gets a ResponseWaiter kept in a dictionary
 * guarded by the key lock: operand waiters are keyed by connection id and scan waiters by request
 * id. The requesting task blocks in WaitForResponse while CustomMessageHandler fills in Response
 * and sets isFinish. Operand lists are cached per connection after a finished response, and scan
 * results are not cached. The constructor subscribes the handler, and Dispose unsubscribes it.
 */
using ScreenerDataModelsLibrary;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;
using ScreenerPanel.Enums;
using ScreenerPanel.Models;
using ScreenerPanel.Serializer;
using ScreenerPanel.Serializer.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel
{
    internal sealed class ScreenerManager : IDisposable
    {
        /// <summary>
        /// Only finished operand responses are stored here, and a stored list is then returned for
        /// that connection on every later load, with no expiry in this class.
        /// </summary>
        public Dictionary<string, IList<IExpressionOperand>> OperandsCache { get; private set; }

        internal ScreenerContainersCache ContainersCache { get; private set; }

        /// <summary>
        /// Holds at most one pending operand waiter per connection, and concurrent loads for that
        /// connection share it.
        /// </summary>
        private readonly Dictionary<string, ResponseWaiter<IList<IExpressionOperand>>> getOperandWaitersCache;

        /// <summary>
        /// Keyed by request id because several scans on one connection can be pending at once.
        /// </summary>
        private readonly Dictionary<long, ResponseWaiter<RunScanResponce>> getScanWaitersCache;

        private readonly object key;

        private static ScreenerManager instance;

        public static ScreenerManager Instance
        {
            get
            {
                if (instance is null)
                    instance = new ScreenerManager();

                return instance;
            }
        }

        private ScreenerManager()
        {
            this.key = new object();
            this.getOperandWaitersCache = new Dictionary<string, ResponseWaiter<IList<IExpressionOperand>>>();
            this.getScanWaitersCache = new Dictionary<long, ResponseWaiter<RunScanResponce>>();
            this.OperandsCache = new Dictionary<string, IList<IExpressionOperand>>();
            this.ContainersCache = new ScreenerContainersCache();
            // Subscribing here makes the handler live before Instance first returns.
            this.Initialize();
        }

        public void Initialize()
        {
            // The handler is registered with the values 777 and 778, and Dispose must pass the
            // same values to remove it.
            Core.Instance.SubscribeToCustomMessages(this.CustomMessageHandler, 777, 778);
        }

        public void Dispose()
        {
            Core.Instance.UnsubscribeFromCustomMessages(this.CustomMessageHandler, 777, 778);
        }

        public async Task<IList<IExpressionOperand>> LoadOperandsAsync(string connectionId, CancellationToken token)
        {
            // The body runs as a separate task because WaitForResponse blocks for up to five
            // minutes.
            return await Task.Factory.StartNew(() =>
            {
                var result = new List<IExpressionOperand>();

                // A token that is already cancelled returns an empty list without sending any
                // request.
                if (token.IsCancellationRequested)
                    return result;

                try
                {
                    lock (this.key)
                    {
                        if (this.OperandsCache.TryGetValue(connectionId, out var cached))
                            return cached;
                    }

                    var request = new GetScreenerOperandsRequest { CancellationToken = token };

                    var responseWaiter = new ResponseWaiter<IList<IExpressionOperand>>(request.RequestId);

                    lock (this.key)
                    {
                        // The check and the insert happen under one lock, so two loads for "c1"
                        // send a single request and both wait on the first waiter.
                        if (!this.getOperandWaitersCache.ContainsKey(connectionId))
                        {
                            this.getOperandWaitersCache[connectionId] = responseWaiter;
                            Core.Instance.SendCustomRequest(connectionId, request);
                        }
                        else
                            responseWaiter = this.getOperandWaitersCache[connectionId];
                    }

                    // The wait is given a five-minute limit and the caller's token.
                    responseWaiter.WaitForResponse(TimeSpan.FromMinutes(5), token);

                    lock (this.key)
                    {
                        // The entry is removed however the wait ended, so a load after a timeout
                        // sends a fresh request.
                        this.getOperandWaitersCache.Remove(connectionId);

                        // Only a finished waiter is cached; after a timeout or cancellation
                        // control falls through to the empty list, and nothing is cached.
                        if (responseWaiter.isFinish)
                        {
                            this.OperandsCache[connectionId] = responseWaiter.Response;
                            return responseWaiter.Response;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and turned into an empty list instead of faulting the
                    // task.
                    Core.Instance.Loggers.Log(ex);
                }

                return result;

                // not started with the token: a load or scan superseded before it ran ended the panel's awaiting
                // (async void) handler with TaskCanceledException; the body answers a cancelled token itself
            });
        }

        public async Task<RunScanResponce> RunScanAsync(IExpressionContainer container, string connectionId, int resultsLimit, CancellationToken token, IProgress<string> progress)
        {
            return await Task.Factory.StartNew<RunScanResponce>(() =>
            {
                // Failure is the default answer for cancellation, an unfinished wait or an
                // exception.
                var result = new RunScanResponce() { Type = RunScanResponceType.Failure };

                if (token.IsCancellationRequested)
                    return result;

                try
                {
                    var request = new GetScreenerFilterRequest
                    {
                        CancellationToken = token,
                        Expressions = ScreenerConverter.ToMitanoAPIModels(container).ToArray(),
                        ResultsLimit = resultsLimit,
                        Progress = progress
                    };

                    var responseWaiter = new ResponseWaiter<RunScanResponce>(request.RequestId);
                    lock (this.key)
                    {
                        // The waiter is registered before the request is sent, so a reply that
                        // arrives quickly still finds it.
                        this.getScanWaitersCache[responseWaiter.RequestId] = responseWaiter;
                    }
                    Core.Instance.SendCustomRequest(connectionId, request);
                    responseWaiter.WaitForResponse(TimeSpan.FromMinutes(5), token);

                    lock (this.key)
                    {
                        // After removal, a late filtration message for this request id finds no
                        // waiter and is ignored by the handler.
                        this.getScanWaitersCache.Remove(request.RequestId);
                    }

                    if (responseWaiter.isFinish)
                        return responseWaiter.Response;

                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                return result;

                // not started with the token: a load or scan superseded before it ran ended the panel's awaiting
                // (async void) handler with TaskCanceledException; the body answers a cancelled token itself
            });
        }

        private void CustomMessageHandler(CustomMessage message)
        {
            // Operand messages are matched only by connection id, so any operands message
            // completes the pending waiter for that connection.
            if (message is ScreenerOperandsMessage operandsMessage)
            {

                //user do not wait response with such connectionId
                ResponseWaiter<IList<IExpressionOperand>> responseWaiter;
                lock (this.key)
                {
                    if (!this.getOperandWaitersCache.TryGetValue(message.ConnectionId, out responseWaiter))
                        return;
                }

                try
                {
                    // Response is assigned before isFinish is set. If conversion throws, isFinish
                    // stays false and the load waits until its limit, then returns an empty list.
                    responseWaiter.Response = ScreenerConverter.ToTerminalModels(operandsMessage.Operands, this.CreateExpressionOperand);
                    responseWaiter.isFinish = true;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, "ScreenerOperandsManager: convert operands message response");
                }


            }
            else if (message is ScreenerFiltrationMessage filtrationMessage)
            {
                //user do not wait response with such request id
                ResponseWaiter<RunScanResponce> responceWaiter;
                lock (this.key)
                {
                    if (!this.getScanWaitersCache.TryGetValue(filtrationMessage.RequestID, out responceWaiter))
                        return;
                }

                // The symbol lookups run on a separate task so this handler returns at once, and
                // the scan's wait ends when that task sets isFinish.
                Task.Factory.StartNew(() =>
                {
                    try
                    {
                        var convertedStatus = filtrationMessage.ResponceType.ToTerminal();

                        var responce = new RunScanResponce()
                        {
                            Symbols = new List<Symbol>(),
                            Type = filtrationMessage.ResponceType.ToTerminal()
                        };

                        // Symbols are loaded only on success; any other type returns an empty
                        // Symbols list carrying the converted type.
                        if (convertedStatus == RunScanResponceType.Success)
                        {
                            for (int i = 0; i < filtrationMessage.SymbolIDs.Length; i++)
                            {
                                var symbolId = filtrationMessage.SymbolIDs[i];
                                // For i = 2 with ten ids, the report reads "Loading symbol
                                // 3/10...".
                                filtrationMessage.Progress?.Report(loc._($"Loading symbol {i + 1}/{filtrationMessage.SymbolIDs.Length}..."));

                                var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters()
                                {
                                    SymbolId = symbolId
                                }, message.ConnectionId);

                                // A symbol that cannot be found is logged and skipped, so Symbols
                                // can hold fewer entries than SymbolIDs.
                                if (symbol != null)
                                    responce.Symbols.Add(symbol);
                                else
                                    Core.Instance.Loggers.Log($"Screener manager: can't get '{symbolId}' symbol");
                            }

                            // The cast needs the stored object to be a Dictionary. Any other
                            // IDictionary throws, the exception is logged below, and the waiter is
                            // left unfinished.
                            if (message is ScreenerFiltrationMessageWithOperandValues asOperandValues)
                                responce.OperandValues = new ScanResponceOperandValuesCollection()
                                {
                                    OperandNames = asOperandValues.OperandNames,
                                    OperandValuesBySymbol = (Dictionary<string, IDictionary<string, object>>)asOperandValues.OperandValuesBySymbolId
                                };
                        }

                        responceWaiter.Response = responce;

                        responceWaiter.isFinish = true;

                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex, "Screener manager: convert filtration message responce");
                    }
                });
            }
        }

        /// <summary>
        /// Factory handed to ToTerminalModels. The two symbol-collection names, matched ignoring
        /// case, become CustomSymbolsCollectionOperand with a fixed localized title and without
        /// parameters, side or description; every other name becomes an ExpressionOperand.
        /// </summary>
        private IExpressionOperand CreateExpressionOperand(string name, string title, string description, string group, TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandType operandType, TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandDataType dataType, TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.ExpressionOperandSide side, IList<SettingItem> parameters)
        {
            if (name.Equals("SymbolIdCollectionOperand", StringComparison.InvariantCultureIgnoreCase))
                return new CustomSymbolsCollectionOperand("instrumentIds")
                {
                    DataType = dataType,
                    Name = name,
                    Group = group,
                    OperandType = operandType,
                    Title = loc._("In Symbols list")
                };

            if (name.Equals("SymbolLocalIdCollectionOperand", StringComparison.InvariantCultureIgnoreCase))
                return new CustomSymbolsCollectionOperand("instrumentLocalIds")
                {
                    DataType = dataType,
                    Name = name,
                    Group = group,
                    OperandType = operandType,
                    Title = loc._("In Symbols list")
                };

            // The title is passed through loc._, while the description is kept as received.
            return new ExpressionOperand
            {
                DataType = dataType,
                Name = name,
                Group = group,
                OperandType = operandType,
                Settings = parameters,
                OperandSide = side,
                Title = loc._(title),
                Description = description
            };
        }
    }
}
