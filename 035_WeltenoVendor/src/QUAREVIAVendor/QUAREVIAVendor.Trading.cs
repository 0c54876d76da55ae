/*
 * Turns platform trading requests into order, modify, cancel and liquidate requests for the
 * exchange, and turns the exchange's order and position status updates back into platform
 * messages. PlaceOrder and ModifyOrder register a ResponseWaiter in requestsCache under the
 * request id and in placeOrderRequestsCache under client order ids. They then send the message and
 * block for up to 30 seconds until the waiter is answered. ProcessOrderStatus keeps
 * orderClientIdsCache current, and ModifyOrder and CancelOrder depend on it to find the exchange
 * ids. It also buffers trades per symbol. ProcessPositionStatus aggregates the open lots for each
 * account and contract, then flushes the buffered trades once, after passing them through
 * TradeMessagesAddPnl.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using System.Net.WebSockets;

namespace QUAREVIAVendor
{
    using Order = Order2;
    using Metadata = Metadata2;
    using TradeRouting = TradeRouting2;
    using WebAPI = WebAPI2;
    using ContractMetadata = Metadata2.ContractMetadata;
    using Shared = Shared1;

    public sealed partial class QUAREVIAVendor : Vendor
    {
        /// <summary>
        /// Sends one order request and waits synchronously for the reply. A successful result
        /// carries the waiter's string response.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // contractsMetadataCache is keyed by ContractSymbol, as filled in ProcessOrderStatus,
            // so the platform symbol id must equal the exchange contract symbol.
            if (!contractsMetadataCache.TryGetValue(parameters.Symbol.Id, out var contractMetadata))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "No symbol found");
            }

            var request = new WebAPI.ClientMsg();
            var orderRequest = CreateOrderRequest(parameters, contractMetadata);
            request.OrderRequests.Add(orderRequest);

            var responseWaiter = new ResponseWaiter<string>(orderRequest.RequestId);

            requestsCache[responseWaiter.RequestId] = responseWaiter;

            // The client order id comes from a plain new order if there is one, otherwise from the
            // first entry of a compound order. It is the second key under which the waiter can be
            // found, alongside the request id.
            var cacheId = orderRequest.NewOrder?.Order.ClOrderId ?? orderRequest.NewCompoundOrder?.CompoundOrder.CompoundOrderEntries.FirstOrDefault()?.Order.ClOrderId;
            placeOrderRequestsCache[cacheId] = responseWaiter;

            SendMessage(request);

            var waitResult = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30), parameters.CancellationToken);

            // Both cache entries are removed before the outcome is checked, so they are dropped on
            // timeout, rejection and success alike.
            requestsCache.TryRemove(responseWaiter.RequestId, out _);
            placeOrderRequestsCache.TryRemove(cacheId, out _);

            if (!waitResult)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Time out");
            }

            // A waiter that completed without a response value is reported as a refusal rather
            // than a timeout.
            if (responseWaiter.Response == null)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Refuse");
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, responseWaiter.Response);
        }

        /// <summary>
        /// Places several orders in one call and returns success as soon as the message is sent.
        /// Unlike PlaceOrder, it does not wait for the exchange's answer.
        /// </summary>
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            switch (parameters.GroupOrderType)
            {
                case GroupOrderType.OCO:
                {
                    var request = new WebAPI.ClientMsg();
                    // Every leg is built before anything is sent, so a single unknown symbol fails
                    // the whole group and sends nothing. Each OCO leg is an independent order
                    // request inside one ClientMsg.
                    foreach (var orderParameters in parameters.OrderParameters)
                    {
                        if (!contractsMetadataCache.TryGetValue(orderParameters.Symbol.Id, out var contractMetadata))
                        {
                            return TradingOperationResult.CreateError(parameters.RequestId,  "No symbol found");
                        }
                        var orderRequest = CreateOrderRequest(orderParameters, contractMetadata);
                        request.OrderRequests.Add(orderRequest);
                    }
                    SendMessage(request);
                    return TradingOperationResult.CreateSuccess(parameters.RequestId);
                }
                case GroupOrderType.SingleCancelsAll:
                {
                    // All legs go into one compound order with type 2 and a fresh random
                    // ClCompoundId, and the whole group is sent as a single order request.
                    var order = new Order.CompoundOrder
                    {
                        ClCompoundId = Guid.NewGuid().ToString(),
                        type = 2
                    };

                    foreach (var orderParameters in parameters.OrderParameters)
                    {
                        if (!contractsMetadataCache.TryGetValue(orderParameters.Symbol.Id, out var contractMetadata))
                        {
                            return TradingOperationResult.CreateError(parameters.RequestId,  "No symbol found");
                        }
                        // Legs with take-profit or stop-loss items are rejected, because a
                        // compound entry here holds only a bare order.
                        if (orderParameters.TakeProfitItems.Any() || orderParameters.StopLossItems.Any())
                        {
                            return TradingOperationResult.CreateError(parameters.RequestId,  "SL/TP not allowed for group orders");
                        }
                        var entryOrder = CreateOrderForOrderRequest(orderParameters, contractMetadata);
                        order.CompoundOrderEntries.Add(new Order.CompoundOrderEntry()
                        {
                            Order = entryOrder
                        });
                    }

                    // requestId is a shared counter. Interlocked.Increment keeps ids unique across
                    // concurrent calls, and the cast to uint wraps a negative counter value
                    // instead of failing.
                    var orderRequest = new Order.OrderRequest()
                    {
                        RequestId = (uint)Interlocked.Increment(ref requestId),
                        NewCompoundOrder = new Order.NewCompoundOrder()
                        {
                            CompoundOrder = order
                        }
                    };

                    var request = new WebAPI.ClientMsg();
                    request.OrderRequests.Add(orderRequest);
                    SendMessage(request);
                    return TradingOperationResult.CreateSuccess(parameters.RequestId);
                }
                default:
                    return TradingOperationResult.CreateError(parameters.RequestId,  "Not supported group type");
            }
        }
        
        /// <summary>
        /// Changes an existing order in place when its brackets are unchanged, and otherwise
        /// replaces the order with a cancel followed by a new placement.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            if (!contractsMetadataCache.TryGetValue(parameters.Symbol.Id, out var contractMetadata))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "No symbol found");
            }

            // The platform order id is the exchange ChainOrderId, because ProcessOrderStatus
            // stores entries under that key. Orders that were already closed by a live update are
            // no longer here.
            if (!orderClientIdsCache.TryGetValue(parameters.OrderId, out var orderIds))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Client order id was not found");
            }

            // An in-place modify cannot change brackets. More than one take-profit or stop-loss
            // item, or a bracket hash that differs from the one stored at the last open update,
            // therefore sends the request down the cancel and re-place path.
            if (parameters.TakeProfitItems.Count > 1 || parameters.StopLossItems.Count > 1
                || orderIds.BracketsHash != GetSLTPHash(parameters.TakeProfitItems, parameters.StopLossItems))
            {
                if (!string.IsNullOrEmpty(parameters.GroupId))
                {
                    return TradingOperationResult.CreateError(parameters.RequestId, "SL/TP not allowed for group orders");
                }
                // CancelOrder only sends its message and its result is ignored here. The new order
                // is placed immediately afterwards, without waiting for the cancel to be
                // confirmed.
                CancelOrder(new CancelOrderRequestParameters()
                {
                    OrderId = parameters.OrderId
                });
                return PlaceOrder(new PlaceOrderRequestParameters(parameters));
            }
            // Each modify gets a new ClOrderId and names the currently known one as OrigClOrderId,
            // which chains the client ids from one modify to the next. int.Parse throws if the
            // account id is not numeric.
            var order = new Order.ModifyOrder
            {
                OrderId = orderIds.OrderId,
                OrigClOrderId = orderIds.ClientOrderId,
                ClOrderId = Guid.NewGuid().ToString(),
                AccountId = int.Parse(parameters.Account.Id),
                Duration = GetDuration(parameters.TimeInForce),
                Qty = QUAREVIATypeConvertors.ToQUAREVIADecimal(parameters.Quantity),
                WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow,
            };
            // An expiration time is sent only for GoodTillDate and FillOrKill, and only when the
            // caller set one; otherwise the exchange default applies.
            if (parameters.TimeInForce == TimeInForce.GoodTillDate || parameters.TimeInForce == TimeInForce.FillOrKill)
            {
                if (parameters.ExpirationTime != default)
                {
                    order.GoodThruUtcTimestamp = parameters.ExpirationTime;
                }
            }
            // NaN means the price is not set. Prices are divided by CorrectPriceScale and
            // truncated toward zero by the long cast: with a scale of 0.25, 4500.25 becomes 18001,
            // and 4500.30 also becomes 18001.
            if (!double.IsNaN(parameters.Price))
            {
                order.ScaledLimitPrice = (long)((decimal)parameters.Price / (decimal)contractMetadata.CorrectPriceScale);
            }

            if (!double.IsNaN(parameters.TriggerPrice))
            {
                order.ScaledStopPrice = (long) ((decimal)parameters.TriggerPrice / (decimal)contractMetadata.CorrectPriceScale);
            }

            SetAdditionalParamertsToRequest(order, parameters.AdditionalParameters);

            var request = new Order.OrderRequest()
            {
                RequestId = (uint)Interlocked.Increment(ref requestId),
                ModifyOrder = order
            };

            var msg = new WebAPI.ClientMsg();
            msg.OrderRequests.Add(request);

            var responseWaiter = new ResponseWaiter<string>(request.RequestId);

            requestsCache[responseWaiter.RequestId] = responseWaiter;

            // The waiter is reachable through both the new and the original client order id, so a
            // status carrying either id can answer it.
            placeOrderRequestsCache[request.ModifyOrder.ClOrderId] = responseWaiter;
            placeOrderRequestsCache[orderIds.ClientOrderId] = responseWaiter;

            SendMessage(msg);

            var waitResult = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30), parameters.CancellationToken);

            requestsCache.TryRemove(responseWaiter.RequestId, out _);
            placeOrderRequestsCache.TryRemove(request.ModifyOrder.ClOrderId, out _);
            placeOrderRequestsCache.TryRemove(orderIds.ClientOrderId, out _);

            if (!waitResult)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Time out");
            }

            if (responseWaiter.Response == null)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Refuse");
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, responseWaiter.Response);
        }

        /// <summary>
        /// Fire-and-forget: success only means the cancel message was sent. The exchange ids and
        /// account come from the last open update stored for this order.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            if (!orderClientIdsCache.TryGetValue(parameters.OrderId, out var orderIds))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Client order id was not found");
            }

            var request = new WebAPI.ClientMsg();
            request.OrderRequests.Add(new Order.OrderRequest()
            {
                RequestId = (uint)Interlocked.Increment(ref requestId),
                CancelOrder = new Order.CancelOrder()
                {
                    OrderId = orderIds.OrderId,
                    AccountId = orderIds.AccountId,
                    ClOrderId = Guid.NewGuid().ToString(),
                    OrigClOrderId = orderIds.ClientOrderId,
                    WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow,
                }
            });
            SendMessage(request);
            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }

        /// <summary>
        /// Uses a liquidate-all request filtered to one account and contract. The request carries
        /// no quantity, so whatever the exchange holds for that pair is liquidated.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            if (!contractsMetadataCache.TryGetValue(parameters.Position.Symbol.Id, out var contractMetadata))
            {
                return TradingOperationResult.CreateError(parameters.RequestId,  "No symbol found");
            }
            var order = new Order.LiquidateAll()
            {
                WhenUtcTimestamp = Core.Instance.TimeUtils.DateTimeUtcNow
            };
            order.AccountPositionFilters.Add(new Order.AccountPositionFilter()
            {
                AccountId = int.Parse(parameters.Position.Account.Id),
                ContractId = contractMetadata.ContractId,
            });
            var request = new WebAPI.ClientMsg();
            request.OrderRequests.Add(new Order.OrderRequest()
            {
                RequestId = (uint)Interlocked.Increment(ref requestId),
                LiquidateAll = order
            });
            SendMessage(request);
            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }

        /// <summary>
        /// Gross PnL is direction times price change times quantity times value per price unit. For
        /// example, a buy from 100 to 102 of 3 lots with tick cost 12.5 and tick size 0.25 gives 1
        /// × 2 × 3 × 50 = 300. Only the first variable tick entry is used, and First throws if the
        /// list is empty.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            var variableTick = parameters.Symbol.VariableTickList.First();
            var result = (parameters.Side == Side.Buy ? 1 : -1) * (parameters.ClosePrice - parameters.OpenPrice) * parameters.Quantity * (double)(variableTick.TickCost / variableTick.TickSize);

            return new PnL()
            {
                GrossPnL = new PnLItem()
                {
                    AssetID = parameters.Symbol.QuotingCurrency.Id,
                    Value = result
                }
            };
        }

        /// <summary>
        /// Handles one order status from the exchange. generateOrderHistory controls only whether
        /// the history message and the refuse deal ticket are pushed.
        /// </summary>
        private void ProcessOrderStatus(Order.OrderStatus orderStatus, bool generateOrderHistory = true)
        {
            // Metadata that arrives with the status is cached under both keys before the lookup,
            // so a status for a contract that was not seen before can still be resolved.
            foreach (var metadata in orderStatus.ContractMetadatas)
            {
                contractsMetadataCache[metadata.ContractSymbol] = metadata;
                contractsMetadataCacheByContractId[metadata.ContractId] = metadata;
            }

            if (!contractsMetadataCacheByContractId.TryGetValue(orderStatus.Order.ContractId, out var contractMetadata))
            {
                return;
            }

            var sourceOrderStatus = (Shared.OrderStatus.Status)orderStatus.Status;

            // For compound type 1, child entries that are Suspended or InModify are not reported
            // on their own. They are stored in bracketsCache under the chain id of the first
            // entry, which is treated as the main order.
            if (orderStatus.CompoundOrderStructure != null && orderStatus.CompoundOrderStructure.Type == 1)
            {
                if (sourceOrderStatus == Shared.OrderStatus.Status.Suspended || sourceOrderStatus == Shared.OrderStatus.Status.InModify)
                {
                    var mainOrderId = orderStatus.CompoundOrderStructure.CompoundOrderEntries[0].ChainOrderId;
                    if (mainOrderId != orderStatus.ChainOrderId)
                    {
                        if (!bracketsCache.TryGetValue(mainOrderId, out var bracketCacheItem))
                        {
                            bracketCacheItem = new BracketsCacheItem() 
                            { 
                            }; 
                            bracketsCache[mainOrderId] = bracketCacheItem;
                        }
                        bracketCacheItem.Brackets[orderStatus.ChainOrderId] = orderStatus;
                        // If the main order is already Filled or Cancelled, the bracket group is
                        // discarded. Otherwise the stored main order status is processed again so
                        // it is reported alongside the new child.
                        if (bracketCacheItem.MainOrder != null)
                        {
                            if (bracketCacheItem.MainOrder.Status == (uint)Shared.OrderStatus.Status.Filled
                                || bracketCacheItem.MainOrder.Status == (uint)Shared.OrderStatus.Status.Cancelled)
                            {
                                bracketsCache.TryRemove(mainOrderId, out _);
                                return;
                            }
                            // This recursion stops after one level, because for the main order
                            // mainOrderId equals its own ChainOrderId and the bracket branch is
                            // skipped.
                            ProcessOrderStatus(bracketCacheItem.MainOrder);
                        }
                        return;
                    }
                }
            }

            var orderStatusStatus = GetOrderStatus(sourceOrderStatus);

            MessageOrderHistory? orderHistoryMessage = null;
            
            switch (orderStatusStatus)
            {
                case OrderStatus.Filled:
                case OrderStatus.Cancelled:
                case OrderStatus.Refused:
                    // Snapshot statuses describe existing state, so only live updates close the
                    // order on the platform and forget its ids. After that, ModifyOrder and
                    // CancelOrder report the id as not found.
                    if (!orderStatus.IsSnapshot)
                    {
                        PushMessage(new MessageCloseOrder()
                        {
                            OrderId = orderStatus.ChainOrderId,
                        });
                        orderClientIdsCache.TryRemove(orderStatus.ChainOrderId, out _);
                    }

                    orderHistoryMessage = new MessageOrderHistory(contractMetadata.ContractSymbol);
                    FillMessageOpenOrder(orderHistoryMessage, orderStatus, contractMetadata, orderStatusStatus, sourceOrderStatus);
                    break;

                case OrderStatus.Opened:
                case OrderStatus.PartiallyFilled:
                case OrderStatus.Inactive:
                    var message = new MessageOpenOrder(contractMetadata.ContractSymbol);
                    FillMessageOpenOrder(message, orderStatus, contractMetadata, orderStatusStatus, sourceOrderStatus);

                    // The ids are refreshed on every open-state update, so ClientOrderId follows
                    // the latest ClOrderId after each modify. The hash records the brackets that
                    // ModifyOrder compares against.
                    orderClientIdsCache[orderStatus.ChainOrderId] = new OrderIdsInfo
                    {
                        ChainOrderId = orderStatus.ChainOrderId,
                        ClientOrderId = orderStatus.Order.ClOrderId,
                        OrderId = orderStatus.OrderId,
                        AccountId = orderStatus.AccountId,
                        BracketsHash = GetSLTPHash(message.TakeProfitItems, message.StopLossItems)
                    };

                    PushMessage(message);

                    orderHistoryMessage = new MessageOrderHistory(message);
                    break;
                case OrderStatus.Unspecified:
                    break;
            }

            // A live refusal also produces a deal ticket that uses the first transaction message's
            // text, or "Unknown reason" when there is none.
            if (orderHistoryMessage != null && generateOrderHistory)
            {
                PushMessage(orderHistoryMessage);

                if (!orderStatus.IsSnapshot && orderStatusStatus == OrderStatus.Refused)
                {
                    var message = MessageDealTicket.CreateRefuseDealTicket(orderStatus.TransactionStatuses.FirstOrDefault()?.TextMessage ?? "Unknown reason");
                    PushMessage(message);
                }
            }

            // Trades from live updates are not pushed here. They are buffered per symbol under a
            // lock, because the lists are plain List instances shared with ProcessPositionStatus,
            // which flushes them.
            if (!orderStatus.IsSnapshot)
            {
                var messageTrades = GenerateTradeMessage(orderStatus);

                if (messageTrades != null && messageTrades.Any())
                {
                    lock (tradeMessagesCacheBySymbol)
                    {
                        if (!tradeMessagesCacheBySymbol.TryGetValue(contractMetadata.ContractSymbol, out var list))
                        {
                            list = new List<MessageTrade>();
                            tradeMessagesCacheBySymbol[contractMetadata.ContractSymbol] = list;
                        }
                        list.AddRange(messageTrades);
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds the net position for one account and contract from its open lots, then pushes
        /// an open or close position message and flushes the trades buffered for the symbol.
        /// </summary>
        private void ProcessPositionStatus(TradeRouting.PositionStatus positionStatus)
        {
            if (positionStatus.ContractMetadata != null)
            {
                contractsMetadataCache[positionStatus.ContractMetadata.ContractSymbol] = positionStatus.ContractMetadata;
                contractsMetadataCacheByContractId[positionStatus.ContractMetadata.ContractId] = positionStatus.ContractMetadata;
            }

            if (!contractsMetadataCacheByContractId.TryGetValue(positionStatus.ContractId, out var contractMetadata))
            {
                return;
            }

            var accountId = positionStatus.AccountId.ToString();
            var positionId = CreatePositionId(contractMetadata, accountId);
            // positionInfoCache holds, per position id, the lots keyed by their exchange Id.
            // Updates replace or remove individual lots, and the lots that are not mentioned keep
            // their last values.
            if (!positionInfoCache.TryGetValue(positionId, out var positionCache))
            {
                positionInfoCache[positionId] = positionCache = new ConcurrentDictionary<int, PositionInfo>();
            }

            foreach (var openPosition in positionStatus.OpenPositions)
            {
                // A lot with zero quantity is removed. AverageOpenPrice here holds signed price
                // times quantity, not a price, so the lots can be summed below.
                var qty = QUAREVIATypeConvertors.ToDouble(openPosition.Qty);
                if (qty > 0)
                {
                    var multiplier = openPosition.IsShort ? -1 : 1;
                    positionCache[openPosition.Id] = new PositionInfo()
                    {
                        AverageOpenPrice = multiplier * openPosition.PriceCorrect * qty,
                        Quantity = multiplier * qty
                    };
                }
                else
                {
                    positionCache.TryRemove(openPosition.Id, out _);
                }
            }

            // The net price is signed notional divided by net quantity. For long 2 at 100 plus
            // long 1 at 103, that is (200 + 103) / 3 = 101.
            var totalQuantity = 0d;
            var averageOpenPrice = 0d;

            foreach (var positionInfo in positionCache.Values)
            {
                totalQuantity += positionInfo.Quantity;
                averageOpenPrice += positionInfo.AverageOpenPrice;
            }

            // A flat result closes the position only on live updates, and then the lot cache for
            // it is dropped. A flat snapshot pushes nothing.
            if (totalQuantity != 0)
            {
                var message = new MessageOpenPosition(contractMetadata.ContractSymbol)
                {
                    AccountId = accountId,
                    PositionId = positionId,
                    Side = totalQuantity < 0 ? Side.Sell : Side.Buy,
                    Quantity = Math.Abs(totalQuantity),
                    OpenPrice = averageOpenPrice / totalQuantity
                };

                PushMessage(message);
            }
            else if (!positionStatus.IsSnapshot)
            {
                PushMessage(new MessageClosePosition()
                {
                    PositionId = positionId
                });
                positionInfoCache.TryRemove(positionId, out _);
            }

            if (!positionStatus.IsSnapshot)
            {
                List<MessageTrade> messageTrades = null;
                // The buffer is taken out under the lock, so each batch of trades is flushed by
                // exactly one position update.
                lock (tradeMessagesCacheBySymbol)
                {
                    if (tradeMessagesCacheBySymbol.TryGetValue(contractMetadata.ContractSymbol, out messageTrades))
                    {
                        tradeMessagesCacheBySymbol.Remove(contractMetadata.ContractSymbol);
                    }
                }

                if (messageTrades != null)
                {
                    TradeMessagesAddPnl(positionStatus, messageTrades, contractMetadata);
                    foreach (var messageTrade in messageTrades)
                    {
                        // Real trades are pushed by QUAREVIA vendor here in duplicate with Position trade. It is a reason to drop duplicates
                        // on storage side (or here - now drop here).
                        string key = messageTrade.SymbolId + messageTrade.TradeId;
                        // tradesSentToClient keeps every key that has been sent, so a trade that
                        // is repeated by a later position update is not pushed a second time.
                        if (!tradesSentToClient.ContainsKey(key))
                        {
                            PushMessage(messageTrade);
                            tradesSentToClient[key] = true;
                        }
                    }
                }
            }
        }
    }
}
