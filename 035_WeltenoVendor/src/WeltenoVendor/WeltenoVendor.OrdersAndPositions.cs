/*
 * Turns the trading engine's account, order and position data into platform messages, and sends
 * new orders with or without brackets. Each server call follows one pattern: a ResponseWaiter gets
 * a fresh id from Interlocked.Increment on requestId and is stored in responcesCache under that
 * id. The engine is then called with the id, the thread blocks on WaitForResponse with a timeout,
 * and the waiter is removed again. The methods share the per-account cache rAccountsCache and fill
 * further caches for balances, position PnL, signed position sizes and bracket tiers.
 * UpdateAccountByPnlInfo is reached from GetPositions for account-level PnL entries and pushes an
 * account message as a side effect.
 */
using Duende.IdentityModel.OidcClient;
using WeltenoVendor.Enums;
using WeltenoVendor.Extensions;
using WeltenoVendor.Providers;
using WeltenoVendor.Requests;
using WeltenoVendor.Settings;
using System.Collections.Concurrent;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using AccountInfo = com.prideren.rapi.AccountInfo;
using PnlInfo = com.prideren.rapi.PnlInfo;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Builds and pushes a MessageAccount from one PnlInfo. Every field is guarded by its Use
        /// flag, and unset money values become NaN so the platform can tell "not sent" apart from
        /// zero.
        /// </summary>
        private void UpdateAccountByPnlInfo(PnlInfo pnlInfo)
        {
            // The cached AccountInfo supplies the account name, so PnL for an account not in
            // rAccountsCache is dropped.
            if (!this.rAccountsCache.TryGetValue(pnlInfo.Account.AccountId, out var accountInfo))
                return;

            var closedPnl = pnlInfo.ClosedPnl.Use ? pnlInfo.ClosedPnl.Value : double.NaN;
            var openPnl = pnlInfo.OpenPnl.Use ? pnlInfo.OpenPnl.Value : double.NaN;
            // totalPnL stays NaN unless at least one part is present. For example, closed 100 with
            // open unset gives 100, closed 100 with open -30 gives 70, and both unset gives NaN.
            var totalPnL = double.NaN;
            if (!double.IsNaN(closedPnl))
            {
                if (double.IsNaN(totalPnL))
                    totalPnL = 0;
                totalPnL += closedPnl;
            }
            if (!double.IsNaN(openPnl))
            {
                if (double.IsNaN(totalPnL))
                    totalPnL = 0;
                totalPnL += openPnl;
            }

            // Unlike the additional items, a missing balance falls back to 0, not NaN. The value
            // overwrites the per-account entry in accountBalancesCache on every update.
            var balance = pnlInfo.AccountBalance.Use ? pnlInfo.AccountBalance.Value : 0;
            accountBalancesCache[pnlInfo.Account.AccountId] = balance;

            // AvoidAccountNameDublication receives both the name and the id of the account.
            var messageAccount = new MessageAccount
            {
                AccountId = pnlInfo.Account.AccountId,
                AccountName = AvoidAccountNameDublication(accountInfo.AccountName, accountInfo.AccountId),
                Balance = balance,
            };

            // Items are ordered by SortIndex inside KEY_GENERAL_GROUP, and Total and Net PnL both
            // use 575. Net PnL is AccountBalance minus CashOnHand only when both are set: a
            // balance of 10500 with 10000 cash gives 500, otherwise NaN.
            var aai = new List<AdditionalInfoItem>
                {
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 500,
                        NameKey = loc.key("Available buying power"),
                        Id = "AvailableBuyingPower",
                        ToolTipKey = loc.key("The available buying power for the account."),
                        Value = pnlInfo.AvailableBuyingPower.Use ? pnlInfo.AvailableBuyingPower.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 510,
                        NameKey = loc.key("Reserved buying power"),
                        Id = "ReservedBuyingPower",
                        ToolTipKey = loc.key("The reserved buying power for the account."),
                        Value = pnlInfo.ReservedBuyingPower.Use ? pnlInfo.ReservedBuyingPower.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 520,
                        NameKey = loc.key("Used buying power"),
                        Id = "UsedBuyingPower",
                        ToolTipKey = loc.key("The used buying power for the account."),
                        Value = pnlInfo.UsedBuyingPower.Use ? pnlInfo.UsedBuyingPower.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 530,
                        NameKey = loc.key("Cash on hand"),
                        Id = "CashOnHand",
                        ToolTipKey = loc.key("Cash on hand for this account."),
                        Value = pnlInfo.CashOnHand.Use ? pnlInfo.CashOnHand.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 540,
                        NameKey = loc.key("Margin balance"),
                        Id = "MarginBalance",
                        ToolTipKey = loc.key("The margin balance on the account."),
                        Value = pnlInfo.MarginBalance.Use ? pnlInfo.MarginBalance.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 550,
                        NameKey = loc.key("Reserved margin"),
                        Id = "ReservedMargin",
                        ToolTipKey = loc.key("The reserved margin for the account."),
                        Value = pnlInfo.ReservedMargin.Use ? pnlInfo.ReservedMargin.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 560,
                        NameKey = loc.key("Open Profit/Loss"),
                        Id = "OpenPnl",
                        ToolTipKey = loc.key("Open Profit/Loss"),
                        Value = openPnl,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 570,
                        NameKey = loc.key("Closed Profit/Loss"),
                        Id = "ClosedPnl",
                        ToolTipKey = loc.key("Closed Profit/Loss"),
                        Value = closedPnl,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 575,
                        NameKey = loc.key("Total Profit/Loss"),
                        Id = "TotalPnL",
                        ToolTipKey = loc.key("Total Profit/Loss"),
                        Value = totalPnL,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = KEY_GENERAL_GROUP,
                        SortIndex = 575,
                        NameKey = loc.key("Net PnL"),
                        Id = "NetPnL",
                        ToolTipKey = loc.key("Net PnL"),
                        Value = pnlInfo.AccountBalance.Use && pnlInfo.CashOnHand.Use ? pnlInfo.AccountBalance.Value - pnlInfo.CashOnHand.Value : double.NaN,
                        DataType = ComparingType.Numeric,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                    }
                };

            messageAccount.AccountAdditionalInfo = aai;

            // The message carries the balance and the additional items built above.
            PushMessage(messageAccount);
        }

        // Use for update user balance info
        private void UpdateUserInfo(CancellationToken cancellationToken)
        {
            // Every exception is caught and logged, so a failed profile request never propagates
            // to the caller.
            try
            {
                // Checked before any request is registered, so a cancelled call leaves no waiter
                // behind.
                if (cancellationToken.IsCancellationRequested)
                    return;

                var user = new ResponseWaiter<UserProfileInfo>(Interlocked.Increment(ref requestId));
                this.responcesCache[user.RequestId] = user;
                this.oEngine!.getUserProfile(ConnectionId.TradingSystem, user.RequestId);
                // The flag is used as success: false, meaning no response within 15 seconds or
                // cancellation, ends the method without touching accounts.
                var isTimedOut = user.WaitForResponse(TimeSpan.FromSeconds(15), cancellationToken);
                // The waiter is removed whether or not it was answered, so responcesCache does not
                // grow with stale requests.
                this.responcesCache.TryRemove(user.RequestId, out var _);

                if (!isTimedOut)
                    return;

                // The profile is stored before the account messages are created, since they are
                // pushed right after in the same call.
                this.userProfile = user.Response;

                // One account message is pushed per cached sub-account.
                foreach (var subAccount in rAccountsCache.Values)
                {
                    // Server sends non-active accounts
                    if (!displayNonActiveAccounts)
                    {
                        // A null RmsInfo gives a null status, which goes through the same
                        // comparison with ACTIVE_ACCOUNT.
                        if (subAccount.RmsInfo?.Status != ACTIVE_ACCOUNT)
                        {
                            continue;
                        }
                    }

                    var messageAccount = CreateMessageAccount(subAccount);
                    PushMessage(messageAccount);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Subscribes the four engine streams for one account: bracket, order, PnL and
        /// auto-liquidate. oEngine must already be set, because it is dereferenced with the
        /// null-forgiving operator.
        /// </summary>
        private void SubscribeEventsByAccount(AccountInfo account)
        {
            oEngine!.subscribeBracket(account);
            oEngine.subscribeOrder(account);
            oEngine.subscribePnl(account);
            oEngine.subscribeAutoLiquidate(account);
        }

        /// <summary>
        /// Replays open orders account by account. If any account times out or returns a null
        /// response, the orders gathered so far are returned and the remaining accounts are
        /// skipped.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var result = new List<MessageOpenOrder>();
            foreach (var account in rAccountsCache.Values)
            {
                var r = new ResponseWaiter<OrderReplayInfo>(Interlocked.Increment(ref requestId));
                this.responcesCache[r.RequestId] = r;
                this.oEngine!.replayOpenOrders(account, r.RequestId);
                var isTimedOut = r.WaitForResponse(TimeSpan.FromSeconds(15), token);
                this.responcesCache.TryRemove(r.RequestId, out var _);
                if (!isTimedOut)
                    return result;

                if (r.Response is null) return result;
                foreach (var order in r.Response.Orders)
                {
                    // The symbol id is derived from the order's symbol and exchange.
                    var mOrder = new MessageOpenOrder(GenerateSymbolId(order.Symbol, order.Exchange));

                    // Bracket tiers are looked up per order. When found, they are cached under the
                    // order number, and the possibly null result is passed on to fill the message.
                    var bracketInfo = GetBracketTiers(order.OrderNum, order.Account);
                    if (bracketInfo is not null)
                    {
                        bracketInfoCache[bracketInfo.OrderNum] = bracketInfo;
                    }
                    FillOpenOrderMessage(mOrder, order, bracketInfo);

                    result.Add(mOrder);
                }
            }
            return result;
        }

        /// <summary>
        /// Replays PnL per account and returns one open position for each non-flat symbol entry. As
        /// with GetPendingOrders, a timeout or null response stops the loop and returns the partial
        /// list.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var result = new List<MessageOpenPosition>();

            foreach (var account in rAccountsCache.Values)
            {
                var r = new ResponseWaiter<PnlReplayInfo>(Interlocked.Increment(ref requestId));
                this.responcesCache[r.RequestId] = r;
                this.oEngine!.replayPnl(account, r.RequestId);
                var isTimedOut = r.WaitForResponse(TimeSpan.FromSeconds(15), token);
                this.responcesCache.TryRemove(r.RequestId, out var _);
                if (!isTimedOut)
                    return result;

                if (r.Response is null) return result;

                foreach (var pnl in r.Response.PnlInfoList)
                {
                    // Empty Symbol == AccountPnl
                    if (string.IsNullOrEmpty(pnl.Symbol))
                    {
                        // An entry with an empty symbol carries account totals, so it updates and
                        // pushes the account instead of adding a position.
                        UpdateAccountByPnlInfo(pnl);
                    }
                    else
                    {
                        // Positions are reported only when a size is sent, it is non-zero and an
                        // average open price exists. Flat entries are skipped and are not cached.
                        if (pnl.Position.Use && pnl.Position.Value != 0 && pnl.AvgOpenFillPrice.Use)
                        {
                            var symbolId = GenerateSymbolId(pnl.Symbol, pnl.Exchange);
                            // The position id combines the symbol id with the account id, giving
                            // one position per symbol per account.
                            var positionId = GeneratePositionId(symbolId, pnl.Account.AccountId);
                            // Both the raw PnL entry and the signed size are cached under the
                            // position id.
                            positionsPnlCache[positionId] = pnl;
                            positionsCurrentSizeCache[positionId] = pnl.Position.Value;

                            // The signed size is split into a magnitude and a side: 5 becomes
                            // Quantity 5 Buy, and -3 becomes Quantity 3 Sell.
                            result.Add(new MessageOpenPosition(symbolId)
                            {
                                AccountId = pnl.Account.AccountId,
                                PositionId = positionId,
                                Quantity = Math.Abs(pnl.Position.Value),
                                Side = pnl.Position.Value > 0 ? Side.Buy : Side.Sell,
                                OpenPrice = pnl.AvgOpenFillPrice.Value,
                            });
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Sends an order, plain or with brackets, and blocks until the server answers. The waiter
        /// id is created first because CreateOrderParams takes it.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            var r = new ResponseWaiter<string>(Interlocked.Increment(ref requestId));
            OrderParams order;
            try
            {
                order = CreateOrderParams(parameters, r.RequestId);
            }
            catch (Exception ex)
            {
                // A construction failure returns before the waiter is registered, so nothing has
                // to be removed from responcesCache.
                return TradingOperationResult.CreateError(parameters.RequestId, ex.Message);
            }

            // Registering before sending ensures a fast response can find its waiter.
            this.responcesCache[r.RequestId] = r;

            // Without take-profit or stop-loss items the order goes out alone. Otherwise it is
            // sent as a bracket order.
            if (!parameters.TakeProfitItems.Any() && !parameters.StopLossItems.Any())
            {
                DebugLog("Send order " + $"{order.Format()}", nameof(PlaceOrder));
                // tradingOperationLocker serialises sends to the engine.
                lock (this.tradingOperationLocker)
                {
                    this.oEngine!.sendOrderList(new List<OrderParams>(1) { order }.AsReadOnly());
                }
            }
            else
            {
                // Each take-profit item becomes a target tier. A NaN quantity means the full order
                // quantity, and both quantity and price are truncated by the int cast, for example
                // 10.7 becomes 10.
                var targetBrackets = new List<BracketTier>();
                long targetSum = 0;
                foreach (var targetHolder in parameters.TakeProfitItems)
                {
                    var bracket = new BracketTier()
                    {
                        Qty = (int)(double.IsNaN(targetHolder.Quantity) ? parameters.Quantity : targetHolder.Quantity),
                        Ticks = (int)targetHolder.Price
                    };
                    targetBrackets.Add(bracket);
                    targetSum += bracket.Qty;
                }

                var stopBrackets = new List<BracketTier>();
                // One trailing stop item marks the whole bracket as trailing.
                var isTrailingStop = false;
                long stopSum = 0;
                foreach (var stopHolder in parameters.StopLossItems)
                {
                    var bracket = new BracketTier()
                    {
                        Qty = (int)(double.IsNaN(stopHolder.Quantity) ? parameters.Quantity : stopHolder.Quantity),
                        Ticks = (int)stopHolder.Price
                    };
                    stopBrackets.Add(bracket);
                    stopSum += bracket.Qty;
                    // The flags are OR-ed, so once true it stays true for the rest of the loop.
                    isTrailingStop |= stopHolder.IsTrailing;
                }

                // When a side has tiers, their quantities must add up to the order quantity. For
                // an order of 3, targets of 1 and 2 pass, but a single stop of 2 fails. A side
                // with no items sums to 0 and is not checked.
                if ((targetSum > 0 && parameters.Quantity != targetSum) || (stopSum > 0 && parameters.Quantity != stopSum))
                {
                    const string message = "Total quantity of targets brackets, total quantity of stop brackets and main order quantity should be equal";
                    return TradingOperationResult.CreateError(parameters.RequestId, message);
                }

                // This branch is entered only when at least one item list is non-empty, so one of
                // the three types is always chosen.
                var bracketType = string.Empty;
                if (targetBrackets.Any() && stopBrackets.Any()) bracketType = Constants.BRACKET_TYPE_TARGET_AND_STOP;
                else if (targetBrackets.Any()) bracketType = Constants.BRACKET_TYPE_TARGET_ONLY;
                else if (stopBrackets.Any()) bracketType = Constants.BRACKET_TYPE_STOP_ONLY;

                // The bracket is sent with the FCA operation type, and a trailing stop follows the
                // trade price.
                var bracketParams = new BracketParams
                {
                    BracketType = bracketType,
                    OrderOperationType = Constants.ORDER_OPERATION_TYPE_FCA,
                    TrailingStop = isTrailingStop,
                    TrailByPriceId = Constants.PRICE_ID_TRADE
                };
                // Targets and Stops are lists already present on BracketParams, so the tiers are
                // appended to them, not assigned.
                bracketParams.Targets.AddRange(targetBrackets);
                bracketParams.Stops.AddRange(stopBrackets);

                DebugLog("Send order with brackets " + $"{order.Format()}", nameof(PlaceOrder));
                lock (this.tradingOperationLocker)
                {
                    this.oEngine!.sendBracketOrder(order, bracketParams);
                }
            }

            DebugLog("Send order. Before wait for response " + $"{order.Format()}", nameof(PlaceOrder));
            // Waits up to 30 seconds and honours the request's cancellation token.
            var success = r.WaitForResponse(TimeSpan.FromSeconds(30), parameters.CancellationToken);
            DebugLog("Send order. After wait for response " + $"{order.Format()}", nameof(PlaceOrder));
            this.responcesCache.TryRemove(r.RequestId, out var _);
            // Both a missing response and a null response count as failure. The message warns that
            // the order's real state on the server is unknown.
            if (!success || r.Response is null)
            {
                DebugLog($"Send order failed. {order.Format()} Success = {success}; Response = {r.Response} (Time out)", nameof(PlaceOrder));
                return TradingOperationResult.CreateError(parameters.RequestId, "Critical error: The platform did not receive a response from the Welteno server to place an order request. This may indicate there are problems on the server side at the moment. We don't know whether the order was actually placed on the server. We highly recommend making a reconnection to get the actual state of your trading portfolio and inform your broker about this issue.");
            }

            DebugLog($"Send order success. {order.Format()} Success = {success}; Response = {r.Response}", nameof(PlaceOrder));
            // The response string from the server is passed on in the success result.
            return TradingOperationResult.CreateSuccess(parameters.RequestId, r.Response);
        }
    }
}
