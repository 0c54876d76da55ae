/*
 * Serves trade history, order history and two report types by sending request messages over the
 * vendor connection and blocking until a reply arrives. Each request registers a ResponseWaiter in
 * requestsCache under a fresh ID from Interlocked.Increment on requestId. It sends a ClientMsg
 * carrying that ID, waits up to two minutes with the caller's cancellation token, then removes the
 * waiter and reads its Response list, which starts empty. GetTrades and GetOrdersHistory share
 * historicalOrdersLocker, so only one historical request runs at a time, and both clamp the
 * requested range to whole days spanning one to 28 days. Position data from a trade subscription
 * feeds both the P/L added to trades and the rows of the trades report, while contract metadata
 * found in replies is written into the two shared metadata caches that later lookups read.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading;
using Metadata2;
using Order2;
using Shared1;
using Strategy2;
using TradeRouting2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WebAPI2;
using OrderStatus = TradingPlatform.BusinessLayer.OrderStatus;


namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor : Vendor
    {
        /// <summary>
        /// Returns trades built from historical orders, with realized P/L added where position data
        /// matches. It returns null when the wait for the order report fails or the report list
        /// comes back empty. It returns an empty array when reports arrive but no trade falls
        /// within From..To. The position step only enriches the trades and never turns the result
        /// into null.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            // Shared with GetOrdersHistory, so concurrent history calls queue here while each one
            // may wait up to two minutes per request.
            lock (historicalOrdersLocker)
            {
                // Only the date parts are sent; the exact From and To times are applied afterwards
                // by the filter on the generated trades. Example: From at 14:00 and To at 16:00 on
                // day D both become midnight of D, and the branch below then widens start to
                // midnight of D-1.
                DateTime start = parameters.From.Date;
                DateTime finish = parameters.To.Date;
                var token = parameters.CancellationToken;

                if (start == finish)
                {
                    // Якщо start і finish в один день, to відсуваємо start на день назад
                    start = finish.AddDays(-1);
                }
                else if (start < finish.AddDays(-28)) // Якщо різниця між start і finish більша за 28 днів, то відсуваємо start щоб задовільнити цю умову
                {
                    // Example: a 40-day span keeps finish and sets start exactly 28 days before
                    // it, while a span of 28 days or less is left as it is.
                    start = finish.AddDays(-28);
                }

                // The waiter's ID doubles as the request ID sent on the wire, which is how a reply
                // is matched back through requestsCache. Response starts as an empty list rather
                // than null, which the Any check below relies on.
                ResponseWaiter<List<HistoricalOrdersReport>> waiter = new ResponseWaiter<List<HistoricalOrdersReport>>(Interlocked.Increment(ref requestId))
                {
                    Response = new List<HistoricalOrdersReport>()
                };

                // The waiter is stored before SendMessage, so it is already in requestsCache by
                // the time the request goes out.
                requestsCache[waiter.RequestId] = waiter;

                //{"Msgs":[{"InformationRequests":[{"HistoricalOrdersRequest":{"FromDate":66950400000,"ToDate":66950400000},"ID":2000000001}]}]}
                var request = new ClientMsg();
                request.InformationRequests.Add(new InformationRequest()
                {
                    Id = (uint)waiter.RequestId,
                    HistoricalOrdersRequest = new HistoricalOrdersRequest()
                    {
                        FromDate = (long)(start - baseTime).TotalMilliseconds,
                        ToDate = (long)(finish - baseTime).TotalMilliseconds
                    }
                });


                SendMessage(request);

                // Blocks for at most two minutes while still holding the lock. The waiter is
                // removed from requestsCache whatever the wait returns.
                var waitResult = waiter.WaitForResponse(TimeSpan.FromMinutes(2), token);
                requestsCache.TryRemove(waiter.RequestId, out var _);

                if (!waitResult)
                    return null;

                if (!waiter.Response.Any())
                    return null;

                // Flattens every order status in every report into trade messages through
                // GenerateTradeMessage, which can yield several messages per order. It then
                // applies the caller's exact From and To times, with both bounds inclusive, which
                // undoes the day-level widening above.
                var orders = waiter.Response.SelectMany(hor => hor.OrderStatuses).SelectMany(GenerateTradeMessage)
                    .Where(x => x.DateTime >= parameters.From)
                    .Where(x => x.DateTime <= parameters.To).ToArray();

                // With no trades in range there is nothing to attach P/L to, so the subscription
                // round-trip is skipped.
                if (!orders.Any())
                    return orders;

                //add pnl
                var positionWaiter = new ResponseWaiter<List<PositionStatus>>(Interlocked.Increment(ref requestId))
                {
                    Response = new List<PositionStatus>()
                };

                requestsCache[positionWaiter.RequestId] = positionWaiter;

                //{"Msgs":[{"TradeSubscriptions":[{"ID":2000000020,"Subscribe":true,"SubscriptionScopes":[2],"publication_type":4,"MatchIntradayFirst":false}]}]}

                var request2 = new ClientMsg();

                // A second waiter, with its own ID, collects position statuses from a trade
                // subscription that is opened here and closed again below.
                request2.TradeSubscriptions.Add(new TradeSubscription()
                {
                    Id = (uint)positionWaiter.RequestId,
                    publication_type = 4,
                    Subscribe = true,
                    MatchIntradayFirst = false,
                    SubscriptionScopes = new uint[] { 2 }
                });

                SendMessage(request2);


                // The unsubscribe below is sent whatever this wait returns, so the subscription is
                // closed even when the wait fails. It reuses the same ID to name the subscription
                // being ended.
                waitResult = positionWaiter.WaitForResponse(TimeSpan.FromMinutes(2), token);

                var request3 = new ClientMsg();

                request3.TradeSubscriptions.Add(new TradeSubscription()
                {
                    Id = (uint)positionWaiter.RequestId,
                    Subscribe = false,
                });

                SendMessage(request3);

                requestsCache.TryRemove(positionWaiter.RequestId, out _);

                // Any failure in the position step falls back to returning the trades without P/L,
                // not null.
                if (!waitResult)
                    return orders;

                if (positionWaiter.Response == null)
                    return orders;

                if (!positionWaiter.Response.Any())
                    return orders;

                // Trades are keyed by SymbolId because the lookup below uses the contract's
                // ContractSymbol as the key.
                var ordersBySymbols = orders.GroupBy(t => t.SymbolId).ToDictionary(g => g.Key, g => g.ToArray());

                foreach (var position in positionWaiter.Response)
                {
                    // Metadata carried on the position refreshes both caches first, so the
                    // ContractId lookup below can succeed for a contract not seen before.
                    if (position.ContractMetadata != null)
                    {
                        contractsMetadataCache[position.ContractMetadata.ContractSymbol] =
                            position.ContractMetadata;
                        contractsMetadataCacheByContractId[position.ContractMetadata.ContractId] =
                            position.ContractMetadata;
                    }

                    // A position whose ContractId is not in the cache, or whose symbol has no
                    // trades in range, is skipped without error.
                    if (contractsMetadataCacheByContractId.TryGetValue(position.ContractId, out var contractMetadata))
                    {
                        if (ordersBySymbols.TryGetValue(contractMetadata.ContractSymbol, out var ordersBySymbol))
                        {
                            // Receives every in-range trade for the symbol together with that
                            // position and its metadata.
                            TradeMessagesAddPnl(position, ordersBySymbol, contractMetadata);
                        }
                    }
                }

                return orders;
            }
        }

        /// <summary>
        /// Returns one history message per transaction of each order, each describing the order's
        /// state after that transaction. It returns null if the vendor never connected, or if the
        /// wait fails or brings no reports.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            // if vendor was not connected
            if (connectedTime == DateTime.MinValue)
                return null;
            // When the connection is less than three seconds old, the thread sleeps for a full
            // three seconds, not just the remainder, and it does so while holding the shared lock.
            lock (historicalOrdersLocker)
            {
                //wait at least
                if (DateTime.UtcNow - connectedTime < TimeSpan.FromSeconds(3))
                    Thread.Sleep(3000);

                // Same day-level clamp as GetTrades: the range sent covers one to 28 whole days,
                // and the exact bounds are applied per message at the end.
                DateTime start = parameters.From.Date;
                DateTime finish = parameters.To.Date;

                if (start == finish)
                {
                    // Якщо start і finish в один день, to відсуваємо start на день назад
                    start = finish.AddDays(-1);
                }
                else if (start < finish.AddDays(-28)) // Якщо різниця між start і finish більша за 28 днів, то відсуваємо start щоб задовільнити цю умову
                {
                    start = finish.AddDays(-28);
                }

                ResponseWaiter<List<HistoricalOrdersReport>> waiter = new ResponseWaiter<List<HistoricalOrdersReport>>(Interlocked.Increment(ref requestId))
                {
                    Response = new List<HistoricalOrdersReport>()
                };

                requestsCache[waiter.RequestId] = waiter;

                //{"Msgs":[{"InformationRequests":[{"HistoricalOrdersRequest":{"FromDate":66950400000,"ToDate":66950400000},"ID":2000000001}]}]}
                var request = new ClientMsg();
                request.InformationRequests.Add(new InformationRequest()
                {
                    Id = (uint)waiter.RequestId,
                    HistoricalOrdersRequest = new HistoricalOrdersRequest()
                    {
                        FromDate = (long)(start - baseTime).TotalMilliseconds,
                        ToDate = (long)(finish - baseTime).TotalMilliseconds
                    }
                });

                SendMessage(request);

                // Same two-minute wait as GetTrades; the waiter leaves requestsCache whether or
                // not a reply came.
                var waitResult = waiter.WaitForResponse(TimeSpan.FromMinutes(2), parameters.CancellationToken);
                requestsCache.TryRemove(waiter.RequestId, out _);

                if (!waitResult)
                    return null;

                if (!waiter.Response.Any())
                    return null;

                // Flattens all order statuses across the reports. An order whose contract cannot
                // be resolved after the metadata refresh produces no messages.
                var orders = waiter.Response.SelectMany(hor => hor.OrderStatuses).ToArray();

                var openOrders = new List<MessageOrderHistory>();
                foreach (var order in orders)
                {
                    // Each order's metadata goes into both caches before the lookup, so an order
                    // that carries its own contract metadata finds it in the lookup that follows.
                    foreach (var cm in order.ContractMetadatas)
                    {
                        contractsMetadataCache[cm.ContractSymbol] = cm;
                        contractsMetadataCacheByContractId[cm.ContractId] = cm;
                    }

                    if (contractsMetadataCacheByContractId.TryGetValue(order.Order.ContractId, out var contractMetadata))
                    {
                        // The running fill total and the previous message are declared per order,
                        // so neither the fills nor the Prev* values carry over from one order to
                        // the next.
                        double fillQuantity = 0;
                        MessageOrderHistory previousOrderMessage = null;

                        foreach (var transactionMsg in order.TransactionStatuses)
                        {
                            // A fresh message is built for each transaction. It is first filled
                            // from the order's current state, then overwritten below with the
                            // values that belong to this transaction.
                            var message = new MessageOrderHistory(contractMetadata.ContractSymbol);
                            #pragma warning disable CS0612 // Type or member is obsolete
                            // The order's numeric status is cast to the enum. FillMessageOpenOrder
                            // receives both the mapped platform status and this raw value.
                            var msgOrderStatus = (Shared1.OrderStatus.Status)order.Status;

                            #pragma warning restore CS0612 // Type or member is obsolete
                            var status = GetOrderStatus(msgOrderStatus);
                            FillMessageOpenOrder(message, order, contractMetadata, status, msgOrderStatus);

                            // Accumulates so that FilledQuantity on each message is the total
                            // filled up to and including this transaction. Example: fills of 2 and
                            // then 3 give 2 on the first message and 5 on the second.
                            if (transactionMsg.FillQty != null)
                                fillQuantity += transactionMsg.FillQty.ToDouble();

                            #pragma warning disable CS0612 // Type or member is obsolete
                            var transactStatus = (Shared1.TransactionStatus.Status)transactionMsg.Status;

                            #pragma warning restore CS0612 // Type or member is obsolete
                            // Translates the transaction status into an order status. Fill and
                            // FillCorrect become Filled only once the running total equals
                            // message.TotalQuantity; with a total of 5, fills of 2 then 3 give
                            // Working then Filled. Update maps to Cancelled, and any status not
                            // listed throws, which aborts the whole call.
                            var orderStatus = transactStatus switch
                            {
                                Shared1.TransactionStatus.Status.InTransit => Shared1.OrderStatus.Status.InTransit,
                                Shared1.TransactionStatus.Status.Rejected
                                    or Shared1.TransactionStatus.Status.RejectedByUser
                                    => Shared1.OrderStatus.Status.Rejected,
                                Shared1.TransactionStatus.Status.AckPlace
                                    or Shared1.TransactionStatus.Status.RejectCancel
                                    or Shared1.TransactionStatus.Status.AckModify
                                    or Shared1.TransactionStatus.Status.RejectModify
                                    => Shared1.OrderStatus.Status.Working,
                                Shared1.TransactionStatus.Status.Expired => Shared1.OrderStatus.Status.Expired,
                                Shared1.TransactionStatus.Status.InCancel => Shared1.OrderStatus.Status.InCancel,
                                Shared1.TransactionStatus.Status.AckCancel => Shared1.OrderStatus.Status.Cancelled,
                                Shared1.TransactionStatus.Status.InModify => Shared1.OrderStatus.Status.InModify,
                                Shared1.TransactionStatus.Status.Fill or Shared1.TransactionStatus.Status.FillCorrect =>
                                    fillQuantity == message.TotalQuantity
                                        ? Shared1.OrderStatus.Status.Filled
                                        : Shared1.OrderStatus.Status.Working,
                                Shared1.TransactionStatus.Status.Suspend => Shared1.OrderStatus.Status.Suspended,
                                Shared1.TransactionStatus.Status.Activeat or Shared1.TransactionStatus.Status.SyntheticActivated =>
                                    Shared1.OrderStatus.Status.Activeat,
                                Shared1.TransactionStatus.Status.Disconnect => Shared1.OrderStatus.Status.Disconnected,
                                Shared1.TransactionStatus.Status.Update => Shared1.OrderStatus.Status.Cancelled,
                                Shared1.TransactionStatus.Status.Approving or Shared1.TransactionStatus.Status.ApproveRequested =>
                                    Shared1.OrderStatus.Status.ApproveRequired,
                                Shared1.TransactionStatus.Status.ApprovedByExchange => Shared1.OrderStatus.Status.ApprovedByExchange,
                                Shared1.TransactionStatus.Status.Matched => Shared1.OrderStatus.Status.Matched,
                                Shared1.TransactionStatus.Status.TradeBroken => Shared1.OrderStatus.Status.TradeBroken,
                                _ => throw new Exception("Unexpected TransactionStatus")
                            };

                            // The final platform status and the OriginalStatus text both come from
                            // the per-transaction result, so the order-level status passed to
                            // FillMessageOpenOrder does not decide them.
                            message.Status = GetOrderStatus(orderStatus);
                            message.OriginalStatus = orderStatus.ToString();

                            // Without a transaction timestamp, LastUpdateTime keeps whatever value
                            // it already held, and that value then drives the range check below.
                            if (transactionMsg.TransUtcTimestamp.HasValue)
                                message.LastUpdateTime = transactionMsg.TransUtcTimestamp.Value;
                            message.FilledQuantity = fillQuantity;
                            // Set only when the transaction carries a scaled fill price; the
                            // scaled value is multiplied by CorrectPriceScale before it is stored.
                            if (transactionMsg.ShouldSerializeScaledFillPrice())
                                message.AverageFillPrice = transactionMsg.ScaledFillPrice * contractMetadata.CorrectPriceScale;

                            // The Prev* fields describe the order as it was before this
                            // transaction. They are written onto this order's previous message,
                            // which is taken as the earlier state.
                            var previousMessage = previousOrderMessage;
                            // On an order's first transaction there is no earlier message, so
                            // every Prev* value of that transaction is dropped.
                            bool previousMessageIsnotNull = previousMessage != null;
                            if (transactionMsg.PrevOrderQty != null & previousMessageIsnotNull)
                                previousMessage.TotalQuantity = transactionMsg.PrevOrderQty.ToDouble();
                            if (transactionMsg.ShouldSerializeScaledPrevLimitPrice() & previousMessageIsnotNull)
                                previousMessage.Price = transactionMsg.ScaledPrevLimitPrice * contractMetadata.CorrectPriceScale;
                            if (transactionMsg.ShouldSerializeScaledPrevStopPrice() & previousMessageIsnotNull)
                                previousMessage.TriggerPrice = transactionMsg.ScaledPrevStopPrice * contractMetadata.CorrectPriceScale;
                            if (transactionMsg.ShouldSerializePrevOrderType() & previousMessageIsnotNull)
                                previousMessage.OrderTypeId = GetOrderType(transactionMsg.PrevOrderType);
                            if (transactionMsg.ShouldSerializePrevDuration() & previousMessageIsnotNull)
                                previousMessage.TimeInForce = GetTimeInForce(transactionMsg.PrevDuration);
                            // PrevGoodThruDate is read as milliseconds from baseTime, the same
                            // encoding used for the request dates.
                            if (transactionMsg.ShouldSerializePrevGoodThruDate() & previousMessageIsnotNull)
                                previousMessage.ExpirationTime = baseTime.AddMilliseconds(transactionMsg.PrevGoodThruDate);

                            // Updated before the range check, so a message that is filtered out
                            // can still receive the Prev* values of the next transaction, even
                            // though that message is not returned.
                            previousOrderMessage = message;

                            // check date in range
                            if (message.LastUpdateTime <= parameters.From) continue;
                            // Both range bounds are exclusive here, unlike the inclusive filter in
                            // GetTrades. A skipped message is not added to the result.
                            if (message.LastUpdateTime >= parameters.To) continue;
                            
                            openOrders.Add(message);
                        }
                    }
                }

                return openOrders;
            }
        }

        /// <summary>
        /// Describes the two reports on offer: Trades with no parameters, and Executions with From
        /// and To date pickers. The Id values are the ones GenerateReport switches on.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return new List<MessageReportType>
            {
                new MessageReportType
                {
                    Id = (int)ReportType.Trades,
                    Name = "Trades",
                    Parameters = new List<SettingItem>(),
                },
                new MessageReportType
                {
                    Id = (int)ReportType.Executions,
                    Name = "Executions",
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemDateTime(nameof(Strings.From), default, 0) { Format = DatePickerFormat.Date},
                        new SettingItemDateTime(nameof(Strings.To), default, 0) { Format = DatePickerFormat.Date},
                    }
                },
            };
        }

        /// <summary>
        /// Routes by the report type's Id; any Id other than Trades or Executions goes to the base
        /// Vendor implementation.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            switch ((ReportType)reportRequestParameters.ReportType.Id)
            {
                case ReportType.Trades:
                    return GenerateTradesReport(reportRequestParameters);

                case ReportType.Executions:
                    return GenerateOrdersHistoryReport(reportRequestParameters);

                default:
                    return base.GenerateReport(reportRequestParameters);
            }
        }

        /// <summary>
        /// Builds one row per purchase-and-sales group that has at least two matched trades, using
        /// position data from the same trade subscription as GetTrades. Unlike the history methods,
        /// it does not take historicalOrdersLocker. It returns a Report with no columns when the
        /// wait fails.
        /// </summary>
        private Report GenerateTradesReport(ReportRequestParameters reportRequestParameters)
        {
            //add pnl
            var waiter = new ResponseWaiter<List<PositionStatus>>(Interlocked.Increment(ref requestId))
            {
                Response = new List<PositionStatus>()
            };

            requestsCache[waiter.RequestId] = waiter;

            //{"Msgs":[{"TradeSubscriptions":[{"ID":2000000020,"Subscribe":true,"SubscriptionScopes":[2],"publication_type":4,"MatchIntradayFirst":false}]}]}

            var request = new ClientMsg();

            request.TradeSubscriptions.Add(new TradeSubscription()
            {
                Id = (uint)waiter.RequestId,
                publication_type = 4,
                Subscribe = true,
                MatchIntradayFirst = false,
                SubscriptionScopes = new uint[] { 2 }
            });

            SendMessage(request);

            var report = new Report();

            // The unsubscribe is sent after the wait whatever its outcome, reusing the waiter's ID
            // to name the subscription.
            var waitResult = waiter.WaitForResponse(TimeSpan.FromMinutes(2), reportRequestParameters.CancellationToken);

            var request2 = new ClientMsg();

            request2.TradeSubscriptions.Add(new TradeSubscription()
            {
                Id = (uint)waiter.RequestId,
                Subscribe = false,
            });

            SendMessage(request2);

            requestsCache.TryRemove(waiter.RequestId, out _);

            if (!waitResult)
                return report;

            // Columns are added only after a successful wait. Each row below adds its cells in
            // this same order, so the two lists must change together.
            report.AddColumn("Trade number", ComparingType.Int);
            report.AddColumn("Symbol", ComparingType.String);
            report.AddColumn("Account", ComparingType.String);
            report.AddColumn("Market pos.", ComparingType.String);
            report.AddColumn("Quantity", ComparingType.Double);
            report.AddColumn("Entry price", ComparingType.Double);
            report.AddColumn("Exit price", ComparingType.Double);
            report.AddColumn("Entry time", ComparingType.DateTime);
            report.AddColumn("Exit time", ComparingType.DateTime);
            report.AddColumn("Exit name", ComparingType.String);
            report.AddColumn("Profit", ComparingType.Double);

            foreach (var position in waiter.Response)
            {
                foreach (var pasg in position.PurchaseAndSalesGroups)
                {
                    // Groups with fewer than two matched trades produce no row, and only the first
                    // two trades of a larger group are read.
                    if (pasg.MatchedTrades.Count >= 2)
                    {
                        var row = new ReportRow();
                        // A missing UTC timestamp yields default(DateTime), in which case the
                        // trade date, counted in milliseconds from baseTime, is used instead.
                        var firsttime = pasg.MatchedTrades[0].TradeUtcTimestamp.GetValueOrDefault();
                        if (firsttime == default)
                            firsttime = baseTime.AddMilliseconds(pasg.MatchedTrades[0].TradeDate);
                        var secondtime = pasg.MatchedTrades[1].TradeUtcTimestamp.GetValueOrDefault();
                        if (secondtime == default)
                            secondtime = baseTime.AddMilliseconds(pasg.MatchedTrades[1].TradeDate);
                        string marketPos;
                        double entryPrice, exitPrice;
                        DateTime entryTime, exitTime;
                        // The earlier trade is taken as the entry and supplies the market
                        // position. When both times are equal, the else branch treats the second
                        // trade as the entry.
                        if (firsttime < secondtime)
                        {
                            marketPos = pasg.MatchedTrades[0].IsShort ? "Sell" : "Buy";
                            entryPrice = pasg.MatchedTrades[0].Price;
                            exitPrice = pasg.MatchedTrades[1].Price;
                            entryTime = firsttime;
                            exitTime = secondtime;
                        }
                        else
                        {
                            marketPos = pasg.MatchedTrades[1].IsShort ? "Sell" : "Buy";
                            entryPrice = pasg.MatchedTrades[1].Price;
                            exitPrice = pasg.MatchedTrades[0].Price;
                            entryTime = secondtime;
                            exitTime = firsttime;
                        }

                        string symbol;
                        // Falls back to the numeric contract ID as the symbol when no metadata is
                        // cached; that text is also what the volume and price formatting receive.
                        if (contractsMetadataCacheByContractId.TryGetValue(position.ContractId, out var cm))
                            symbol = cm.ContractSymbol;
                        else
                            symbol = position.ContractId.ToString();

                        // Quantity comes from the first matched trade, whichever of the two was
                        // the entry.
                        double quantity = pasg.MatchedTrades[0].Qty.ToDouble();
                        row.AddCell(pasg.Id);
                        row.AddCell(symbol);
                        row.AddCell(position.AccountId);
                        row.AddCell(marketPos);
                        row.AddCell(quantity, new VolumeFormattingDescription(quantity, symbol));
                        row.AddCell(entryPrice, new PriceFormattingDescription(entryPrice, symbol));
                        row.AddCell(exitPrice, new PriceFormattingDescription(exitPrice, symbol));
                        row.AddCell(entryTime, new DateTimeFormattingDescription(entryTime));
                        row.AddCell(exitTime, new DateTimeFormattingDescription(exitTime));
                        // The exit name reads IsClose from the second matched trade, which is the
                        // exit only when it is the later of the two.
                        row.AddCell(pasg.MatchedTrades[1].IsClose ? "Close" : string.Empty);
                        row.AddCell(pasg.RealizedProfitLoss);
                        report.Rows.Add(row);
                    }
                }
            }

            return report;
        }
    }
}
