namespace TradingPlatform.PresentationLayer.Plugins
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Extends the <see cref="Core"/> by the additional public API methods.
    /// </summary>
    public static class CoreExtensions
    {
        /// <summary>
        /// Gets a list of orders and local orders in the core.
        /// </summary>
        /// <param name="core">An instance of the core to retrieve orders from.</param>
        /// <returns>
        /// A list of orders and placing orders in the core. 
        /// </returns>
        public static IEnumerable<IOrder> GetOrdersAndLocalOrders(this Core core)
        {
            // ToList takes a snapshot, so later changes to the core's order collections do not
            // show up in what the caller enumerates.
            return core.Orders.OfType<IOrder>().Concat(core.LocalOrders).ToList();
        }
        
        /// <summary>
        /// Retrieves a sorted array of symbols for rollover based on the specified price symbol and request parameters.
        /// </summary>
        /// <param name="core">An instance of the core to retrieve symbols from.</param>
        /// <param name="symbol">The symbol by which to filter and sort the resulting symbols.</param>
        /// <param name="cancellationToken">The cancellation token that can be used to cancel the operation before its completion.</param>
        /// <returns>
        /// An array of symbols that are eligible for rollover, sorted by expiration date.
        /// If the symbol is null, returns an empty array.
        /// </returns>
        /// <remarks>
        /// Only individual and continuous future contracts are taken into account.
        /// </remarks>
        public static IEnumerable<Symbol> GetSymbolsForRollover(this Core core, Symbol symbol, CancellationToken cancellationToken = default)
        {
            // A null symbol gives an empty array rather than a query with missing connection and
            // exchange ids.
            if (symbol == null)
            {
                return Array.Empty<Symbol>();
            }

            var parameters = new GetFutureContractsRequestParameters
            {
                ConnectionId = symbol.ConnectionId, // required parameter
                ExchangeId = symbol.ExchangeId, // required parameter
                UnderlierId = symbol.UnderlierId,
                Root = symbol.Root
            };
            parameters.CancellationToken = cancellationToken;
            // This uses Core.Instance rather than the core passed in, so the extension's receiver
            // does not pick which core is queried.
            var symbols = Core.Instance.GetFutureContracts(parameters);

            // A null response from GetFutureContracts is returned as null rather than as an empty
            // array, so callers must handle both.
            return symbols?
                .Where(symbol => symbol.FutureContractType is FutureContractType.Individual or FutureContractType.Continuous)
                .OrderBy(symbol => symbol.ExpirationDate)
                .ToArray();
        }

        /// <summary>
        /// Attempts to place an order based on the provided parameters and 
        /// returns an object representing the outcome, along with the placed order.
        /// </summary>
        /// <param name="core">An instance of the core to retrieve orders from.</param>
        /// <param name="requestParameters">Parameters required to create the order, for example, <see cref="TradingPlatform.BusinessLayer.MarketOrderRequestParameters"/></param>
        /// <param name="timeout">The timeout duration for the request. The request will 
        /// be terminated if it doesn't complete within this timeframe.</param>
        /// <param name="order">When this method returns, contains the placed order, if the result status is Success and TradingOperationResult success. 
        /// If the operation fails or the order cannot be found, this parameter will be null. This parameter is passed uninitialized.</param>
        /// <returns>
        /// A <see cref="TradingPlatform.BusinessLayer.TradingOperationResult"/> representing the outcome of the order placement request, with the 
        /// result status and any error message detailed within. If the status is not Success, the error message will provide more details; otherwise, 
        /// the message will be empty.
        /// </returns>
        /// <remarks>
        /// This method works well with replay based connections. For real time connections, please use <see cref="Core.PlaceOrder"/> and 
        /// <see cref="Core.OrdersHistoryAdded"/> events
        /// </remarks>
        public static TradingOperationResult TryPlaceOrderSynchronously(this Core core, PlaceOrderRequestParameters requestParameters, TimeSpan timeout, out IOrder order)
        {
            return core.ExecuteWithSynchronization(core.PlaceOrder, requestParameters, timeout, out order);
        }

        /// <summary>
        /// Attempts to modify an existing order based on the provided parameters, returning an object 
        /// that represents the outcome, along with the modified order.
        /// </summary>
        /// <param name="core">An instance of the core to retrieve orders from.</param>
        /// <param name="requestParameters">Parameters required to modify the order. For example <see cref="TradingPlatform.BusinessLayer.StopOrderRequestParameters"/></param>
        /// <param name="timeout">The duration the current thread can wait for the operation notification.</param>
        /// <param name="order">When this method returns, contains the modified order, if the status and success of the 
        /// <see cref="TradingOperationResult"/> are Success. If the operation or the modification fails, this parameter will be null. 
        /// This parameter is passed uninitialized.</param>
        /// <returns>A <see cref="TradingPlatform.BusinessLayer.TradingOperationResult"/> object that represents the outcome of the request. 
        /// The status indicates either success or failure of the request, and the message property will contain details of any encountered errors. 
        /// If the status is Success, the message returned will be empty.</returns>
        /// <remarks>
        /// This method works well with replay based connections. For real time connections, please use <see cref="Core.ModifyOrder"/> and 
        /// <see cref="Core.OrdersHistoryAdded"/> events
        /// </remarks>
        public static TradingOperationResult TryModifyOrderSynchronously(this Core core, ModifyOrderRequestParameters requestParameters, TimeSpan timeout, out IOrder order)
        {
            return core.ExecuteWithSynchronization(core.ModifyOrder, requestParameters, timeout, out order);
        }

        /// <summary>
        /// Attempts to cancel an existing order based on the provided parameters, returning an object that represents 
        /// the outcome.
        /// </summary>
        /// <param name="core">An instance of the core to retrieve orders from.</param>
        /// <param name="requestParameters">Parameters required to cancel the order.</param>
        /// <param name="timeout">The duration the current thread can wait for the operation notification.</param>
        /// <returns>A <see cref="TradingPlatform.BusinessLayer.TradingOperationResult"/> object that represents the outcome of the 
        /// request. If the status is Success, the message property will be empty; otherwise, it will contain an error message.</returns>
        /// <remarks>
        /// This method works well with any broker connections, both real time and replay.
        /// </remarks>
        public static TradingOperationResult TryCancelOrderSynchronously(this Core core, CancelOrderRequestParameters requestParameters, TimeSpan timeout)
        {
            using ManualResetEventSlim orderCanceledEvent = new ManualResetEventSlim();
            using CancellationTokenSource cts = new CancellationTokenSource(timeout);
            
            // This runs on the thread that raises the event. It only signals and never throws back
            // into the core, so one failing handler cannot break event delivery.
            void OrdersHistoryAdded(OrderHistory history)
            {
                try
                {
                    if (history.Id == requestParameters.OrderId && history.Status == OrderStatus.Cancelled)
                    {
                        orderCanceledEvent.Set();
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
                }
            }

            try
            {
                // Subscribing before CancelOrder is sent means a Cancelled history that arrives
                // before the call returns is still caught.
                core.OrdersHistoryAdded += OrdersHistoryAdded;
                
                var result = core.CancelOrder(requestParameters);
                if (result.Status != TradingOperationResultStatus.Success)
                {
                    return result;
                }

                // Waits for the first of three things: confirmation, the timeout or the caller's
                // token. The result is the same in every case, so a Success here does not prove
                // the cancellation was confirmed.
                WaitHandle.WaitAny(new[] { orderCanceledEvent.WaitHandle, cts.Token.WaitHandle, requestParameters.CancellationToken.WaitHandle });

                return result;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
                return TradingOperationResult.CreateError(requestParameters.RequestId, ex.GetFullMessageRecursive());
            }
            finally
            {
                // Unsubscribing in finally keeps the closure from leaking, including on early
                // returns and exceptions.
                core.OrdersHistoryAdded -= OrdersHistoryAdded;
            }
        }

        /// <summary>
        /// Attempts to close an existing position based on the provided parameters, returning an object that represents 
        /// the outcome.
        /// </summary>
        /// <param name="core">An instance of the core to retrieve positions from.</param>
        /// <param name="requestParameters">Parameters required to close the position.</param>
        /// <param name="timeout">The duration the current thread can wait for the operation notification.</param>
        /// <returns>A <see cref="TradingPlatform.BusinessLayer.TradingOperationResult"/> object that represents the outcome of the 
        /// request. If the status is Success, the message property will be empty; otherwise, it will contain an error message.</returns>
        /// <remarks>
        /// This method works well with any broker connections, both real time and replay.
        /// </remarks>
        public static TradingOperationResult TryClosePositionSynchronously(this Core core, ClosePositionRequestParameters requestParameters, TimeSpan timeout)
        {
            using ManualResetEventSlim positionRemovedEvent = new ManualResetEventSlim();
            using CancellationTokenSource cts = new CancellationTokenSource(timeout);
            
            void PositionRemoved(Position position)
            {
                try
                {
                    // Positions are matched by UniqueId alone, so any removal of that position
                    // counts, whatever caused it.
                    if (position.UniqueId == requestParameters.Position.UniqueId)
                    {
                        positionRemovedEvent.Set();
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
                }
            }

            try
            {
                // Subscribing before ClosePosition is sent catches a removal that fires before the
                // call returns.
                core.PositionRemoved += PositionRemoved;
                
                var result = core.ClosePosition(requestParameters);
                if (result.Status != TradingOperationResultStatus.Success)
                {
                    return result;
                }

                // Timeout, caller cancellation and confirmation all end the wait alike, and the
                // original result is returned either way.
                WaitHandle.WaitAny(new[] { positionRemovedEvent.WaitHandle, cts.Token.WaitHandle, requestParameters.CancellationToken.WaitHandle });

                return result;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
                return TradingOperationResult.CreateError(requestParameters.RequestId, ex.GetFullMessageRecursive());
            }
            finally
            {
                core.PositionRemoved -= PositionRemoved;
            }
        }

        /// <summary>
        /// Sends a place or modify request and then waits for the order history that belongs to it.
        /// Histories can arrive before the request returns, so early ones are buffered and matched
        /// afterwards under syncObj.
        /// </summary>
        private static TradingOperationResult ExecuteWithSynchronization<T>(this Core core, Func<T, TradingOperationResult> action, T requestParameters, TimeSpan timeout, out IOrder order) 
            where T : OrderRequestParameters
        {
            order = null;
            string orderId = null;
            TradingOperationResult result = null;

            using ManualResetEventSlim ordersHistoryEvent = new ManualResetEventSlim();
            using CancellationTokenSource cts = new CancellationTokenSource(timeout);

            // syncObj guards result, orderHistories and orderId between the event thread and the
            // calling thread.
            object syncObj = new object();
            var orderHistories = new List<OrderHistory>();

            void OrderHistoryAdded(OrderHistory history)
            {
                try
                {
                    // Once a match is found, later histories are ignored, so orderId is set by the
                    // first match only.
                    if (ordersHistoryEvent.IsSet)
                    {
                        Log<T>($"New history came:{history} The {nameof(OrderHistoryAdded)} is already completed.");
                        return;
                    }

                    lock (syncObj)
                    {
                        // The request has not returned yet, so there is no id to match against.
                        // The history is buffered and checked after the result is published.
                        if (result == null) // we haven't got result yet
                        {
                            Log<T>($"New history came:{history} result==null");
                            orderHistories.Add(history);
                            return;
                        }

                        // Without an order id in the result, the order is recognised by its
                        // attributes through IsSameOrder.
                        if (string.IsNullOrEmpty(result.OrderId))
                        {
                            Log<T>($"New history came:{history} result.OrderId is empty");
                            if (!IsSameOrder(history))
                            {
                                return;
                            }

                            Log<T>($"New history came:{history} This order looks like ours");
                        }
                        else
                        {
                            Log<T>($"New history came:{history} result.OrderId:{result.OrderId}");
                            if (result.OrderId != history.Id)
                            {
                                return;
                            }
                        }

                        Log<T>($"New history came:{history} Order found, OrderId:{history.Id}");

                        orderId = history.Id;
                        ordersHistoryEvent.Set();
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
                }
            }

            try
            {
                core.OrdersHistoryAdded += OrderHistoryAdded;

                Log<T>($"ExecuteWithSynchronization begin: {requestParameters}");
                var operationResult = action(requestParameters);
                Log<T>($"ExecuteWithSynchronization end:{operationResult}");

                if (operationResult.Status != TradingOperationResultStatus.Success)
                {
                    return operationResult;
                }

                // The result is published and the buffer is scanned in one lock. A history that
                // arrives in between is therefore either buffered and scanned here, or handled by
                // the handler with result already set.
                lock (syncObj)
                {
                    result = operationResult;

                    if (string.IsNullOrEmpty(result.OrderId))
                    {
                        // Only the first buffered history that matches is used. Two identical
                        // requests in flight could match each other's order.
                        var orderHistory = orderHistories.FirstOrDefault(IsSameOrder);
                        if (orderHistory != null)
                        {
                            Log<T>($"Looking for ourselves done fast. Order found:{orderHistory.Id} OrderHistories {orderHistories.Count}");
                            
                            orderId = orderHistory.Id;
                            ordersHistoryEvent.Set();
                        }
                    }
                    else if (orderHistories.Any(order => result.OrderId == order.Id))
                    {
                        Log<T>($"result.OrderId!=null done fast.OrderId:{result.OrderId} OrderHistories {orderHistories.Count}");

                        orderId = result.OrderId;
                        ordersHistoryEvent.Set();
                    }
                }

                // Stops at the first of three: a history match, the timeout or the caller's token.
                // After a timeout orderId stays null and the Success result is returned with order
                // left null.
                WaitHandle.WaitAny(new[] { ordersHistoryEvent.WaitHandle, cts.Token.WaitHandle, requestParameters.CancellationToken.WaitHandle });

                Log<T>($"ExecuteWithSynchronization exit type:{requestParameters.OrderType} with orderId:{orderId}");

                // Stop-behaviour orders, a missing order type and an unmatched id return the raw
                // result without looking up the order, so order stays null.
                if (requestParameters.OrderType == null || requestParameters.OrderType.Behavior == OrderTypeBehavior.Stop || string.IsNullOrEmpty(orderId))
                {
                    return result;
                }

                order = core.GetOrderById(orderId, requestParameters.ConnectionId);
                Log<T>($"ExecuteWithSynchronization order found {order}");

                // A matched id that cannot be found in the core turns the Success into an error.
                return order == null
                    ? TradingOperationResult.CreateError(requestParameters.RequestId, "Order not found by order->id:" + orderId)
                    : result;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, level: LoggingLevel.Error);
                return TradingOperationResult.CreateError(requestParameters.RequestId, ex.GetFullMessageRecursive());
            }
            finally
            {
                core.OrdersHistoryAdded -= OrderHistoryAdded;
            }

            bool IsSameOrder(IOrder lookingForOrder)
            {
                // Quantity is treated as equal only when the difference is below double.Epsilon,
                // which in practice means an exact match. Symbols are compared with IsSameAs
                // rather than by reference.
                return  requestParameters.Side == lookingForOrder.Side 
                        && Math.Abs(requestParameters.Quantity - lookingForOrder.TotalQuantity) < double.Epsilon  
                        && Equals(requestParameters.Account, lookingForOrder.Account) 
                        && Equals(requestParameters.OrderType, lookingForOrder.OrderType)  
                        && requestParameters.Symbol.IsSameAs(lookingForOrder.Symbol);
            }
        }

        /// <summary>
        /// The body is empty, so every Log call in this class produces nothing. The interpolated
        /// strings are still built at each call site.
        /// </summary>
        internal static void Log<T>(string text) where T : OrderRequestParameters
        {
        }
    }
}
