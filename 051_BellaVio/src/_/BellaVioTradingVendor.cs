/*
 * Adds trading to the market-data vendor it extends. Connect loads balances, active strategies,
 * position sets and filled orders from the order-service client into local stores. Getters and
 * live handlers turn those stores into platform messages for accounts, orders, positions and
 * trades. Once OnConnected subscribes to the client's and the position cache's events, the
 * OnUpdate overloads and position callbacks keep the stores current and push messages. Placing,
 * modifying and cancelling orders builds client requests from platform parameters, and
 * PositionBracketsStore controls stop-loss and take-profit per position. Realized PnL on trades
 * comes from per-symbol PositionCalculator instances, which LoadPositionHistory rebuilds from SOD
 * position sets and fills.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BellaVio.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using 낒;
using BellaVio.API.Contracts;
using BellaVio.Contracts;
using BellaVio.Integration;
using BellaVio.Internal;
using BellaVio.Models;
namespace 낭
{
    /// <summary>
    /// Holds all trading state for one connection. Connect must fill the stores before the getters
    /// are called, and OnConnected must run before live updates arrive.
    /// </summary>
    internal class BellaVioTradingVendor : BellaVioMarketDataVendor
    {
        /// <summary>
        /// The same client passed to the base class. Every request and every live event
        /// subscription goes through it.
        /// </summary>
        private readonly ValratecOrderServiceClient client;
        /// <summary>
        /// Tracks strategies and their orders. Connect seeds it with active strategy parameters,
        /// strategy event updates refresh it later, and it is the source for pending orders and
        /// ModifyOrder lookups.
        /// </summary>
        private readonly StrategyTracker orderStore;
        /// <summary>
        /// Position cache created for STMT position sets. Its PositionUpdated and PositionRemoved
        /// events produce the position messages once OnConnected has subscribed.
        /// </summary>
        private readonly ValratecPositionsCache positionTracker;
        /// <summary>
        /// Bracket state per position id. PlaceOrder uses it to decide whether a stop-loss or
        /// take-profit is rejected, added, or regrouped with the opposite kind.
        /// </summary>
        private readonly PositionBracketsStore bracketTracker;
        /// <summary>
        /// Per-symbol calculators used to price realized PnL on trades. LoadPositionHistory clears
        /// and rebuilds them, and fills are then added one by one.
        /// </summary>
        private readonly PositionCalculatorStore pnlCalculators;
        /// <summary>
        /// Latest balance keyed by currency code. A later balance with the same currency replaces
        /// the earlier one, whichever account it belongs to.
        /// </summary>
        private readonly IDictionary<string, AccountState> balances;
        /// <summary>
        /// Account id to link. GetAccounts fills it, so balance updates can rebuild an account
        /// message with its link without calling the client again.
        /// </summary>
        private Dictionary<string, string> accountLinks = new Dictionary<string, string>();
        /// <summary>
        /// Only creates empty stores. Nothing is fetched until Connect.
        /// </summary>
        public BellaVioTradingVendor(ValratecOrderServiceClient ac) : base(ac)
        {
            this.client = ac;
            this.orderStore = new StrategyTracker();
            this.bracketTracker = new PositionBracketsStore();
            this.balances = new Dictionary<string, AccountState>();
            this.pnlCalculators = new PositionCalculatorStore();
            this.positionTracker = new ValratecPositionsCache(ValratecPositionSetType.STMT);
        }
        /// <summary>
        /// Runs the base connection first and continues only if it reports Connected. State then
        /// loads in a fixed order: balances, active strategies, position sets, filled orders, PnL
        /// history, and finally bracket entries for cached positions. After each client call the
        /// token is checked before the error, so a cancelled connect is reported as cancelled even
        /// if the call also returned an error.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            ConnectionResult result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Connected)
            {
                return result;
            }
            CancellationToken token = connectRequestParameters.CancellationToken;
            낭냴 accountInfo;
            string error;
            // The client reports problems through the out error string rather than by throwing.
            // Each step below checks that string after checking cancellation.
            accountInfo = this.client.GetBalances(token, out error);
            if (token.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.v.냦());
            }
            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error, null);
            }
            // A null response without any error text still fails the connection, because the loop
            // below needs the balances.
            if (accountInfo == null)
            {
                return ConnectionResult.CreateFail(a.v.낒냤(), null);
            }
            IList<StrategyParamsResponse> strategies;
            PositionSet[] positionSets;
            ValratecOrderUpdateModel[] orderEvents;
            // Keyed by currency, so two balances with the same currency leave only the last one in
            // the store.
            foreach (AccountState balance in accountInfo.Balances)
            {
                this.balances[balance.Currency] = balance;
            }
            strategies = this.client.GetActiveStrategies(token, out error);
            if (token.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.v.냦());
            }
            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error, null);
            }
            // Null strategies are skipped. Only non-empty parameter arrays reach the strategy
            // store.
            foreach (StrategyParamsResponse strategy in strategies)
            {
                if (strategy != null)
                {
                    int? paramCount = strategy.StrategyParams?.Length;
                    // paramCount is null when StrategyParams is null, and a lifted comparison with
                    // null is false, so those strategies are skipped as well.
                    if (paramCount > 0)
                    {
                        this.orderStore.ProcessUpdates(strategy.StrategyParams);
                    }
                }
            }
            // Position sets are fetched once here and used twice: the STMT sets feed the cache,
            // and the whole array goes to LoadPositionHistory.
            positionSets = this.client.GetPositionSets(token, out error);
            if (token.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.v.냦());
            }
            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error, null);
            }
            if (positionSets.Length != 0)
            {
                foreach (PositionSet positionSet in positionSets)
                {
                    // A null type becomes the enum's default value before the comparison. Sets of
                    // other types are not applied to the cache here.
                    if (positionSet.PositionSetType.GetValueOrDefault() == ValratecPositionSetType.STMT)
                    {
                        this.positionTracker.ApplyChanges(positionSet);
                    }
                }
            }
            // The fills are not turned into trades here. They are only replayed into the PnL
            // calculators by LoadPositionHistory.
            orderEvents = this.client.GetFilledOrders(token, out error);
            if (token.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.v.냦());
            }
            // Must run after positionSets is fetched, because it builds the calculators from the
            // SOD sets in that array before adding the fills.
            this.LoadPositionHistory(token, positionSets, orderEvents);
            // The cache now holds the STMT sets applied above. Each cached position gets a bracket
            // entry, so stop-loss and take-profit placement can find it.
            foreach (ValratecPositionsCacheEntry position in this.positionTracker.PositionsCache.Values)
            {
                this.bracketTracker.Add(position.PositionId, position.Symbol);
            }
            return ConnectionResult.CreateSuccess(a.v.냦(), null);
        }
        /// <summary>
        /// Subscribes to the client's four update events and the cache's two position events, then
        /// lets the base finish. Disconnect removes the same handlers.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            if (this.client != null)
            {
                // Each subscription picks the OnUpdate overload that matches its delegate type:
                // balance, fills, position sets and strategy events.
                this.client.BalanceUpdated += new BalanceReceivedHandler(this.OnUpdate);
                this.client.FillsUpdated += new EntityReceivedHandler(this.OnUpdate);
                this.client.PositionSetUpdated += new UpdateReceivedHandler(this.OnUpdate);
                this.client.StrategyEventsUpdated += new NotificationReceivedHandler(this.OnUpdate);
            }
            if (this.positionTracker != null)
            {
                this.positionTracker.PositionUpdated += new Action<ValratecPositionsCacheEntry>(this.OnPositionUpdated);
                this.positionTracker.PositionRemoved += new Action<ValratecPositionsCacheEntry>(this.OnPositionClosed);
            }
            base.OnConnected(token);
        }
        /// <summary>
        /// Unsubscribes the handlers added in OnConnected. It then disposes the position cache, the
        /// strategy store and the calculators before the base disconnects.
        /// </summary>
        public override void Disconnect()
        {
            if (this.client != null)
            {
                // Removing a newly created delegate works because delegate equality compares
                // target and method, not instance.
                this.client.BalanceUpdated -= new BalanceReceivedHandler(this.OnUpdate);
                this.client.FillsUpdated -= new EntityReceivedHandler(this.OnUpdate);
                this.client.PositionSetUpdated -= new UpdateReceivedHandler(this.OnUpdate);
                this.client.StrategyEventsUpdated -= new NotificationReceivedHandler(this.OnUpdate);
            }
            if (this.positionTracker != null)
            {
                this.positionTracker.PositionUpdated -= new Action<ValratecPositionsCacheEntry>(this.OnPositionUpdated);
                this.positionTracker.PositionRemoved -= new Action<ValratecPositionsCacheEntry>(this.OnPositionClosed);
                this.positionTracker.Dispose();
            }
            this.orderStore?.Dispose();
            this.pnlCalculators?.Dispose();
            base.Disconnect();
        }
        /// <summary>
        /// Builds one account per stored balance. The client is asked for the account's link on
        /// every call.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            List<MessageAccount> accounts = new List<MessageAccount>();
            foreach (AccountState balance in this.balances.Values)
            {
                string link;
                string linkError;
                // Only non-empty links are remembered. An empty or null link still reaches
                // CreateAccount, which then leaves out the link item.
                link = this.client.GetAccountUrl(balance.AccountId, token, out linkError);
                if (!string.IsNullOrEmpty(link))
                {
                    this.accountLinks[balance.AccountId] = link;
                }
                accounts.Add(CreateAccount(balance, link));
            }
            return accounts;
        }
        /// <summary>
        /// Starts from the base asset list and appends one asset for each balance currency that
        /// assetCurrencies does not already contain.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            IList<MessageAsset> assets = base.GetAssets(token);
            foreach (AccountState balance in this.balances.Values)
            {
                // This checks only assetCurrencies, not the assets appended in this loop. The
                // balances store holds one entry per currency, so the loop adds each currency at
                // most once.
                if (!assetCurrencies.Contains(balance.Currency))
                {
                    assets.Add(CreateAsset(balance.Currency));
                }
            }
            return assets;
        }
        /// <summary>
        /// Returns the same ten rules on every call: six enabled, three disabled for one order type
        /// id, and an enabled licence rule.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
            {
                new MessageRule
                {
                    Name = a.v.냳(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.v.낒냡(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.v.낒낙(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.v.낒낗(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.v.낒냕(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.v.낒냀(),
                    Value = true
                },
                new MessageRule
                {
                    Name = a.v.낒냞(),
                    Value = false,
                    OrderTypeId = a.v.낕()
                },
                new MessageRule
                {
                    Name = a.v.낒냼(),
                    Value = false,
                    OrderTypeId = a.v.낕()
                },
                new MessageRule
                {
                    Name = a.v.낒넄(),
                    Value = false,
                    OrderTypeId = a.v.낕()
                },
                new LicenceMessageRule
                {
                    Name = a.v.낒냮(),
                    Value = true
                }
            };
        }
        /// <summary>
        /// Offers five order types. Each allows only GTC and Day and expresses SL/TP as offsets,
        /// which matches CreateBrackets and TryCreateOpenOrder working in ticks.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            List<OrderType> orderTypes = new List<OrderType>();
            orderTypes.Add(new MarketOrderType(new TimeInForce[]
            {
                TimeInForce.GTC,
                TimeInForce.Day
            })
            {
                SLTPPriceMeasurement = PriceMeasurement.Offset
            });
            orderTypes.Add(new LimitOrderType(new TimeInForce[]
            {
                TimeInForce.GTC,
                TimeInForce.Day
            })
            {
                SLTPPriceMeasurement = PriceMeasurement.Offset
            });
            orderTypes.Add(new StopOrderType(new TimeInForce[]
            {
                TimeInForce.GTC,
                TimeInForce.Day
            })
            {
                SLTPPriceMeasurement = PriceMeasurement.Offset
            });
            orderTypes.Add(new StopLimitOrderType(new TimeInForce[]
            {
                TimeInForce.GTC,
                TimeInForce.Day
            })
            {
                SLTPPriceMeasurement = PriceMeasurement.Offset
            });
            orderTypes.Add(new TrailingStopOrderType(new TimeInForce[]
            {
                TimeInForce.GTC,
                TimeInForce.Day
            })
            {
                SLTPPriceMeasurement = PriceMeasurement.Offset
            });
            return orderTypes;
        }
        /// <summary>
        /// Converts each order held by the strategy store. Orders that fail conversion are logged
        /// inside TryCreateOpenOrder and left out of the list.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            List<MessageOpenOrder> orders = new List<MessageOpenOrder>();
            foreach (StrategyOrder order in this.orderStore.OperOrders)
            {
                MessageOpenOrder openOrder;
                if (this.TryCreateOpenOrder(order, out openOrder))
                {
                    orders.Add(openOrder);
                }
            }
            return orders;
        }
        /// <summary>
        /// TryCreatePosition leaves out cache entries that have no rows, no quantity or no average
        /// price.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            List<MessageOpenPosition> positions = new List<MessageOpenPosition>();
            foreach (ValratecPositionsCacheEntry position in this.positionTracker.PositionsCache.Values)
            {
                MessageOpenPosition openPosition;
                if (TryCreatePosition(position, out openPosition))
                {
                    positions.Add(openPosition);
                }
            }
            return positions;
        }
        /// <summary>
        /// Uses only the first variable tick of the symbol. Value per price unit is tick cost
        /// divided by tick size, and the sign is flipped for sells. Example: buying 2 at 100 and
        /// closing at 101.5, with tick cost 12.5 and tick size 0.25, gives 1 × 1.5 × 2 × 50 = 150;
        /// a sell with the same prices gives −150.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            VariableTick tick = parameters.Symbol.VariableTickList.First<VariableTick>();
            double tickValue = tick.TickCost / tick.TickSize;
            double grossPnl = (double)((parameters.Side == Side.Buy) ? 1 : -1) * (parameters.ClosePrice - parameters.OpenPrice) * parameters.Quantity * tickValue;
            return new PnL
            {
                GrossPnL = new PnLItem
                {
                    AssetID = parameters.Symbol.QuotingCurrency.Id,
                    Value = grossPnl
                }
            };
        }
        /// <summary>
        /// Starts from a generic error result and builds the request with brackets. If the request
        /// may act as a stop-loss or take-profit on a tracked position, the bracket state decides
        /// the outcome: reject, or cancel the opposite kind and resubmit it grouped with the new
        /// order. Every other case sends the request alone, and for a tracked position the new
        /// strategy id is recorded in that position's brackets.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Every branch that answers by itself clears this flag, so the single-order send below
            // runs only for plain orders and allowed brackets.
            bool placeRequest = true;
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냴());
            낭냝 request = CreateOrderRequest(parameters, true);
            // Stays null unless the position is tracked. When it is not null, the single-order
            // path records the new strategy id in it.
            PositionBrackets brackets = null;
            // A null request means an unrecognised order type. It skips the bracket checks and
            // ends in the unsupported-type error below.
            if (request != null && (request.IsPotentialStopLoss || request.IsPotentialTakeProfit))
            {
                if (this.bracketTracker.TryGet(parameters.PositionId, out brackets))
                {
                    // The checks run in order. Existing set brackets reject first, then a bracket
                    // kind that is not allowed, and only then is the opposite-kind case handled.
                    if (brackets.HasBrackets)
                    {
                        placeRequest = false;
                        result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냖());
                    }
                    else if (request.IsPotentialTakeProfit && !brackets.AllowToPlaceTakeProfit)
                    {
                        placeRequest = false;
                        result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냄());
                    }
                    else if (request.IsPotentialStopLoss && !brackets.AllowToPlaceStopLoss)
                    {
                        placeRequest = false;
                        result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냋());
                    }
                    else if ((brackets.HasTakeProfit && request.IsPotentialStopLoss) || (brackets.HasStopLoss && request.IsPotentialTakeProfit))
                    {
                        placeRequest = false;
                        // Only ids that still have an open strategy in the store are collected.
                        // Other ids are skipped and not cancelled.
                        List<OrderStrategy> existingOrders = new List<OrderStrategy>();
                        if (request.IsPotentialStopLoss)
                        {
                            foreach (string strategyId in brackets.GetTakeProfitIds())
                            {
                                OrderStrategy strategy;
                                if (this.orderStore.OpenStrategies.TryGetValue(strategyId, out strategy))
                                {
                                    existingOrders.Add(strategy);
                                }
                            }
                        }
                        else if (request.IsPotentialTakeProfit)
                        {
                            foreach (string strategyId in brackets.GetStopLossIds())
                            {
                                OrderStrategy strategy;
                                if (this.orderStore.OpenStrategies.TryGetValue(strategyId, out strategy))
                                {
                                    existingOrders.Add(strategy);
                                }
                            }
                        }
                        // Cancels one order at a time. The first failed cancel returns at once
                        // with the client's error, and no new order is sent.
                        foreach (OrderStrategy existingOrder in existingOrders)
                        {
                            OrderSymbol cancelRequest = new OrderSymbol
                            {
                                OrderId = existingOrder.OrderId,
                                Symbol = parameters.SymbolId
                            };
                            string cancelError;
                            if (!this.client.CancelOrder(cancelRequest, parameters.CancellationToken, out cancelError))
                            {
                                result = TradingOperationResult.CreateError(parameters.RequestId, cancelError);
                                placeRequest = false;
                                return result;
                            }
                        }
                        // Rebuilds requests from the cancelled orders' symbol, account, duration,
                        // type, price, quantity, side and trigger, then appends the new request
                        // last. These rebuilt requests get no brackets and no position id from
                        // this code.
                        List<낭냝> requests = CreateOrderRequests(existingOrders);
                        requests.Add(request);
                        string placeError;
                        // PlaceOrders returns null when the group is empty or longer than nine. In
                        // that case the block below is skipped and the starting generic error is
                        // returned.
                        ResponseSet<StrategyIdResponse> placeResult = this.PlaceOrders(requests, parameters.CancellationToken, out placeError);
                        if (placeResult != null)
                        {
                            // The first message that carries a strategy id is handed to
                            // SetBrackets for this position.
                            string newStrategyId = placeResult.Messages.FirstOrDefault((StrategyIdResponse message) => message.StrategyId != null)?.StrategyId;
                            if (!string.IsNullOrEmpty(newStrategyId))
                            {
                                brackets.SetBrackets(newStrategyId);
                            }
                            // An unsuccessful result with no error text keeps the generic error
                            // set at the start.
                            if (placeResult.IsSuccess)
                            {
                                result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                            }
                            else if (!string.IsNullOrEmpty(placeError))
                            {
                                result = TradingOperationResult.CreateError(parameters.RequestId, placeError);
                            }
                        }
                    }
                }
            }
            if (placeRequest)
            {
                if (request != null)
                {
                    ResponseSet<StrategyIdResponse> placeResult;
                    string placeError;
                    // The request built at the start is sent unchanged, including the brackets and
                    // position id that CreateOrderRequest attached.
                    placeResult = this.client.PlaceOrder(request, parameters.CancellationToken, out placeError);
                    if (brackets != null)
                    {
                        // The id is recorded as a stop-loss when the request may act as one,
                        // otherwise as a take-profit. If both flags are set, stop-loss wins.
                        string strategyId = placeResult.Messages.FirstOrDefault((StrategyIdResponse message) => message.StrategyId != null)?.StrategyId;
                        if (!string.IsNullOrEmpty(strategyId))
                        {
                            if (request.IsPotentialStopLoss)
                            {
                                brackets.AddStopLoss(strategyId);
                            }
                            else if (request.IsPotentialTakeProfit)
                            {
                                brackets.AddTakeProfit(strategyId);
                            }
                        }
                    }
                    if (placeResult.IsSuccess)
                    {
                        result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                    }
                    else if (!string.IsNullOrEmpty(placeError))
                    {
                        result = TradingOperationResult.CreateError(parameters.RequestId, placeError);
                    }
                }
                else
                {
                    // Unrecognised order type. The error text is followed by the order type id
                    // that was given.
                    result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낲() + parameters.OrderTypeId);
                }
            }
            return result;
        }
        /// <summary>
        /// Builds each request without brackets and drops any with an unrecognised order type, then
        /// sends the rest in one call. An empty list gets a null result and keeps the generic
        /// error. More than nine also gets a null result, but reports the limit error.
        /// </summary>
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냴());
            List<낭냝> requests = new List<낭냝>();
            foreach (PlaceOrderRequestParameters orderParameters in parameters.OrderParameters)
            {
                낭냝 request = CreateOrderRequest(orderParameters, false);
                if (request != null)
                {
                    requests.Add(request);
                }
            }
            string error;
            ResponseSet<StrategyIdResponse> placeResult = this.PlaceOrders(requests, parameters.CancellationToken, out error);
            if (placeResult != null && placeResult.IsSuccess)
            {
                result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
            }
            else if (!string.IsNullOrEmpty(error))
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, error);
            }
            return result;
        }
        /// <summary>
        /// Caps a group at nine requests. More than nine sets an error and sends nothing, zero
        /// sends nothing and leaves error null, and one to nine go to the client in a single call.
        /// </summary>
        private ResponseSet<StrategyIdResponse> PlaceOrders(List<낭냝> requests, CancellationToken token, out string error)
        {
            error = null;
            if (requests.Count > 9)
            {
                error = a.v.낒낟();
            }
            else if (requests.Count > 0)
            {
                return this.client.PlaceOrders(requests, token, out error);
            }
            return null;
        }
        /// <summary>
        /// Finds the order in the strategy store and its current view through TryCreateOpenOrder.
        /// Only fields that differ from that view and are not NaN or default are sent. Brackets are
        /// always rebuilt from the parameters. The change is refused if the number of stop-loss or
        /// take-profit items changes, or if HasTrailingChanges reports a change, so only edits to
        /// existing bracket values go through.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냴());
            StrategyOrder order;
            MessageOpenOrder openOrder;
            // If the order is unknown or its view can't be built, the generic error from the start
            // is returned.
            if (this.orderStore.TryGetOrder(parameters.OrderId, out order) && this.TryCreateOpenOrder(order, out openOrder))
            {
                // The request carries the order's strategy kind and sub-order index. Fields that
                // are not set here stay unset in the request.
                낭냝 request = new 낭냝(order.StrategyKind)
                {
                    SubOrderIndex = order.SubOrderIndex
                };
                // Comparing with the current view means an unchanged price is not sent, even if
                // the caller passes it again.
                if (openOrder.Price != parameters.Price && !parameters.Price.IsNanOrDefault())
                {
                    request.Price = new double?(parameters.Price);
                }
                if (openOrder.TriggerPrice != parameters.TriggerPrice && !parameters.TriggerPrice.IsNanOrDefault())
                {
                    // For these two types the platform trigger price is sent as the client's
                    // price. This mirrors TryCreateOpenOrder, which shows the client's price as
                    // the trigger for the same types.
                    if (parameters.OrderTypeId == a.v.낵() || parameters.OrderTypeId == a.v.낕())
                    {
                        request.Price = new double?(parameters.TriggerPrice);
                    }
                    else
                    {
                        request.TriggerPrice = new double?(parameters.TriggerPrice);
                    }
                }
                if (openOrder.TotalQuantity != parameters.Quantity && !parameters.Quantity.IsNanOrDefault())
                {
                    request.Quantity = new double?(parameters.Quantity);
                }
                // Time in force has no NaN or default guard, so any difference is sent as a new
                // duration.
                if (openOrder.TimeInForce != parameters.TimeInForce)
                {
                    request.Duration = new ValratecOrderDuration?(ConversionExtensions.ToOrderDuration(parameters.TimeInForce));
                }
                if (openOrder.TrailOffset != parameters.TrailOffset && !parameters.TrailOffset.IsNanOrDefault())
                {
                    request.TrailOffset = new double?(parameters.TrailOffset);
                }
                // Uses the same conversion as new orders, so bracket offsets are measured from the
                // current ask or bid, the trigger price, or the limit price, depending on the
                // order type.
                var brackets = CreateBrackets(parameters);
                request.StopLoss = brackets.StopLossValue;
                request.TakeProfit = brackets.TakeProfitValue;
                // Example: an order that has one stop-loss item and is modified with two gets the
                // first error; modified with zero, it gets the second.
                if (openOrder.StopLossItems.Count < parameters.StopLossItems.Count || openOrder.TakeProfitItems.Count < parameters.TakeProfitItems.Count)
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냆());
                }
                else if (openOrder.StopLossItems.Count > parameters.StopLossItems.Count || openOrder.TakeProfitItems.Count > parameters.TakeProfitItems.Count)
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냘());
                }
                else if (ConversionExtensions.HasTrailingChanges((IList<SlTpHolder>)parameters.StopLossItems, (IList<SlTpHolder>)openOrder.StopLossItems) || ConversionExtensions.HasTrailingChanges((IList<SlTpHolder>)parameters.TakeProfitItems, (IList<SlTpHolder>)openOrder.TakeProfitItems))
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒날());
                }
                else
                {
                    string error;
                    // The client addresses the modification by the order's strategy id, not by its
                    // order id.
                    var modifyResult = this.client.ModifyOrder(request, order.StrategyId.Value, parameters.CancellationToken, out error);
                    if (modifyResult.IsSuccess)
                    {
                        result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                    }
                    else if (!string.IsNullOrEmpty(error))
                    {
                        result = TradingOperationResult.CreateError(parameters.RequestId, error);
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Cancels by order id and the symbol id of the platform order. On success the order id is
        /// passed back in the result.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, a.v.낒냴());
            OrderSymbol cancelRequest = new OrderSymbol
            {
                OrderId = parameters.OrderId,
                Symbol = parameters.Order.Symbol.Id
            };
            string error;
            if (this.client.CancelOrder(cancelRequest, parameters.CancellationToken, out error))
            {
                result = TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
            }
            else if (!string.IsNullOrEmpty(error))
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, error);
            }
            return result;
        }
        /// <summary>
        /// Closes a position by placing an order on the opposite side for the close quantity, using
        /// the order type that CreateOrderRequest builds with CreateMarketOrder, with Day time in
        /// force. It goes through PlaceOrder, including that method's bracket checks.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return this.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = parameters.Position.Symbol,
                Account = parameters.Position.Account,
                Side = ConversionExtensions.Opposite(parameters.Position.Side),
                OrderTypeId = a.v.냟(),
                Quantity = parameters.CloseQuantity,
                SendingSource = parameters.SendingSource,
                TimeInForce = TimeInForce.Day,
                CancellationToken = parameters.CancellationToken
            });
        }
        /// <summary>
        /// Pushes an account message only when the currency is new or HasSameBalances reports a
        /// difference. This stops repeated identical balances from producing messages.
        /// </summary>
        private void OnUpdate(AccountState balance)
        {
            if (!this.balances.TryGetValue(balance.Currency, out AccountState existing) || !existing.HasSameBalances(balance))
            {
                this.balances[balance.Currency] = balance;
                // Reuses the link that GetAccounts stored. If none was stored, the account is
                // rebuilt without the link item.
                base.PushMessage(CreateAccount(balance, this.accountLinks.GetValueOrDefault(balance.AccountId)));
            }
        }
        /// <summary>
        /// Applies every incoming position set to the cache, whatever its type. Connect applies
        /// only STMT sets.
        /// </summary>
        private void OnUpdate(PositionSetUpdatesResponse update)
        {
            foreach (PositionSet positionSet in update.PositionSetUpdates)
            {
                this.positionTracker.ApplyChanges(positionSet);
            }
        }
        /// <summary>
        /// For each fill, the trade is built first and the fill is added to its symbol's calculator
        /// afterwards. This order lets TryCreateTrade compute realized PnL before the fill itself
        /// is counted.
        /// </summary>
        private void OnUpdate(AccountOrderUpdatesResponse update)
        {
            foreach (ValratecOrderUpdateModel orderEvent in update.OrderEvents)
            {
                MessageTrade trade;
                if (this.TryCreateTrade(orderEvent, out trade))
                {
                    base.PushMessage(trade);
                }
                PositionCalculator calculator;
                if (this.pnlCalculators.TryGet(orderEvent.Symbol, out calculator))
                {
                    calculator.Add(orderEvent);
                }
            }
        }
        /// <summary>
        /// Each strategy order that the update changed first refreshes its bracket state, then
        /// becomes messages according to its status. Working statuses push the open order and a
        /// history entry. Final statuses push a close-order message and a history entry. A null
        /// status, or one outside both lists, only updates the brackets.
        /// </summary>
        private void OnUpdate(ParamUpdatesResponse update)
        {
            foreach (StrategyOrder order in this.orderStore.ProcessUpdates(update.ParamUpdates))
            {
                // Brackets are updated before the status check, so they follow every changed
                // order, including those that produce no message.
                this.bracketTracker.Update(order);
                MessageOpenOrder openOrder = null;
                MessageOrderHistory history = null;
                if (order.OrderStatus != null)
                {
                    switch (order.OrderStatus.Value)
                    {
                        case ValratecOrderStatus.Submitted:
                        case ValratecOrderStatus.New:
                        case ValratecOrderStatus.PartiallyFilled:
                        case ValratecOrderStatus.Replaced:
                        case ValratecOrderStatus.PendingCancel:
                        case ValratecOrderStatus.Suspended:
                        case ValratecOrderStatus.PendingNew:
                        case ValratecOrderStatus.PendingReplace:
                        case ValratecOrderStatus.CancelRejected:
                        case ValratecOrderStatus.QueuedNew:
                        case ValratecOrderStatus.QueuedCancel:
                            if (!this.TryCreateOpenOrder(order, out openOrder))
                            {
                                return;
                            }
                            history = new MessageOrderHistory(openOrder);
                            break;
                        case ValratecOrderStatus.Filled:
                        case ValratecOrderStatus.DoneForDay:
                        case ValratecOrderStatus.Canceled:
                        case ValratecOrderStatus.Rejected:
                            {
                                // A final order is still converted to an open-order view. That
                                // view supplies the history entry and the id for the close
                                // message.
                                if (!this.TryCreateOpenOrder(order, out MessageOpenOrder closedOrder))
                                {
                                    return;
                                }
                                history = new MessageOrderHistory(closedOrder);
                                // openOrder stays null on this path, so only the close message and
                                // the history entry are pushed.
                                base.PushMessage(new MessageCloseOrder
                                {
                                    OrderId = closedOrder.OrderId
                                });
                                break;
                            }
                    }
                }
                // The open order is pushed before its history entry.
                if (openOrder != null)
                {
                    base.PushMessage(openOrder);
                }
                if (history != null)
                {
                    base.PushMessage(history);
                }
            }
        }
        /// <summary>
        /// Entries that can't become a position are dropped. Otherwise the position is pushed and
        /// registered with the bracket store under its symbol, so brackets can then be placed on
        /// it.
        /// </summary>
        private void OnPositionUpdated(ValratecPositionsCacheEntry position)
        {
            MessageOpenPosition openPosition;
            if (!TryCreatePosition(position, out openPosition))
            {
                return;
            }
            base.PushMessage(openPosition);
            this.bracketTracker.Add(position.PositionId, openPosition.SymbolId);
        }
        /// <summary>
        /// Pushes a close message for the position id and removes its bracket state from the store.
        /// </summary>
        private void OnPositionClosed(ValratecPositionsCacheEntry position)
        {
            base.PushMessage(new MessageClosePosition
            {
                PositionId = position.PositionId
            });
            this.bracketTracker.Remove(position.PositionId);
        }
        /// <summary>
        /// Lets the platform keep trade history locally.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return new TradesHistoryMetadata
            {
                AllowLocalStorage = true
            };
        }
        /// <summary>
        /// Reloads position sets and rebuilds the calculators from their SOD sets, or clears them
        /// if that request failed. It then walks every filled order. Events inside From..To become
        /// trades, and every event, in range or not, is added to its symbol's calculator after its
        /// trade is built. That way fills before From still shape the PnL of the trades inside the
        /// range.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            List<MessageTrade> trades = new List<MessageTrade>();
            CancellationToken token = parameters.CancellationToken;
            PositionSet[] positionSets;
            string error;
            positionSets = this.client.GetPositionSets(token, out error);
            // Passing null for the fills stops LoadPositionHistory from replaying them. The loop
            // below adds them one by one instead, after each trade.
            this.LoadPositionHistory(token, string.IsNullOrEmpty(error) ? positionSets : null, null);
            ValratecOrderUpdateModel[] orderEvents = this.client.GetFilledOrders(token, out error);
            if (token.IsCancellationRequested)
            {
                return trades;
            }
            if (!string.IsNullOrEmpty(error))
            {
                // A failed fetch is shown to the user as a refusal ticket and an empty list is
                // returned.
                base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                return trades;
            }
            foreach (ValratecOrderUpdateModel orderEvent in orderEvents)
            {
                DateTime? transactionTime = orderEvent.TransactionTime;
                PositionCalculator calculator;
                if (!this.pnlCalculators.TryGet(orderEvent.Symbol, out calculator))
                {
                    calculator = null;
                }
                // Both bounds are inclusive. An event with no time fails the comparison and
                // produces no trade.
                if (transactionTime >= parameters.From)
                {
                    if (transactionTime <= parameters.To)
                    {
                        MessageTrade trade;
                        if (this.TryCreateTrade(orderEvent, out trade))
                        {
                            trades.Add(trade);
                        }
                    }
                }
                // Runs whatever the time check decided, so the calculator sees every fill in the
                // order the client returned them.
                calculator?.Add(orderEvent);
            }
            return trades;
        }
        /// <summary>
        /// Keeps only events of type Update whose time lies within From..To. An event with no time
        /// passes both checks, because each lifted comparison with null is false and both checks
        /// are negated.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            List<MessageOrderHistory> orders = new List<MessageOrderHistory>();
            ValratecOrderUpdateModel[] orderEvents;
            string error;
            orderEvents = this.client.GetOrderHistory(parameters.CancellationToken, out error);
            if (parameters.CancellationToken.IsCancellationRequested)
            {
                return orders;
            }
            if (!string.IsNullOrEmpty(error))
            {
                base.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                return orders;
            }
            foreach (ValratecOrderUpdateModel orderEvent in orderEvents)
            {
                MessageOpenOrder order;
                if (orderEvent.OrderEventType.GetValueOrDefault() == ValratecOrderEventType.Update)
                {
                    DateTime? transactionTime = orderEvent.TransactionTime;
                    if (!(transactionTime < parameters.From))
                    {
                        // Both bounds are inclusive. Events that fail conversion are logged inside
                        // TryCreateHistoryOrder and left out.
                        if (!(transactionTime > parameters.To) && TryCreateHistoryOrder(orderEvent, out order))
                        {
                            orders.Add(new MessageOrderHistory(order));
                        }
                    }
                }
            }
            return orders;
        }
        /// <summary>
        /// Builds a netting account whose balance is the cash balance, or 0 when that is missing.
        /// Extra info items are added only for values that are present: equity, net liquidity,
        /// commissions, link, fees, buying power and open trade equity. All use sort index 100
        /// except the link at 120. Buying power and open trade equity each use a group of their
        /// own.
        /// </summary>
        private static MessageAccount CreateAccount(AccountState balance, string link)
        {
            MessageAccount account = new MessageAccount
            {
                AccountId = balance.AccountId,
                AccountName = balance.AccountName,
                AssetId = balance.Currency,
                NettingType = NettingType.Netting,
                Balance = balance.CashBalance.GetValueOrDefault(),
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
            };
            if (balance.TotalEquity != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = a.v.낒남(),
                    NameKey = loc.key(a.v.낒낺()),
                    DataType = ComparingType.Decimal,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = a.v.낒낚(),
                    SortIndex = 100,
                    Value = balance.TotalEquity
                });
            }
            if (balance.NetLiquidity != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = a.v.낒냸(),
                    NameKey = loc.key(a.v.낒낸()),
                    ToolTipKey = loc.key(a.v.낒낦()),
                    DataType = ComparingType.Decimal,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = a.v.낒낚(),
                    SortIndex = 100,
                    Value = balance.NetLiquidity
                });
            }
            if (balance.Commissions != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = a.v.낒낽(),
                    NameKey = loc.key(a.v.낒냵()),
                    ToolTipKey = loc.key(a.v.낒냚()),
                    DataType = ComparingType.Decimal,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = a.v.낒낚(),
                    SortIndex = 100,
                    Value = balance.Commissions
                });
            }
            // The link is added as a string item marked as a link. Its id, name key and tooltip
            // key are the same value.
            if (!string.IsNullOrEmpty(link))
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = a.v.낒냇(),
                    NameKey = loc.key(a.v.낒냇()),
                    ToolTipKey = loc.key(a.v.낒냇()),
                    DataType = ComparingType.String,
                    Value = link,
                    GroupInfo = a.v.낒낚(),
                    IsLink = true,
                    SortIndex = 120
                });
            }
            if (balance.Fees != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = a.v.낒넁(),
                    NameKey = loc.key(a.v.낒넏()),
                    ToolTipKey = loc.key(a.v.낒냧()),
                    DataType = ComparingType.Decimal,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = a.v.낒낚(),
                    SortIndex = 100,
                    Value = balance.Fees
                });
            }
            // Only buying power is read from the margin info, and only when both the margin info
            // and the value are present.
            AccountMargin marginInfo = balance.MarginInfo;
            if (marginInfo != null)
            {
                if (marginInfo.BuyingPower != null)
                {
                    account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        Id = a.v.낒냪(),
                        NameKey = loc.key(a.v.낒냟()),
                        DataType = ComparingType.Decimal,
                        FormatingType = AdditionalInfoItemFormatingType.Money,
                        GroupInfo = a.v.낒넑(),
                        SortIndex = 100,
                        Value = marginInfo.BuyingPower.Value
                    });
                }
            }
            if (balance.OpenTradeEquity != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = a.v.낒낵(),
                    NameKey = loc.key(a.v.낒났()),
                    ToolTipKey = loc.key(a.v.낒낡()),
                    DataType = ComparingType.Decimal,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
                    GroupInfo = a.v.낒낲(),
                    SortIndex = 100,
                    Value = balance.OpenTradeEquity
                });
            }
            return account;
        }
        /// <summary>
        /// A currency asset named by its code, with a minimum change of 0.01.
        /// </summary>
        private static MessageAsset CreateAsset(string currency)
        {
            return new MessageAsset
            {
                Id = currency,
                Name = currency,
                MinimumChange = 0.01
            };
        }
        /// <summary>
        /// Maps one order event to an open-order message. Missing numbers become 0 and a missing
        /// time becomes the default DateTime. Any exception is logged and makes the method return
        /// false.
        /// </summary>
        private static bool TryCreateHistoryOrder(ValratecOrderUpdateModel orderEvent, out MessageOpenOrder order)
        {
            order = null;
            try
            {
                MessageOpenOrder message = new MessageOpenOrder(orderEvent.Symbol)
                {
                    AccountId = orderEvent.Account,
                    OrderId = orderEvent.OrderId,
                    OrderTypeId = ConversionExtensions.ToOrderTypeName(orderEvent.OrderType),
                    Status = ConversionExtensions.ToOrderStatus(orderEvent.OrderStatus),
                    Side = ConversionExtensions.ToSide(orderEvent.Side)
                };
                message.TotalQuantity = orderEvent.Quantity.GetValueOrDefault();
                message.FilledQuantity = orderEvent.FillQuantity.GetValueOrDefault();
                message.TimeInForce = ConversionExtensions.ToTimeInForce(orderEvent.TimeInForce);
                message.AverageFillPrice = orderEvent.FillAveragePrice.GetValueOrDefault();
                message.LastUpdateTime = orderEvent.TransactionTime.GetValueOrDefault();
                ValratecOrderStatus? status = orderEvent.OrderStatus;
                message.OriginalStatus = status.HasValue ? ConversionExtensions.ToDisplayString(status.GetValueOrDefault()) : null;
                order = message;
                // For these two types the event price is shown as the trigger. Every other type
                // shows the price, or the fill price when there is none, plus the event's trigger
                // price.
                if (order.OrderTypeId == a.v.낵() || order.OrderTypeId == a.v.낕())
                {
                    order.TriggerPrice = orderEvent.Price.GetValueOrDefault();
                }
                else
                {
                    order.Price = orderEvent.Price ?? orderEvent.FillPrice.GetValueOrDefault();
                    order.TriggerPrice = orderEvent.TriggerPrice.GetValueOrDefault();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.v.낒낕(), LoggingLevel.Error, a.v.냐());
            }
            return order != null;
        }
        /// <summary>
        /// Maps a strategy order to an open-order message, then turns its sub-orders into stop-loss
        /// and take-profit items measured in ticks from the parent price. Any exception is logged
        /// and makes the method return false; a sub-order step that throws discards the whole view.
        /// </summary>
        private bool TryCreateOpenOrder(StrategyOrder order, out MessageOpenOrder openOrder)
        {
            openOrder = null;
            try
            {
                MessageOpenOrder message = new MessageOpenOrder(order.Symbol)
                {
                    AccountId = order.Account,
                    OrderId = order.OrderId,
                    OrderTypeId = ConversionExtensions.ToOrderTypeName(order),
                    Status = ConversionExtensions.ToOrderStatus(order.OrderStatus),
                    Side = ConversionExtensions.ToSide(order.OrderSide)
                };
                message.TotalQuantity = order.Quantity.GetValueOrDefault();
                message.FilledQuantity = order.FillQuantity.GetValueOrDefault();
                message.TimeInForce = ConversionExtensions.ToTimeInForce(order.OrderDuration);
                message.AverageFillPrice = order.FillAveragePrice.GetValueOrDefault();
                message.LastUpdateTime = order.Time;
                ValratecOrderStatus? status = order.OrderStatus;
                message.OriginalStatus = status.HasValue ? ConversionExtensions.ToDisplayString(status.GetValueOrDefault()) : null;
                openOrder = message;
                // OCO orders get the strategy id as group id, so their legs appear as one group.
                if (order.IsOCO)
                {
                    openOrder.GroupId = order.StrategyId.ToString();
                }
                string orderTypeId = openOrder.OrderTypeId;
                // ModifyOrder relies on this mapping: for these two types the client's price is
                // shown as the trigger, so a new trigger is sent back as the price.
                if (orderTypeId == a.v.낕() || orderTypeId == a.v.낵())
                {
                    openOrder.TriggerPrice = order.Price.GetValueOrDefault();
                }
                else if (orderTypeId == a.v.났())
                {
                    openOrder.Price = order.Price ?? order.FillAveragePrice.GetValueOrDefault();
                    openOrder.TriggerPrice = order.TriggerPrice.GetValueOrDefault();
                }
                else
                {
                    openOrder.Price = order.Price ?? order.FillAveragePrice.GetValueOrDefault();
                }
                // Only this order kind has sub-orders. Each trailing sub-order becomes a trailing
                // stop-loss; others become a stop-loss or a take-profit depending on their order
                // type.
                if (order is 낭낷 strategyOrder)
                {
                    foreach (StrategyOrder subOrder in strategyOrder.SubOrders)
                    {
                        // Without a trail amount, the sub-order's price is added to the parent
                        // price. With one, the stop sits that amount below the parent for a buy
                        // and above it for a sell. Example: parent 100 with trail amount 2 gives
                        // 98 for a buy and 102 for a sell.
                        if (subOrder.IsTrailing)
                        {
                            double stopPrice;
                            if (!subOrder.TrailAmount.HasValue)
                            {
                                // Decimal arithmetic keeps prices like 0.1 steps from picking up
                                // binary rounding before the later tick division.
                                stopPrice = (double)((decimal)order.Price.Value + (decimal)subOrder.Price.Value);
                            }
                            else
                            {
                                stopPrice = (double)((decimal)order.Price.Value - (decimal)subOrder.TrailAmount.Value * ((openOrder.Side == Side.Buy) ? 1 : -1));
                            }
                            if (order.Price.HasValue && this.TryGetSymbol(order.Symbol, out 낭넃 symbol))
                            {
                                // The tick is taken from the variable tick range that covers the
                                // stop price. If no range covers it, no item is added.
                                VariableTick tick = ConversionExtensions.ToVariableTicks(symbol).FirstOrDefault((VariableTick variableTick) => variableTick.CheckPrice(stopPrice));
                                double? tickSize = (tick == null) ? (double?)null : new double?(tick.TickSize);
                                if (tickSize.HasValue)
                                {
                                    // Example: parent 100, stop 98 and tick 0.25 give (100 − 98) /
                                    // 0.25 = 8 ticks. The absolute value is stored, so the side
                                    // does not change the offset.
                                    double offset = (double)(((decimal)order.Price.Value - (decimal)stopPrice) / (decimal)tickSize.Value);
                                    openOrder.StopLossItems.Add(SlTpHolder.CreateSL(Math.Abs(offset), PriceMeasurement.Offset, true, subOrder.Quantity.Value, double.NaN));
                                }
                            }
                        }
                        else
                        {
                            double? price = order.Price;
                            if (price.HasValue && this.TryGetSymbol(order.Symbol, out 낭넃 symbol))
                            {
                                // Here the tick comes from the range that covers the parent price,
                                // not the sub-order price.
                                VariableTick tick = ConversionExtensions.ToVariableTicks(symbol).FirstOrDefault((VariableTick variableTick) => variableTick.CheckPrice(price.Value));
                                double? tickSize = (tick == null) ? (double?)null : new double?(tick.TickSize);
                                if (tickSize.HasValue)
                                {
                                    // Example: parent 50, limit sub-order 51 and tick 0.5 give |−1
                                    // / 0.5| = 2 ticks as a take-profit. Stop sub-orders become
                                    // stop-losses, and other sub-order types add nothing.
                                    double offset = (double)(((decimal)price.Value - (decimal)subOrder.Price.Value) / (decimal)tickSize.Value);
                                    if (subOrder.OrderType.GetValueOrDefault() == ValratecOrderType.Stop)
                                    {
                                        openOrder.StopLossItems.Add(SlTpHolder.CreateSL(Math.Abs(offset), PriceMeasurement.Offset, false, subOrder.Quantity.Value, double.NaN));
                                    }
                                    else if (subOrder.OrderType.GetValueOrDefault() == ValratecOrderType.Limit)
                                    {
                                        openOrder.TakeProfitItems.Add(SlTpHolder.CreateTP(Math.Abs(offset), PriceMeasurement.Offset, subOrder.Quantity.Value, double.NaN));
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.v.낒낕(), LoggingLevel.Error, a.v.냐());
            }
            return openOrder != null;
        }
        /// <summary>
        /// Builds a trade from a fill event. A missing fill quantity throws on .Value; the
        /// exception is caught and logged, and the method returns false. Price falls back to the
        /// average fill price, then to 0. Callers build the trade before adding the fill to the
        /// calculator.
        /// </summary>
        private bool TryCreateTrade(ValratecOrderUpdateModel orderEvent, out MessageTrade trade)
        {
            trade = null;
            try
            {
                MessageTrade message = new MessageTrade
                {
                    AccountId = orderEvent.Account,
                    SymbolId = orderEvent.Symbol
                };
                message.Quantity = orderEvent.FillQuantity.Value;
                message.Side = ConversionExtensions.ToSide(orderEvent.Side);
                message.Price = orderEvent.FillPrice ?? orderEvent.FillAveragePrice.GetValueOrDefault();
                message.OrderId = orderEvent.OrderRecordId;
                message.OrderTypeId = ConversionExtensions.ToOrderTypeName(orderEvent.OrderType);
                message.TradeId = orderEvent.OrderUpdateId;
                message.DateTime = orderEvent.TransactionTime.GetValueOrDefault();
                trade = message;
                PositionCalculator calculator;
                // Realized PnL is attached only when a calculator exists for the symbol, the
                // symbol resolves, and the calculator can compute a value. TryGetSymbol may fetch
                // the symbol synchronously first.
                if (this.pnlCalculators.TryGet(trade.SymbolId, out calculator) && this.TryGetSymbol(orderEvent.Symbol, out 낭넃 symbol) && calculator.TryCalculateRealizedPnl(orderEvent, symbol, out double pnl))
                {
                    trade.GrossPnl = new PnLItem
                    {
                        Value = pnl,
                        AssetID = symbol.CurrencyCode
                    };
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.v.낒낢(), LoggingLevel.Error, a.v.냐());
            }
            return trade != null;
        }
        /// <summary>
        /// Needs at least one cached row and both quantity and average price. The sign of the
        /// quantity gives the side and its absolute value the size: −3 becomes a sell of 3, and 0
        /// counts as a sell. Open time comes from the first cached row.
        /// </summary>
        private static bool TryCreatePosition(ValratecPositionsCacheEntry source, out MessageOpenPosition position)
        {
            position = null;
            if (source.Cache.Length == 0)
            {
                return false;
            }
            double? quantity = source.Quantity;
            double? averagePrice = source.AvgPrice;
            PositionEntry first = source.Cache.FirstOrDefault<PositionEntry>();
            if (quantity == null || averagePrice == null)
            {
                return false;
            }
            position = new MessageOpenPosition(source.Symbol)
            {
                AccountId = source.Account,
                PositionId = source.PositionId,
                OpenPrice = averagePrice.Value,
                Quantity = Math.Abs(quantity.Value),
                Side = (quantity.Value > 0) ? Side.Buy : Side.Sell,
                OpenTime = first.OpenTime.Value
            };
            return position != null;
        }
        /// <summary>
        /// Maps the five supported platform order type ids to the matching factory; any other id
        /// returns null. The position id is always copied, and brackets only when withBrackets is
        /// true.
        /// </summary>
        private static 낭냝 CreateOrderRequest(OrderRequestParameters ac, bool withBrackets = true)
        {
            낭냝 request;
            string orderTypeId = ac.OrderTypeId;
            if (orderTypeId == a.v.냟())
            {
                request = 낭냝.CreateMarketOrder(ac.SymbolId, ac.Account.Id, ac.Quantity, ConversionExtensions.ToOrderSide(ac.Side), ConversionExtensions.ToOrderDuration(ac.TimeInForce));
            }
            else if (orderTypeId == a.v.넑())
            {
                request = 낭냝.CreateLimitOrder(ac.SymbolId, ac.Account.Id, ac.Price, ac.Quantity, ConversionExtensions.ToOrderSide(ac.Side), ConversionExtensions.ToOrderDuration(ac.TimeInForce));
            }
            else if (orderTypeId == a.v.낵())
            {
                request = 낭냝.CreateStopOrder(ac.SymbolId, ac.Account.Id, ac.TriggerPrice, ac.Quantity, ConversionExtensions.ToOrderSide(ac.Side), ConversionExtensions.ToOrderDuration(ac.TimeInForce));
            }
            else if (orderTypeId == a.v.났())
            {
                request = 낭냝.CreateStopLimitOrder(ac.SymbolId, ac.Account.Id, ac.Price, ac.TriggerPrice, ac.Quantity, ConversionExtensions.ToOrderSide(ac.Side), ConversionExtensions.ToOrderDuration(ac.TimeInForce));
            }
            else if (orderTypeId == a.v.낕())
            {
                // The trailing offset arrives in ticks and is converted to price units. Example: 4
                // ticks at tick size 0.25 gives 1.0.
                request = 낭냝.CreateTrailingStopOrder(ac.SymbolId, ac.Account.Id, ac.TrailOffset * ac.Symbol.TickSize, ac.Quantity, ConversionExtensions.ToOrderSide(ac.Side), ConversionExtensions.ToOrderDuration(ac.TimeInForce));
            }
            else
            {
                request = null;
            }
            if (request == null)
            {
                return null;
            }
            request.PositionId = ac.PositionId;
            if (withBrackets)
            {
                var brackets = CreateBrackets(ac);
                request.StopLoss = brackets.StopLossValue;
                request.TakeProfit = brackets.TakeProfitValue;
            }
            return request;
        }
        /// <summary>
        /// Rebuilds plain requests from existing strategies so they can be resubmitted in a group.
        /// Only symbol, account, duration, type, price, quantity, side and trigger are set.
        /// </summary>
        private static List<낭냝> CreateOrderRequests(List<OrderStrategy> orders)
        {
            return orders.Select((OrderStrategy order) => new 낭냝(order.Symbol, order.Account)
            {
                Duration = order.OrderDuration,
                OrderType = order.OrderType,
                Price = order.Price,
                Quantity = order.Quantity,
                Side = order.OrderSide,
                TriggerPrice = order.TriggerPrice
            }).ToList<낭냝>();
        }
        /// <summary>
        /// Picks the price that offsets are measured from. Market and trailing orders use the
        /// current ask for buys and the bid for sells, stop and stop-limit orders use the trigger
        /// price, and all others use the limit price. Each stop-loss and take-profit holder then
        /// becomes one price setting.
        /// </summary>
        private static (IList<PriceSettings> StopLossValue, IList<PriceSettings> TakeProfitValue) CreateBrackets(OrderRequestParameters ac)
        {
            List<PriceSettings> stopLosses = new List<PriceSettings>();
            List<PriceSettings> takeProfits = new List<PriceSettings>();
            double basePrice;
            if (ac.OrderTypeId == a.v.냟() || ac.OrderTypeId == a.v.낕())
            {
                basePrice = ((ac.Side == Side.Buy) ? ac.Symbol.Ask : ac.Symbol.Bid);
            }
            else if (ac.OrderTypeId == a.v.낵() || ac.OrderTypeId == a.v.났())
            {
                basePrice = ac.TriggerPrice;
            }
            else
            {
                basePrice = ac.Price;
            }
            foreach (SlTpHolder holder in ac.StopLossItems)
            {
                stopLosses.Add(CreateBracket(ac.Symbol.TickSize, basePrice, ac.Side, holder, true));
            }
            foreach (SlTpHolder holder in ac.TakeProfitItems)
            {
                takeProfits.Add(CreateBracket(ac.Symbol.TickSize, basePrice, ac.Side, holder, false));
            }
            return (StopLossValue: stopLosses, TakeProfitValue: takeProfits);
        }
        /// <summary>
        /// Fills both forms of a bracket from whichever form the holder gives: an absolute price
        /// gets its tick offset computed, and an offset gets its absolute price. The offset is then
        /// stored in price units, ticks × tick size. NaN values, including a NaN quantity, are left
        /// unset.
        /// </summary>
        private static PriceSettings CreateBracket(double tickSize, double basePrice, Side side, SlTpHolder holder, bool isStopLoss)
        {
            // Example: a buy with base 100, tick 0.25 and a stop-loss of 8 ticks gives price 100 −
            // 8 × 0.25 = 98 and PriceOffset 8 × 0.25 = 2.
            double price = (holder.PriceMeasurement == PriceMeasurement.Absolute) ? holder.Price : CalculateAbsolutePrice(basePrice, holder.Price, tickSize, side, isStopLoss);
            double offset = (holder.PriceMeasurement == PriceMeasurement.Offset) ? holder.Price : CalculateOffsetInTicks(basePrice, holder.Price, tickSize);
            PriceSettings bracket = new PriceSettings
            {
                IsTrailing = holder.IsTrailing
            };
            if (!double.IsNaN(price))
            {
                bracket.Price = new double?(price);
            }
            if (!double.IsNaN(offset))
            {
                bracket.PriceOffset = new double?(offset * tickSize);
            }
            if (!double.IsNaN(holder.Quantity))
            {
                bracket.Quantity = new double?(holder.Quantity);
            }
            return bracket;
        }
        /// <summary>
        /// Always positive; direction is applied only when an absolute price is computed. Example:
        /// base 100, price 101.5 and tick 0.25 give 6 ticks.
        /// </summary>
        private static double CalculateOffsetInTicks(double basePrice, double price, double tickSize)
        {
            return (double)Math.Abs(((decimal)basePrice - (decimal)price) / (decimal)tickSize);
        }
        /// <summary>
        /// The sign is +1 for a sell's stop-loss or a buy's take-profit, and −1 for a buy's
        /// stop-loss or a sell's take-profit. So stops sit on the losing side of the base and
        /// take-profits on the winning side.
        /// </summary>
        private static double CalculateAbsolutePrice(double basePrice, double offset, double tickSize, Side side, bool isStopLoss)
        {
            return (double)((decimal)basePrice + (decimal)offset * (decimal)tickSize * (decimal)(((side == Side.Sell && isStopLoss) || (side == Side.Buy && !isStopLoss)) ? 1 : -1));
        }
        /// <summary>
        /// Appends margin items under the given group, with each id prefixed by the group name. The
        /// five margin values are added only when present; the estimated flag and as-of time are
        /// always added.
        /// </summary>
        private static void AddMarginInfo(MessageAccount account, MarginSnapshot margin, string group)
        {
            if (margin.MarginError != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = group + a.v.낒낶(),
                    NameKey = loc.key(a.v.낒낾()),
                    DataType = ComparingType.String,
                    GroupInfo = group,
                    SortIndex = 100,
                    Value = margin.MarginError
                });
            }
            if (margin.InitialTotalMargin != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = group + a.v.낒낓(),
                    NameKey = loc.key(a.v.낒낻()),
                    DataType = ComparingType.Decimal,
                    GroupInfo = group,
                    SortIndex = 100,
                    Value = margin.InitialTotalMargin
                });
            }
            if (margin.MaintenanceTotalMargin != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = group + a.v.낒냐(),
                    NameKey = loc.key(a.v.낒냝()),
                    DataType = ComparingType.Decimal,
                    GroupInfo = group,
                    SortIndex = 100,
                    Value = margin.MaintenanceTotalMargin
                });
            }
            if (margin.InitialRiskMargin != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = group + a.v.낒냜(),
                    NameKey = loc.key(a.v.낒냻()),
                    DataType = ComparingType.Decimal,
                    GroupInfo = group,
                    SortIndex = 100,
                    Value = margin.InitialRiskMargin
                });
            }
            if (margin.MaintenanceRiskMargin != null)
            {
                account.AccountAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = group + a.v.낒냁(),
                    NameKey = loc.key(a.v.낒냱()),
                    DataType = ComparingType.Decimal,
                    GroupInfo = group,
                    SortIndex = 100,
                    Value = margin.MaintenanceRiskMargin
                });
            }
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = group + a.v.낒냠(),
                NameKey = loc.key(a.v.낒낔()),
                DataType = ComparingType.String,
                GroupInfo = group,
                SortIndex = 100,
                Value = (margin.IsEstimated ? loc.key(a.v.낒냗()) : loc.key(a.v.낒냩()))
            });
            account.AccountAdditionalInfo.Add(new AdditionalInfoItem
            {
                Id = group + a.v.낒냿(),
                NameKey = loc.key(a.v.낒낫()),
                DataType = ComparingType.DateTime,
                GroupInfo = group,
                SortIndex = 100,
                Value = margin.AsOfTime
            });
        }
        /// <summary>
        /// If the symbol is not cached, it is requested through GetNonFixedSymbol with a 20-second
        /// timeout, and the cache is read again. Returns false when the symbol is still not cached
        /// or the cached info is not a 낭넃. The request runs synchronously on the caller's thread.
        /// </summary>
        private bool TryGetSymbol(string symbolId, out 낭넃 symbol)
        {
            symbol = null;
            if (!symbolCache.ContainsKey(symbolId))
            {
                using (CancellationTokenSource cancellation = new CancellationTokenSource(TimeSpan.FromSeconds(20.0)))
                {
                    this.GetNonFixedSymbol(new GetSymbolRequestParameters
                    {
                        SymbolId = symbolId,
                        CancellationToken = cancellation.Token
                    });
                }
            }
            if (!symbolCache.TryGetValue(symbolId, out ISymbolInfo cached))
            {
                return false;
            }
            symbol = cached as 낭넃;
            return symbol != null;
        }
        /// <summary>
        /// Clears all calculators first, so the result reflects only the arguments given. From the
        /// SOD sets, symbols not yet cached are requested in one base call; then, per symbol, the
        /// positions from all edits are sorted by id and added in that order. Each fill is then
        /// added if TryGet finds a calculator for its symbol.
        /// </summary>
        private void LoadPositionHistory(CancellationToken token, PositionSet[] positionSets = null, ValratecOrderUpdateModel[] orderEvents = null)
        {
            this.pnlCalculators.Clear();
            if (positionSets != null)
            {
                // Sets are grouped by type, and only the SOD group is used. Other types do not
                // affect the calculators.
                foreach (IGrouping<ValratecPositionSetType, PositionSet> typeGroup in positionSets.GroupBy((PositionSet positionSet) => positionSet.PositionSetType.Value))
                {
                    if (typeGroup.Key == ValratecPositionSetType.SOD)
                    {
                        IEnumerable<string> missingSymbols = typeGroup.Where(this.IsSymbolMissing).Select((PositionSet positionSet) => positionSet.Symbol);
                        // Symbols are requested before any positions are added, which lets later
                        // PnL steps resolve them through TryGetSymbol without fetching each one.
                        base.낿(missingSymbols, token);
                        foreach (IGrouping<string, PositionSet> symbolGroup in typeGroup.GroupBy((PositionSet positionSet) => positionSet.Symbol))
                        {
                            // Sets without edits and edits without a position are skipped, so only
                            // real position entries reach the calculator.
                            List<PositionEntry> positions = symbolGroup
                                .Where((PositionSet positionSet) => positionSet.Edits != null)
                                .SelectMany((PositionSet positionSet) => positionSet.Edits)
                                .Where((PositionEdit edit) => edit.Position != null)
                                .Select((PositionEdit edit) => edit.Position)
                                .ToList();
                            // Sorting by id makes the calculator receive positions in a fixed
                            // order, whatever order the sets arrived in.
                            positions.Sort((PositionEntry left, PositionEntry right) => left.Id.CompareTo(right.Id));
                            foreach (PositionEntry position in positions)
                            {
                                this.pnlCalculators.Add(symbolGroup.Key, position);
                            }
                        }
                    }
                }
            }
            // Fills are added after all SOD positions, so each calculator starts from its
            // positions before counting any fill.
            if (orderEvents != null)
            {
                foreach (ValratecOrderUpdateModel orderEvent in orderEvents)
                {
                    if (this.pnlCalculators.TryGet(orderEvent.Symbol, out PositionCalculator calculator))
                    {
                        calculator.Add(orderEvent);
                    }
                }
            }
        }
        /// <summary>
        /// True when the set's symbol is not yet in the symbol cache. Used as the filter for the
        /// batch request.
        /// </summary>
        private bool IsSymbolMissing(PositionSet positionSet)
        {
            return !symbolCache.ContainsKey(positionSet.Symbol);
        }
    }
}
