/*
 * Turns asynchronous server callbacks into terminal messages and completed request results.
 * Replay-style callbacks (trade routes, orders, brackets, PnL, executions, product limits,
 * rejects) look up a waiter in responcesCache by the request context, store the payload on it and
 * raise its isFinish flag. Streaming callbacks keep shared caches up to date: accounts, order
 * lines, bracket legs, position sizes and PnL snapshots. Fill and PnL callbacks also feed two
 * per-position queues under tradePnlSync, which TryToSendTradeWithPnl uses to pair a trade with
 * its realised PnL. Logging helpers, connection-group parsing and the DOM rebuild state type
 * support the rest of the vendor.
 */
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.Management;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using System.Text;
using System.Text.Json;
using com.prideren.rapi;
using WeltenoVendor.Extensions;
using Array = System.Array;
using Consts = com.prideren.rapi.Constants;
using VendorTypes = TradingPlatform.BusinessLayer.Integration;
using RefDataInfo = com.prideren.rapi.RefDataInfo;
using WeltenoVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;


namespace WeltenoVendor
{
    /// <summary>
    /// Main class for all vendor logic
    /// </summary>
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Keeps the account cache in sync and republishes accounts. When an account is removed
        /// from the user, the session is treated as stale: the user gets a refusal message,
        /// needRecconectBecauseOfRemovedAccount is set, and nothing else is processed.
        /// </summary>
        private void OCallbacks_AccountUpdateRecieved(AccountUpdateInfo obj)
        {
            if (obj.Action == Consts.REMOVE_ACCOUNT_FROM_USER)
            {
                var message = "Welteno session expired because an account is unassigned by the administrator. Please connect again to get use current available accounts list.";
                Core.Instance.Loggers.Log(message);
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message)); // notify that accounts list changed
                needRecconectBecauseOfRemovedAccount = true;
                return;
            }


            // When non-active accounts are hidden, any account whose risk status differs from
            // ACTIVE_ACCOUNT is dropped before it reaches the cache or the terminal.
            if (!displayNonActiveAccounts)
            {
                if (obj.Account.RmsInfo?.Status != ACTIVE_ACCOUNT)
                {
                    // skip notify terminal about non active accounts
                    return;
                }
            }

            // For consist status we should check it manual by cache of saved accounts
            if (rAccountsCache.TryAdd(obj.Account.AccountId, obj.Account))
            {
                // TryAdd succeeds only the first time an account id is seen, so event
                // subscriptions are set up once per account. Later updates just replace the cached
                // object.
                Core.Instance.Loggers.Log($"New account during current session Id = {obj.Account.AccountId} Name = {obj.Account.AccountName}");
                SubscribeEventsByAccount(obj.Account);
            }
            else
                rAccountsCache[obj.Account.AccountId] = obj.Account;

            // Both new and updated accounts are republished, so the terminal always shows the
            // latest state.
            PushMessage(CreateMessageAccount(obj.Account));
        }
        private void OCallbacks_TradeRouteListRecieved(TradeRouteListInfo obj)
        {
            // Requests that nobody is waiting for, or whose context is unknown, are ignored. The
            // same applies in every replay handler below.
            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;


            // The waiter is filled only if its generic type matches this payload. Response is
            // assigned before isFinish is raised, so code polling isFinish finds the result
            // already in place.
            if (waiter is ResponseWaiter<TradeRouteListInfo> wait)
            {
                wait.Response = obj;
                wait.isFinish = true;
            }
        }

        private void OCallbacks_OpenOrderReplayRecieved(OrderReplayInfo obj)
        {
            DebugLog($"ReqId = {obj.Context}; Acc = {obj.Account?.AccountId}; Orders count = {obj.Orders?.Count}");

            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;

            if (waiter is ResponseWaiter<OrderReplayInfo> wait)
            {
                wait.Response = obj;
                wait.isFinish = true;
            }
        }

        /// <summary>
        /// Works like the open-order replay handler above: it hands the replay to the
        /// ResponseWaiter&lt;OrderReplayInfo&gt; registered under the request context.
        /// </summary>
        private void OCallbacks_OrderReplayRecieved(OrderReplayInfo obj)
        {
            DebugLog($"ReqId = {obj.Context}; Acc = {obj.Account?.AccountId}; Orders count = {obj.Orders?.Count}");

            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;

            if (waiter is ResponseWaiter<OrderReplayInfo> wait)
            {
                wait.Response = obj;
                wait.isFinish = true;
            }
        }

        private void OCallbacks_LineUpdateRecieved(LineInfo obj)
        {
            DebugLog(obj.Format());

            // Updates with no status are logged but neither cached nor processed.
            if (string.IsNullOrEmpty(obj.Status))
                return;

            // The latest line for each order number is cached so that a later bracket update can
            // reprocess the order with its newest state.
            ordersCache[obj.OrderNum] = obj;
            // The bracket info may be absent. In that case the default value is passed on and
            // ProcessLineInfo handles the order without bracket legs.
            bracketInfoCache.TryGetValue(obj.OrderNum, out var brackedInfo);
            ProcessLineInfo(obj, brackedInfo);
        }

        private void OCallbacks_FailureReportRecieved(OrderFailureReport obj)
        {
            DebugLog($"ReqId = {obj.Context}; OrderId = {obj.OrderNum}; Acc = {obj.Account?.AccountId}; Sym = {obj.Symbol}; Qty = {obj.FillSize}; Cancelled Qty = {obj.CancelledSize}");
            // Failures are only logged and shown to the user as a refusal. No waiter or cache is
            // touched.
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(obj.Text));
        }

        /// <summary>
        /// Tracks each position's signed size from fills, since the fill report alone does not
        /// carry the running position. It also computes the fee and decides whether the trade is
        /// published at once or queued for pairing with a PnL delta. Finally it publishes the
        /// resulting open or closed position.
        /// </summary>
        private void OCallbacks_FillReportRecieved(OrderFillReport obj)
        {
            DebugLog($"ReqId = {obj.Context}; OrderId = {obj.OrderNum}; Acc = {obj.Account?.AccountId}; Sym = {obj.Symbol}; Qty = {obj.FillSize}");

            MessageTrade message = CreateTradeMessage(obj);

            bool isClosing = false;
            positionsCurrentSizeCache.TryGetValue(message.PositionId, out var lastSize);
            // Buys add the fill size and sells subtract it. Example: last size 2, a sell of 3
            // gives -1; starting from 0, a buy of 3 gives 3.
            var positionSize = lastSize + (message.Side == Side.Buy ? 1 : -1) * obj.FillSize;
            // The flag is set only when the absolute size grows. The buy from 0 to 3 sets it,
            // while the move from 2 to -1 (absolute 1, not above 2) leaves it false.
            if (Math.Abs(positionSize) > Math.Abs(lastSize))
            {
                isClosing = true;
            }
            // The new size is stored before the symbol and account checks, so the running size
            // stays correct even if the checks below return early.
            positionsCurrentSizeCache[message.PositionId] = positionSize;

            if (!rSymbolsCache.TryGetValue(message.SymbolId, out var symbol))
                return;

            if (!rAccountsCache.TryGetValue(message.AccountId, out var account))
                return;

            // Fee precedence: first the per-product commission from the account's product limits,
            // then the account default commission, then zero. Example: rate 2.5 with quantity 4
            // gives a fee of 10 in the symbol currency.
            if (rmsProductsCache.TryGetValue(message.AccountId, out var cachedAccountProducts) &&
                symbol.ProductCode != null &&
                cachedAccountProducts.TryGetValue(symbol.ProductCode, out var product) &&
                !double.IsNaN(product.CommissionFillRate))
            {
                message.Fee = new PnLItem
                {
                    AssetID = symbol.Currency,
                    Value = product.CommissionFillRate * message.Quantity
                };
            }
            else if (!double.IsNaN(account.RmsInfo.DefaultCommission))
            {
                message.Fee = new PnLItem
                {
                    AssetID = account.RmsInfo.Currency,
                    Value = account.RmsInfo.DefaultCommission * message.Quantity
                };
            }
            else
            {
                message.Fee = new PnLItem
                {
                    AssetID = symbol.Currency,
                    Value = 0
                };
            }

            // For these trades the net PnL is just the negative fee, since no realised PnL delta
            // is attached to them.
            if (isClosing)
            {
                message.NetPnl = new PnLItem
                {
                    AssetID = message.Fee.AssetID,
                    Value = -message.Fee.Value
                };
            }

            // Flagged trades are pushed directly. The others go into the position's trade queue,
            // which is shared with the PnL handler and locked by tradePnlSync.
            // TryToSendTradeWithPnl is then called for the position so the trade can be matched
            // with a queued PnL amount.
            if (isClosing)
            {
                PushMessage(message);
            }
            else
            {
                lock (tradePnlSync)
                {
                    if (!closingTradesPerSymbolCache.TryGetValue(message.PositionId, out var newClosingTrades))
                    {
                        closingTradesPerSymbolCache[message.PositionId] = newClosingTrades = new();
                    }
                    newClosingTrades.Enqueue(message);
                }

                TryToSendTradeWithPnl(message.PositionId);
            }

            // A non-zero running size republishes the open position with its absolute size. The
            // side comes from the sign, so the -1 example becomes a sell of quantity 1. A size of
            // zero closes the position.
            if (positionSize != 0)
            {
                var openPrice = message.Price;

                // The average open price from the last PnL snapshot is used only when that
                // snapshot carries both a position and an average fill price. Otherwise the fill
                // price is used.
                if (positionsPnlCache.TryGetValue(message.PositionId, out var position))
                {
                    if (position.Position.Use)
                    {
                        if (position.AvgOpenFillPrice.Use)
                        {
                            openPrice = position.AvgOpenFillPrice.Value;
                        }
                    }
                }

                var msgMessageOpenPosition = new MessageOpenPosition(message.SymbolId)
                {
                    AccountId = message.AccountId,
                    PositionId = message.PositionId,
                    Quantity = Math.Abs(positionSize),
                    Side = positionSize > 0 ? Side.Buy : Side.Sell,
                    OpenPrice = openPrice,
                };
                PushMessage(msgMessageOpenPosition);
            }
            else
            {
                var closePosition = new MessageClosePosition
                {
                    PositionId = message.PositionId
                };
                PushMessage(closePosition);
            }
        }

        private void OCallbacks_RejectReportRecieved(OrderRejectReport obj)
        {
            DebugLog($"ReqId = {obj.Context}; OrderId = {obj.OrderNum}; Acc = {obj.Account?.AccountId}; Sym = {obj.Symbol}; Qty = {obj.RejectedSize}");

            // This is the only handler that checks the context for null before the lookup. A
            // waiting order request gets the rejected order number as its response. The user sees
            // the refusal either way.
            if (obj.Context != null && responcesCache.TryGetValue(obj.Context, out var waiter))
            {
                if (waiter is ResponseWaiter<string> wait)
                {
                    wait.Response = obj.OrderNum;
                    wait.isFinish = true;
                }
            }

            PushMessage(MessageDealTicket.CreateRefuseDealTicket(obj.Text));
        }

        private void OCallbacks_BracketReplayRecieved(BracketReplayInfo obj)
        {
            DebugLog($"ReqId = {obj.Context}; Acc = {obj.Account?.AccountId}; Brackets count = {obj.Brackets?.Count}");

            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;

            // Only the bracket collection is handed over, not the whole replay object.
            if (waiter is ResponseWaiter<Collection<BracketInfo>> wait)
            {
                wait.Response = obj.Brackets;
                wait.isFinish = true;
            }
        }

        /// <summary>
        /// Merges bracket legs for an order and reprocesses its cached line only when the set of
        /// legs actually changed.
        /// </summary>
        private void OCallbacks_BracketUpdateRecieved(BracketInfo obj)
        {
            DebugLog("OrdId = " + obj.OrderNum
                + " Acc = " + obj.Account?.AccountId);


            var needNotifyTerminal = true;
            // For a known order, only legs with non-zero quantity and a tick offset not yet
            // present are appended. Existing legs are never removed or resized here.
            if (bracketInfoCache.TryGetValue(obj.OrderNum, out var bracketInfo))
            {
                var oldHash = GetBracketInfohash(bracketInfo);
                bracketInfo.Stops.AddRange(obj.Stops.Where(x => x.Qty != 0 && !bracketInfo.Stops.Any(i => i.Ticks == x.Ticks)));
                bracketInfo.Targets.AddRange(obj.Targets.Where(x => x.Qty != 0 && !bracketInfo.Targets.Any(i => i.Ticks == x.Ticks)));

                //each time common bracket opton change {targetlevel,stop level, target size, stop size}, we recieve line update with full info about
                //bracket. It bracket update with only 1 stop loss, or 1 target price level. But not limited with them. Welteno adds and removes
                //target and stop loss during the time.
                var newHash = GetBracketInfohash(bracketInfo);
                // Comparing the fingerprints taken before and after the merge detects whether
                // anything was added. A first bracket for an order always counts as a change.
                if (newHash == oldHash)
                {
                    // no changes in stoploss levels and targets levels
                    needNotifyTerminal = false;
                }
            }
            else
                bracketInfoCache[obj.OrderNum] = obj;

            // Without a cached line for the order, the bracket is only stored. It is applied later
            // when LineUpdate passes it to ProcessLineInfo.
            if (ordersCache.TryGetValue(obj.OrderNum, out var curLineInfo) && needNotifyTerminal)
            {
                ProcessLineInfo(curLineInfo, bracketInfoCache[obj.OrderNum]);
            }
        }

        /// <summary>
        /// Builds an order-sensitive fingerprint of the legs from index, tick offset and quantity.
        /// Example: one stop at 10 ticks qty 1 and one target at 20 ticks qty 1 give
        /// "st_0_10_1tr_0_20_1".
        /// </summary>
        private static string GetBracketInfohash(BracketInfo bracketInfo)
        {
            StringBuilder stringBuilder = new StringBuilder();
            for (int i = 0; i < bracketInfo.Stops.Count; i++)
            {
                stringBuilder.Append($"st_{i}_{bracketInfo.Stops[i].Ticks}_{bracketInfo.Stops[i].Qty}");
            }

            for (int i = 0; i < bracketInfo.Targets.Count; i++)
            {
                stringBuilder.Append($"tr_{i}_{bracketInfo.Targets[i].Ticks}_{bracketInfo.Targets[i].Qty}");
            }

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Handles PnL updates. Snapshots without a symbol update the account. Symbol snapshots are
        /// compared with the previous snapshot of the same position to find realised PnL from
        /// closing trades. The snapshot is then cached and the open position is republished with
        /// the new average price. Any exception is logged and swallowed.
        /// </summary>
        private void OCallbacks_PnlUpdateRecieved(PnlInfo pnlInfo)
        {
            try
            {
                if (string.IsNullOrEmpty(pnlInfo.Symbol))
                {
                    UpdateAccountByPnlInfo(pnlInfo);
                    return;
                }

                Core.Instance.Loggers.Log($"OCallbacks_PnlUpdateRecieved symbol: {pnlInfo.Symbol} account: {pnlInfo.Account.AccountId} position: {(pnlInfo.Position.Use ? (object)pnlInfo.Position.Value : "N/A")} AvgOpenFillPrice: {(pnlInfo.AvgOpenFillPrice.Use ? (object)pnlInfo.AvgOpenFillPrice.Value : "N/A")} ");

                var symbolId = GenerateSymbolId(pnlInfo.Symbol, pnlInfo.Exchange);
                var positionId = GeneratePositionId(symbolId, pnlInfo.Account.AccountId);

                // A realised delta can only be computed when a previous snapshot exists and the
                // symbol is known. The very first snapshot of a position is just cached.
                if (positionsPnlCache.TryGetValue(positionId, out var oldPnlInfo))
                {
                    if (rSymbolsCache.TryGetValue(symbolId, out var symbol))
                    {
                        // The timestamp is built from seconds since the epoch plus microseconds
                        // and turned into ticks. A snapshot that is not strictly newer than the
                        // cached one is dropped, so stale or repeated updates cannot produce a
                        // second delta.
                        var pnlDateTime = DateTimeOffset.FromUnixTimeSeconds(pnlInfo.Ssboe).UtcDateTime.AddMicroseconds(pnlInfo.Usecs).Ticks;
                        if (pnlDateTime <= DateTimeOffset.FromUnixTimeSeconds(oldPnlInfo.Ssboe).UtcDateTime.AddMicroseconds(oldPnlInfo.Usecs).Ticks)
                        {
                            DebugLog("OCallbacks_PnlUpdateRecieved: old pnl message, will be ignored.");
                            return;
                        }

                        // possible cases for closing trade pnl update
                        var absPnlPosition = Math.Abs(pnlInfo.Position.Use ? pnlInfo.Position.Value : 0);
                        var absOldPnlPosition = Math.Abs(oldPnlInfo.Position.Use ? oldPnlInfo.Position.Value : 0);
                        // A reversal is a flip to the exact opposite non-zero size, for example 3
                        // to -3. The absolute size stays the same, so the shrink test alone would
                        // miss it.
                        var reverseDeal = pnlInfo.Position.Use && pnlInfo.Position.Value != 0 && oldPnlInfo.Position.Use && oldPnlInfo.Position.Value != 0 &&
                            (pnlInfo.Position.Value * -1) == oldPnlInfo.Position.Value;

                        // Example: absolute size 5 down to 2, closed PnL 100 before and 160 now,
                        // queues a delta of 60 in the symbol currency. A missing closed PnL counts
                        // as 0.
                        if (absPnlPosition < absOldPnlPosition || reverseDeal)
                        {
                            var currentClosedPnl = pnlInfo.ClosedPnl.Use ? pnlInfo.ClosedPnl.Value : 0;
                            var prevClosedPnl = oldPnlInfo.ClosedPnl.Use ? oldPnlInfo.ClosedPnl.Value : 0;
                            // This lock is shared with the fill handler, because
                            // TryToSendTradeWithPnl pairs entries from both queues.
                            lock (tradePnlSync)
                            {
                                if (!pnlForClosingTradesPerSymbolCache.TryGetValue(positionId, out var newQueue))
                                {
                                    pnlForClosingTradesPerSymbolCache[positionId] = newQueue = new();
                                }
                                newQueue.Enqueue(new PnLItem { AssetID = symbol.Currency, Value = currentClosedPnl - prevClosedPnl });
                            }

                            TryToSendTradeWithPnl(positionId);
                        }
                    }
                }

                // The cache is overwritten only after the delta step, because that step needs the
                // previous snapshot.
                positionsPnlCache[positionId] = pnlInfo;


                if (pnlInfo.Position.Use == true)
                {
                    // The quantity and side come from the fill-tracked size, not from the PnL
                    // snapshot. The position is republished only when that size is known and
                    // non-zero.
                    if (pnlInfo.AvgOpenFillPrice.Use == true && positionsCurrentSizeCache.TryGetValue(positionId, out var positionSize) && positionSize != 0)
                    {
                        var msgMessageOpenPosition = new MessageOpenPosition(symbolId)
                        {
                            AccountId = pnlInfo.Account.AccountId,
                            PositionId = positionId,
                            Quantity = Math.Abs(positionSize),
                            Side = positionSize > 0 ? Side.Buy : Side.Sell,
                            OpenPrice = pnlInfo.AvgOpenFillPrice.Value,
                        };

                        PushMessage(msgMessageOpenPosition);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void UpdatePositionOpenPrice(string positionId, string symbolId, string accountId, double newAverageOpenPrice)
        {
        }
        /// <summary>
        /// Completes a pending PnL replay request by storing the whole replay on its waiter.
        /// </summary>
        private void OCallbacks_PnlReplayRecieved(PnlReplayInfo obj)
        {
            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;

            if (waiter is ResponseWaiter<PnlReplayInfo> wait)
            {
                wait.Response = obj;
                wait.isFinish = true;
            }
        }

        private void OCallbacks_ExecutionReplayRecieved(ExecutionReplayInfo obj)
        {
            DebugLog($"ReqId = {obj.Context}; Acc = {obj.Account?.AccountId}; Exec. count = {obj.Executions?.Count}");

            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;

            if (waiter is ResponseWaiter<ExecutionReplayInfo> wait)
            {
                wait.Response = obj;
                wait.isFinish = true;
            }
        }

        private void OCallbacks_AutoLiquidateRecieved(AutoLiquidateInfo obj)
        {
            // Auto-liquidation data for unknown accounts is dropped. For known accounts it is
            // attached to the cached account, and the whole account is republished.
            if (!rAccountsCache.TryGetValue(obj.Account.AccountId, out var acc))
                return;

            acc.AutoLiquidateInfo = obj;
            var msg = CreateMessageAccount(acc);
            PushMessage(msg);
        }

        private void OCallbacks_ProductRmsListRecieved(ProductRmsListInfo obj)
        {
            if (!responcesCache.TryGetValue(obj.Context, out var waiter))
                return;

            if (waiter is not ResponseWaiter<ProductRmsListInfo> wait)
                return;

            wait.Response = obj;
            wait.isFinish = true;
        }

        /// <summary>
        /// Only OCO link requests are handled. Each order's account is resolved from the account
        /// cache, and the account and order id lists are passed in the same order.
        /// </summary>
        public override void SendCustomRequest(RequestParameters parameters)
        {
            if (parameters is LinkOCORequestParameters request)
            {
                var accounts = request.OrdersToLink.Select(x => rAccountsCache[x.Account.Id]).ToList().AsReadOnly();
                var ordersIds = request.OrdersToLink.Select(x => x.Id).ToList().AsReadOnly();

                // tradingOperationLocker serialises this engine call with the vendor's other
                // trading operations.
                lock (tradingOperationLocker)
                {
                    oEngine.linkOrders(accounts, ordersIds);
                }
            }
        }

        #region Utils methods
        private void AdditionalLog(string text, [CallerMemberName] string callerName = null)
        {
            // Text always goes to the debug log. The main log gets a copy only when Welteno logs
            // are enabled.
            if (enableWeltenoLogs)
            {
                Core.Instance.Loggers.Log(text);
            }

            DebugLog(text, callerName);
        }

        private void DebugLog(string text, [CallerMemberName] string callerName = null)
        {
            // Each line is prefixed with the managed thread id and the caller's name, which helps
            // trace callbacks that arrive on different threads.
            debugLogger.Log($"ThreadId = {Environment.CurrentManagedThreadId} | {callerName} : {text}");
        }

        /// <summary>
        /// https://www.welteno.com/apis/Map_of_Events.html
        /// {Plant-Name}- {Plant-UUID}-{Sequence-Number}
        /// A connection identifier is typically created when calling the init() method on a server. For R|API+ and R|Protocol API:
        /// 
        /// - Plant-Name: Enter "TEST", "USERID", or the value you want to
        ///               use to identify a parent plant connection.
        ///
        /// - Plant-UUID: Enter a Universally Unique Identifier typically
        ///               created with UUIDGen or using Java's UUID.randomUUID()
        ///
        /// - Sequence-Number: A numeric sequence number; be sure to use Long
        ///                    instead of Integer. For example, for R|Protocol API this
        ///                    long tail of the connection ID might look like:
        ///                    1429716177538
        /// 
        /// Example R|API+ connection ID:
        /// 
        ///                  "A5VW-1111aaaa-2222-bbbb-3333cccc4444-1429716177538"
        /// </summary>
        private static bool TryParseConnectionGroup(string connectionId, out string connectionGroup)
        {
            // The output is null whenever false is returned.
            connectionGroup = null;

            var firstDashIndex = connectionId.IndexOf('-');
            if (firstDashIndex < 0)
            {
                // No dashes found
                return false;
            }

            // The second search starts just after the first dash, so the group is the text between
            // the first and second dash.
            var secondDashIndex = connectionId.IndexOf('-', firstDashIndex + 1);
            if (secondDashIndex < 0)
            {
                // Wrong format. (We losing second dash)
                return false;
            }

            // We know that both [firstDashIndex] and [secondDashIndex] not negative values
            var length = secondDashIndex - firstDashIndex - 1;

            connectionGroup = connectionId.Substring(firstDashIndex + 1, length);

            return true;
        }

        /// <summary>
        /// Checks if Level 2 (DOM) data is subscribed for the specified symbol
        /// </summary>
        /// <param name="symbolId">Symbol identifier</param>
        /// <returns>True if Level 2 is subscribed for this symbol</returns>
        private bool IsLevel2Subscribed(string symbolId)
        {
            // A symbol counts as subscribed exactly when it has an entry in level2AliasMap.
            return level2AliasMap.ContainsKey(symbolId);
        }

        /// <summary>
        /// Class for tracking the Level 2 order book rebuilding state.
        /// </summary>
        private class DBORebuildingState
        {
            /// <summary>
            /// DBO updates queue. Stores all DBO updates while we dont send a DOM snapshot.
            /// </summary>
            public Queue<DboInfo> DBOUpdatesQueue = new Queue<DboInfo>();

            /// <summary>
            /// Dictionary DBO updates orders book, to keep actual orders price and quantity.
            /// </summary>
            public Dictionary<string, DboInfo> DBOOrderBook = new Dictionary<string, DboInfo>();

            /// <summary>
            /// Whether the rebuild is completed and a snapshot was sent.
            /// </summary>
            public bool DBORebuildCompleted = false;

            /// <summary>
            /// Requested DOM message for symbol, for processing cache of DBO.
            /// </summary>
            public string RequestDOMMessageForSymbol;
        }
        #endregion
    }
}
