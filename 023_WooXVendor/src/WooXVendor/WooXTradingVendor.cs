/*
 * Connects a trading account on top of the market-data vendor and keeps its state in memory.
 * Connect loads account info, tokens, balances, open regular and algo orders and, in spot-futures
 * mode only, positions. OnConnected then subscribes private-stream handlers, starts the balance
 * and account managers and starts a five-second ticker timer. The handlers and the timer update
 * the shared caches and push platform messages. Order requests go either to a regular order or to
 * a position-linked stop-loss/take-profit request. Balance calculators read the caches through
 * IWooXBalanceProvider and IWooXTradingCache, and Disconnect unsubscribes everything and drops the
 * account.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using WooXVendor.API;
using WooXVendor.Common;
using WooXVendor.Models;
using WooXVendor.Models.Private;
using WooXVendor.API.Models;
using WooXConnector;

namespace WooXVendor
{
    /// <summary>
    /// Adds trading to the market-data base class. Request methods, stream callbacks and the timer
    /// callback all read and write the same caches. Most members dereference wooXAccount, so they
    /// expect a successful Connect and no Disconnect since then.
    /// </summary>
    internal class WooXTradingVendor : WooXMarketDataVendor, IWooXBalanceProvider, IWooXTradingCache
    {
        /// <summary>
        /// The same client instance serves every REST call and the private-stream subscriptions,
        /// and it is also handed to the base class and to both managers.
        /// </summary>
        private readonly WooXApiClient apiClient;

        /// <summary>
        /// Its balances are loaded by Initialize in Connect and reloaded by Refresh on every
        /// balance stream event. It reports each changed balance to OnBalanceChanged, and
        /// GetAvailableBalance looks entries up by asset id.
        /// </summary>
        private readonly WooXBalancesManager balancesManager;

        /// <summary>
        /// Started in OnConnected, its updates are routed to OnAccountUpdate. Its Refresh is called
        /// after a mode or leverage change so that the new values come back through that handler.
        /// </summary>
        private readonly WooXAccountManager accountManager;

        /// <summary>
        /// Open orders keyed by order id, holding regular orders and algo orders; children of an
        /// algo order sit under their own ids. Entries are added on New, Replaced and partial fills
        /// and removed on fill, cancel or reject. CancelOrderInternal reads an entry here to choose
        /// the algo or the regular cancel endpoint.
        /// </summary>
        private readonly IDictionary<string, MessageOpenOrder> openOrders;

        /// <summary>
        /// Token info keyed by token name, filled once in Connect; a repeated name keeps the last
        /// entry. It is read through IWooXTradingCache.TryGetTokenInfo.
        /// </summary>
        private readonly IDictionary<string, WooXTokenInfo> tokens;

        /// <summary>
        /// Open positions, looked up both by position id and by symbol. Each entry also tracks the
        /// stop-loss and take-profit orders attached to that position, which CancelOrder and
        /// PlacePositionalOrder rely on.
        /// </summary>
        private readonly WooXPositionsCache<WooXPosition> positionsCache;

        /// <summary>
        /// Rates are fed from ticker close prices on each timer tick. They are used to value
        /// balances in USD and BTC, so those values stay unset until a tick has priced the pair.
        /// </summary>
        private readonly CrossRateCache crossRateCache;

        /// <summary>
        /// Created with due time and period of -1, so it does not fire until OnConnected calls
        /// Change. Disconnect stops it and disposes it.
        /// </summary>
        private readonly System.Threading.Timer pricesTimer;

        /// <summary>
        /// Snapshot loaded in Connect, changed field by field in OnAccountUpdate and set to null in
        /// Disconnect.
        /// </summary>
        private WooXAccount wooXAccount;

        private WooXCachedValue<WooXPositionInfo[]> positionsSnapshot;

        /// <summary>
        /// Decides whether CalculatePnL prices an open position at the cached mark price or at the
        /// close price given in the request.
        /// </summary>
        private readonly WooXPnlBasisPriceType pnlBasisPriceType;

        /// <summary>
        /// Selects between the ROE percentage (P&amp;L over margin) and the price-ratio percentage
        /// in CalculatePnL.
        /// </summary>
        private readonly WooXPnlPercentCalculationType pnlPercentCalculationType;

        /// <summary>
        /// Raised after spot or futures leverage changes in OnAccountUpdate and after every balance
        /// change.
        /// </summary>
        public event Action AccountStateChanged;

        /// <summary>
        /// Stores the P&amp;L settings and builds empty caches and managers; no network work
        /// happens until Connect. A null connection name falls back to the default name.
        /// </summary>
        public WooXTradingVendor(WooXApiClient apiClient, WooXPnlBasisPriceType pnlBasisPriceType, WooXPnlPercentCalculationType pnlPercentCalculationType, string connectionName = null) : base(apiClient)
        {
            this.apiClient = apiClient;
            this.pnlBasisPriceType = pnlBasisPriceType;
            this.pnlPercentCalculationType = pnlPercentCalculationType;
            ConnectionName = connectionName ?? WooXStrings.DefaultConnectionName();
            positionsCache = new WooXPositionsCache<WooXPosition>();
            openOrders = new Dictionary<string, MessageOpenOrder>();
            tokens = new Dictionary<string, WooXTokenInfo>();
            crossRateCache = new CrossRateCache();
            balancesManager = new WooXBalancesManager(this.apiClient);
            accountManager = new WooXAccountManager(this.apiClient);
            // Timer callbacks run OnTimerTick on a thread-pool thread, separate from the request
            // methods.
            pricesTimer = new System.Threading.Timer(OnTimerTick, null, -1, -1);
            this.pnlPercentCalculationType = pnlPercentCalculationType;
        }

        /// <summary>
        /// Runs only after the base connect succeeds, then loads account state one step at a time.
        /// After each step an error string returns a failed result and a cancelled token returns a
        /// cancelled result, so state loaded by earlier steps stays in the caches. Positions load
        /// before algo orders because closing-position orders take their quantity from the cached
        /// position. Child orders are also attached to the position entries at that point.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Connected)
                return result;

            var token = connectRequestParameters.CancellationToken;
            // The account is read before the error check; a failed call leaves it null, and the
            // check below then ends the connect with the call's error.
            wooXAccount = apiClient.GetAccountInfo(token, out string error);
            // In spot-futures mode the futures leverage is taken from the spot leverage figure,
            // the same mapping OnAccountUpdate applies. The null-conditional access skips this
            // when the call returned no account.
            if (wooXAccount?.AccountMode.GetValueOrDefault() == WooXAccountMode.SpotFutures)
                wooXAccount.FuturesLeverage = wooXAccount.SpotLeverage;

            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(WooXStrings.ConnectionCancelled());

            var tokenInfos = apiClient.GetTokens(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(WooXStrings.ConnectionCancelled());
            // Keyed by token name, so a later duplicate overwrites an earlier one.
            foreach (var tokenInfo in tokenInfos)
            {
                tokens[tokenInfo.Token] = tokenInfo;
            }

            balancesManager.Initialize(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(WooXStrings.ConnectionCancelled());

            var orders = apiClient.GetOpenOrders(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(WooXStrings.ConnectionCancelled());
            // Orders whose symbol is not among the base's Symbols are dropped by
            // TryCreateRegularOpenOrder.
            foreach (var order in orders)
            {
                if (TryCreateRegularOpenOrder(order, out var openOrder))
                {
                    openOrders[openOrder.OrderId] = openOrder;
                }
            }

            // In other account modes no positions are fetched, so the positions cache stays empty
            // and GetPositions returns nothing.
            if (wooXAccount.AccountMode.GetValueOrDefault() == WooXAccountMode.SpotFutures)
            {
                var positions = apiClient.GetPositions(token, out error);
                if (!string.IsNullOrEmpty(error))
                    return ConnectionResult.CreateFail(error);
                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(WooXStrings.ConnectionCancelled());
                foreach (var position in positions)
                {
                    positionsCache.Add(position);
                }
            }

            var algoOrders = apiClient.GetOpenAlgoOrders(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(WooXStrings.ConnectionCancelled());
            // An algo order with child orders is stored only through its children, each under its
            // own id. A child tied to a position is also attached to that position's entry. An
            // algo order without children is stored itself, except positional SL/TP parents, which
            // TryCreateAlgoOpenOrder rejects.
            foreach (var algoOrder in algoOrders)
            {
                if (algoOrder.ChildOrders != null)
                {
                    foreach (WooXAlgoOrderItem childOrder in algoOrder.ChildOrders)
                    {
                        if (TryCreateAlgoOpenOrder(childOrder, out var childOpenOrder))
                        {
                            openOrders[childOpenOrder.OrderId] = childOpenOrder;
                            if (childOpenOrder.PositionId != null)
                            {
                                RegisterPositionOrder(childOpenOrder);
                            }
                        }
                    }
                }
                else if (TryCreateAlgoOpenOrder(algoOrder, out var algoOpenOrder))
                {
                    openOrders[algoOpenOrder.OrderId] = algoOpenOrder;
                }
            }

            return result;
        }

        /// <summary>
        /// Starts the private stream before subscribing the five stream handlers, so updates can
        /// arrive right after. Then it starts the ticker timer, starts both managers and subscribes
        /// to their change callbacks, and only then calls the base. Disconnect unsubscribes the
        /// same methods.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            apiClient.StartPrivateStream(token);
            if (apiClient != null)
            {
                apiClient.Subscribe(new WooXExecutionReportHandler(OnOrderUpdate));
                apiClient.Subscribe(new WooXAlgoOrderHandler(OnAlgoOrderUpdate));
                apiClient.Subscribe(new WooXPositionHandler(OnPositionUpdate));
                apiClient.Subscribe(new WooXBalanceUpdateHandler(OnBalanceUpdate));
                apiClient.Subscribe(new WooXAccountInfoHandler(OnAccountUpdate));
            }

            // A zero due time makes the first tick run at once, so balances and the account get
            // USD values soon after connecting; later ticks follow every five seconds.
            pricesTimer?.Change(TimeSpan.Zero, TimeSpan.FromSeconds(5));
            if (balancesManager != null)
            {
                balancesManager.Start();
                balancesManager.Subscribe(new Action<WooXBalance>(OnBalanceChanged));
            }

            if (accountManager != null)
            {
                accountManager.Start();
                accountManager.Subscribe(new Action<WooXAccount>(OnAccountUpdate));
            }

            base.OnConnected(token);
        }

        /// <summary>
        /// Tears down in this order: positions cache, timer, stream handlers, balance manager,
        /// account manager. It then clears the open orders and drops the account snapshot, so
        /// GetAccounts returns an empty list afterwards.
        /// </summary>
        public override void Disconnect()
        {
            if (positionsCache != null)
                positionsCache.Dispose();
            if (pricesTimer != null)
            {
                // The timer is stopped with Change(-1, -1) before it is disposed.
                pricesTimer.Change(-1, -1);
                pricesTimer.Dispose();
            }

            if (apiClient != null)
            {
                apiClient.Unsubscribe(new WooXExecutionReportHandler(OnOrderUpdate));
                apiClient.Unsubscribe(new WooXAlgoOrderHandler(OnAlgoOrderUpdate));
                apiClient.Unsubscribe(new WooXPositionHandler(OnPositionUpdate));
                apiClient.Unsubscribe(new WooXBalanceUpdateHandler(OnBalanceUpdate));
                apiClient.Unsubscribe(new WooXAccountInfoHandler(OnAccountUpdate));
            }

            if (balancesManager != null)
            {
                balancesManager.Unsubscribe(new Action<WooXBalance>(OnBalanceChanged));
                balancesManager.Dispose();
            }

            if (accountManager != null)
            {
                accountManager.Unsubscribe(new Action<WooXAccount>(OnAccountUpdate));
                accountManager.Dispose();
            }

            openOrders?.Clear();
            wooXAccount = null;
            base.Disconnect();
        }

        /// <summary>
        /// Returns the one account built from the cached snapshot, or an empty list while
        /// wooXAccount is null.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            var accounts = new List<MessageAccount>();
            if (TryCreateAccount(wooXAccount, out var cryptoAccount))
            {
                accounts.Add(cryptoAccount);
            }

            return accounts;
        }

        /// <summary>
        /// Builds one entry per balance the manager holds. TryCreateAssetBalances also writes the
        /// USD total back onto each balance as a side effect.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            var assetBalances = new List<MessageCryptoAssetBalances>();
            foreach (var balance in balancesManager.Balances.Values)
            {
                if (TryCreateAssetBalances(balance, out var assetBalance))
                {
                    assetBalances.Add(assetBalance);
                }
            }

            return assetBalances;
        }

        /// <summary>
        /// Returns a fixed list. RuleName2 and RuleName3 each appear once with a general true
        /// value, followed by false entries scoped by OrderTypeId for each of the five order types
        /// from GetAllowedOrderTypes.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
            {
                new MessageRule {
                    Name = WooXStrings.RuleName1(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName2(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName2(),
                    Value = false,
                    OrderTypeId = WooXStrings.MarketOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName2(),
                    Value = false,
                    OrderTypeId = WooXStrings.LimitOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName2(),
                    Value = false,
                    OrderTypeId = WooXStrings.StopOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName2(),
                    Value = false,
                    OrderTypeId = WooXStrings.StopLimitOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName2(),
                    Value = false,
                    OrderTypeId = WooXStrings.TrailingStopOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName3(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName3(),
                    Value = false,
                    OrderTypeId = WooXStrings.MarketOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName3(),
                    Value = false,
                    OrderTypeId = WooXStrings.LimitOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName3(),
                    Value = false,
                    OrderTypeId = WooXStrings.StopOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName3(),
                    Value = false,
                    OrderTypeId = WooXStrings.StopLimitOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName3(),
                    Value = false,
                    OrderTypeId = WooXStrings.TrailingStopOrderType()
                },
                new MessageRule {
                    Name = WooXStrings.RuleName4(),
                    Value = false
                },
                new MessageRule {
                    Name = WooXStrings.RuleName5(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName6(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName7(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName8(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName9(),
                    Value = false
                },
                new MessageRule {
                    Name = WooXStrings.RuleName10(),
                    Value = false
                },
                new MessageRule {
                    Name = WooXStrings.RuleName11(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName12(),
                    Value = true
                },
                new MessageRule {
                    Name = WooXStrings.RuleName13(),
                    Value = true
                }
            };
        }

        /// <summary>
        /// Copies the cached orders into a new list, so later cache changes do not alter what the
        /// caller holds.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            return openOrders.Values.ToList();
        }

        /// <summary>
        /// Positions that are closed, lack an average open price or have an unknown symbol are left
        /// out by TryCreateOpenPosition.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var openPositions = new List<MessageOpenPosition>();
            foreach (var position in positionsCache)
            {
                if (TryCreateOpenPosition(position, out var openPosition))
                {
                    openPositions.Add(openPosition);
                }
            }

            return openPositions;
        }

        /// <summary>
        /// Computes gross P&amp;L, fees on both legs, net P&amp;L and a percentage. Worked example:
        /// buy 2 at 100, close at 110, stored futures taker rate 5. That gives a fee rate of
        /// 0.0005, an open fee of 0.1, a close fee of 0.11, a total fee of 0.21, gross 20 and net
        /// 19.79. With ROE and leverage 10 the margin is 20, so gross is 1.0 and net 0.9895.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            double closePrice;
            // The mark price replaces the request close price only when the setting is Mark, the
            // request names a position, the cache holds that position and the position has a mark
            // price. Mark prices are filled in by the timer tick.
            if (parameters.PositionId == null || pnlBasisPriceType != WooXPnlBasisPriceType.Mark || !positionsCache.TryGetPosition(parameters.PositionId, out var position) || !position.MarkPrice.HasValue)
            {
                closePrice = parameters.ClosePrice;
            }
            else
            {
                closePrice = position.MarkPrice.Value;
            }

            double grossPercent = double.NaN;
            double netPercent = double.NaN;
            // The same taker rate applies to the open and the close leg; dividing by 10000 turns a
            // stored 5 into 0.0005.
            double feeRate = wooXAccount.FuturesTakerFeeRate.Value / 10000.0;
            double openFee = parameters.Quantity * parameters.OpenPrice * feeRate;
            double closeFee = parameters.Quantity * closePrice * feeRate;
            double totalFee = openFee + closeFee;
            // The sign flips for sells: sell 2 at 100 and close at 110 gives 2 * 10 * -1 = -20.
            double grossPnL = parameters.Quantity * (closePrice - parameters.OpenPrice) * (parameters.Side == Side.Buy ? 1 : -1);
            double netPnL = grossPnL - totalFee;
            if (pnlPercentCalculationType == WooXPnlPercentCalculationType.ROE)
            {
                // GetLeverage returns the spot leverage, or 1 when it is unset.
                var leverage = GetLeverage(parameters.Symbol, parameters.Account);
                if (leverage.HasValue)
                {
                    // Margin here is quantity * open price / leverage. For example, quantity 2,
                    // leverage 10 and open 100 give 20.
                    double margin = Math.Abs(parameters.Quantity * parameters.OpenPrice / leverage.Value);
                    grossPercent = grossPnL / margin;
                    netPercent = netPnL / margin;
                }
            }
            else
            {
                // Ratio mode uses the request's ClosePrice even when the mark price was chosen
                // above. Gross and net get the same value: buy 100 to 110 gives 0.1, and sell 100
                // to 110 gives 100/110 - 1, about -0.0909.
                grossPercent = netPercent = (parameters.Side == Side.Buy ? parameters.ClosePrice / parameters.OpenPrice : parameters.OpenPrice / parameters.ClosePrice) - 1.0;
            }

            // All three items are in the symbol's quoting currency. The fee is reported as a
            // negative value, the gross percent sits on GrossPnL, and the net percent sits on the
            // Fee item.
            return new PnL {
                GrossPnL = new PnLItem {
                    Value = grossPnL,
                    AssetID = parameters.Symbol.QuotingCurrency.Id,
                    ValuePercent = grossPercent
                },
                NetPnL = new PnLItem {
                    Value = netPnL,
                    AssetID = parameters.Symbol.QuotingCurrency.Id
                },
                Fee = new PnLItem {
                    Value = -totalFee,
                    AssetID = parameters.Symbol.QuotingCurrency.Id,
                    ValuePercent = netPercent
                }
            };
        }

        /// <summary>The part's order types (WooXConnector/WooXTypes.cs), with the ids PlaceOrder compares.</summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType> {
            new WooXMarketOrderType(TimeInForce.GTC),
            new WooXLimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
            new WooXStopOrderType(TimeInForce.GTC),
            new WooXStopLimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
            new WooXTrailingStopOrderType(TimeInForce.GTC)
        };

        /// <summary>
        /// Symbols comes from the market-data base. A request carrying a PositionId becomes a
        /// positional stop-loss/take-profit request, and anything else becomes a regular order.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            if (!Symbols.TryGetValue(parameters.SymbolId, out var symbol))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, WooXStrings.SymbolNotFound() + parameters.SymbolId);
            }

            TradingOperationResult result;
            if (parameters.PositionId != null)
            {
                result = PlacePositionalOrder(symbol, parameters);
            }
            else
            {
                result = PlaceRegularOrder(parameters, symbol);
            }

            return result;
        }

        /// <summary>
        /// A position-linked order is re-sent through PlacePositionalOrder, which itself cancels
        /// the position's existing SL/TP. Any other order is cancelled first and then placed anew.
        /// If the cancel succeeds and the placement fails, the old order stays cancelled and the
        /// placement error is returned.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            if (!Symbols.TryGetValue(parameters.SymbolId, out var symbol))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, WooXStrings.SymbolNotFound() + parameters.SymbolId);
            }

            if (parameters.PositionId != null)
            {
                return PlacePositionalOrder(symbol, new PlaceOrderRequestParameters(parameters));
            }

            var cancelResult = CancelOrderInternal(symbol, parameters.RequestId, parameters.OrderId, parameters.CancellationToken);
            if (cancelResult.Status != TradingOperationResultStatus.Success)
            {
                return cancelResult;
            }

            return PlaceOrder(new PlaceOrderRequestParameters(parameters));
        }

        /// <summary>
        /// When cancelling one leg of a position's SL/TP pair, the other leg is captured first so
        /// it can be placed again afterwards. For example, cancelling the stop-loss of a position
        /// that also has a take-profit re-sends the take-profit alone. The restore request carries
        /// no quantity; the positional path needs only side, type, prices and position id.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            if (!Symbols.TryGetValue(parameters.Order.Symbol.Id, out var symbol))
            {
                return TradingOperationResult.CreateError(parameters.RequestId, WooXStrings.SymbolNotFound() + parameters.Order.Symbol.Id);
            }

            PlaceOrderRequestParameters restoreRequest = null;
            Core.SlTpOrders<WooXPosition> positionEntry = null;
            // Orders not in the cache, or not tied to a cached position entry, take the plain
            // cancel path with no restore.
            if (openOrders.TryGetValue(parameters.OrderId, out var order) && positionsCache.TryGetEntry(order.PositionId, out positionEntry))
            {
                MessageOpenOrder remainingOrder = null;
                if (WooXHelper.IsStopLoss(order) && positionEntry.HasTakeProfit)
                {
                    remainingOrder = positionEntry.TakeProfit;
                }
                else if (WooXHelper.IsTakeProfit(order) && positionEntry.HasStopLoss)
                {
                    remainingOrder = positionEntry.StopLoss;
                }

                if (remainingOrder != null)
                {
                    restoreRequest = new PlaceOrderRequestParameters {
                        SymbolId = parameters.Order.Symbol.Id,
                        Side = remainingOrder.Side,
                        OrderTypeId = remainingOrder.OrderTypeId,
                        Price = remainingOrder.Price,
                        TriggerPrice = remainingOrder.TriggerPrice,
                        PositionId = remainingOrder.PositionId
                    };
                }
            }

            var cancelResult = CancelOrderInternal(symbol, parameters.RequestId, parameters.OrderId, parameters.CancellationToken);
            if (cancelResult.Status != TradingOperationResultStatus.Success)
            {
                return cancelResult;
            }

            // The entry is cleared before re-placing so it no longer points at the cancelled pair.
            // The new order re-registers when its New update arrives through ProcessOrderUpdate.
            if (restoreRequest != null && positionEntry != null)
            {
                positionEntry.Clear();
                return PlacePositionalOrder(symbol, restoreRequest);
            }

            return cancelResult;
        }

        /// <summary>
        /// Closes by sending a reduce-only market order for CloseQuantity on the side opposite the
        /// position. No PositionId is set, so PlaceOrder takes the regular path. There the
        /// reduce-only flag added here is read back, and in hedge mode it makes the request target
        /// the opposite position side of the order side.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var additionalParameters = new List<SettingItem>();
            WooXOrderSettings.AddReduceOnly(additionalParameters, true, 0);
            var request = new PlaceOrderRequestParameters {
                OrderTypeId = WooXStrings.MarketOrderType(),
                Quantity = parameters.CloseQuantity,
                Side = WooXHelper.Invert(parameters.Position.Side),
                SymbolId = parameters.Position.Symbol.Id,
                AdditionalParameters = additionalParameters
            };
            return this.PlaceOrder(request);
        }

        /// <summary>
        /// Uses the cached order to choose the endpoint: an order is treated as algo if it is tied
        /// to a position or is a stop, stop-limit or trailing-stop order. An id missing from the
        /// cache is sent as a regular cancel with the id unchanged. When the cached order carries a
        /// root algo order id, that id is cancelled instead and is also the id in the success
        /// result.
        /// </summary>
        private TradingOperationResult CancelOrderInternal(WooXSymbol symbol, long requestId, string orderId, CancellationToken token)
        {
            bool isAlgoOrder = false;
            if (openOrders.TryGetValue(orderId, out var order))
            {
                isAlgoOrder = order.PositionId != null || order.OrderTypeId == WooXStrings.StopOrderType() || order.OrderTypeId == WooXStrings.StopLimitOrderType() || order.OrderTypeId == WooXStrings.TrailingStopOrderType();
                if (WooXHelper.TryGetAdditionalInfo<string>(order, WooXStrings.RootAlgoOrderIdKey(), out var rootAlgoOrderId))
                {
                    orderId = rootAlgoOrderId;
                }
            }

            var request = new WooXCancelOrderRequest(symbol, orderId) {
                IsAlgoOrderRequest = isAlgoOrder
            };
            var response = apiClient.CancelOrder(request, token);
            if (response.IsSuccess)
            {
                return TradingOperationResult.CreateSuccess(requestId, orderId);
            }
            else
            {
                return TradingOperationResult.CreateError(requestId, response.FormattedError);
            }
        }

        /// <summary>
        /// Cancels regular orders and then algo orders for one symbol. The algo call runs only if
        /// the regular call succeeded, and the result reflects whichever call ran last.
        /// </summary>
        private TradingOperationResult CancelAllOrders(string symbolId, long requestId, CancellationToken token)
        {
            if (!Symbols.TryGetValue(symbolId, out var symbol))
            {
                return TradingOperationResult.CreateError(requestId, WooXStrings.SymbolNotFound() + symbolId);
            }

            var request = new WooXCancelOrderRequest(symbol);
            var response = apiClient.CancelAllOrders(request, token);
            if (response.IsSuccess)
            {
                response = apiClient.CancelAllAlgoOrders(request, token);
            }

            if (response.IsSuccess)
            {
                return TradingOperationResult.CreateSuccess(requestId, null);
            }
            else
            {
                return TradingOperationResult.CreateError(requestId, response.FormattedError);
            }
        }

        /// <summary>
        /// Sends one positional SL/TP request that can hold two child orders. If the position
        /// already has a leg, that leg is cancelled and the opposite leg is re-sent together with
        /// the new one. Example: the position has a take-profit at 120 and a stop-loss at 90 is
        /// placed; the take-profit is cancelled and both children are sent together. Without a
        /// cached entry only the new child is sent.
        /// </summary>
        private TradingOperationResult PlacePositionalOrder(WooXSymbol symbol, PlaceOrderRequestParameters parameters)
        {
            var token = parameters.CancellationToken;
            var requests = new List<PlaceOrderRequestParameters> { parameters };
            if (positionsCache.TryGetEntry(parameters.PositionId, out var positionEntry))
            {
                MessageOpenOrder keptOrder = null;
                string orderIdToCancel = string.Empty;
                // When both legs exist, the stop-loss id set below overwrites this one, so only
                // the stop-loss id is cancelled. keptOrder is still the leg opposite to the new
                // request.
                if (positionEntry.HasTakeProfit)
                {
                    if (WooXHelper.IsStopLoss(parameters))
                    {
                        keptOrder = positionEntry.TakeProfit;
                    }

                    orderIdToCancel = positionEntry.TakeProfit.OrderId;
                }

                if (positionEntry.HasStopLoss)
                {
                    if (WooXHelper.IsTakeProfit(parameters))
                    {
                        keptOrder = positionEntry.StopLoss;
                    }

                    orderIdToCancel = positionEntry.StopLoss.OrderId;
                }

                if (!string.IsNullOrEmpty(orderIdToCancel))
                {
                    var cancelResult = CancelOrderInternal(symbol, parameters.RequestId, orderIdToCancel, token);
                    // Only a Failure status stops here; any other status goes on to place the new
                    // request.
                    if (cancelResult.Status == TradingOperationResultStatus.Failure)
                    {
                        return cancelResult;
                    }

                    if (keptOrder != null)
                    {
                        requests.Add(new PlaceOrderRequestParameters {
                            Side = keptOrder.Side,
                            OrderTypeId = keptOrder.OrderTypeId,
                            Price = keptOrder.Price,
                            TriggerPrice = keptOrder.TriggerPrice,
                            PositionId = parameters.PositionId
                        });
                    }
                }
            }

            // Each child is a take-profit if WooXHelper.IsTakeProfit says so, otherwise a
            // stop-loss. Its trigger is TriggerPrice, or Price when TriggerPrice is NaN or
            // default; TryCreateAlgoOpenOrder stores a take-profit level in Price, which this
            // fallback reads back.
            var childOrders = requests.Select(r => new WooXChildOrderRequest {
                AlgoType = WooXHelper.IsTakeProfit(r) ? WooXAlgoOrderType.TakeProfit : WooXAlgoOrderType.StopLoss,
                Side = WooXHelper.ToWooXSide(r.Side),
                TriggerPrice = r.TriggerPrice.IsNanOrDefault() ? r.Price : r.TriggerPrice
            }).ToArray();
            var request = WooXOrderRequest.CreatePositionalSlTp(symbol, childOrders);
            // In hedge mode the position side comes from the first child's side. It is flipped
            // when the request is reduce-only.
            if (wooXAccount.PositionMode == WooXAccountPositionMode.Hedge)
            {
                var sides = childOrders.Select(c => c.Side);
                var firstSide = sides == null ? (WooXSide?)null : sides.FirstOrDefault();
                if (request.ReduceOnly.GetValueOrDefault())
                {
                    request.PositionMode = WooXHelper.Opposite(WooXHelper.ToPositionSide(firstSide));
                }
                else
                {
                    request.PositionMode = WooXHelper.ToPositionSide(firstSide);
                }
            }

            var response = apiClient.PlaceOrder(request, token);
            if (response.IsSuccess)
            {
                return TradingOperationResult.CreateSuccess(parameters.RequestId, response.OrderId);
            }

            return TradingOperationResult.CreateError(parameters.RequestId, response.FormattedError);
        }

        /// <summary>
        /// Builds a request for each supported order type, then applies the reduce-only, iceberg
        /// and tag settings and the hedge-mode position side. An unknown order type id returns an
        /// error before anything is sent.
        /// </summary>
        private TradingOperationResult PlaceRegularOrder(PlaceOrderRequestParameters parameters, WooXSymbol symbol)
        {
            var additionalParameters = parameters.AdditionalParameters;
            WooXOrderRequest request;
            var orderTypeId = parameters.OrderTypeId;
            if (orderTypeId == WooXStrings.MarketOrderType() || orderTypeId == WooXStrings.StopOrderType())
            {
                if (parameters.OrderTypeId == WooXStrings.MarketOrderType())
                {
                    request = WooXOrderRequest.CreateMarket(symbol, WooXHelper.ToWooXSide(parameters.Side));
                }
                else
                {
                    request = WooXOrderRequest.CreateStopMarket(symbol, parameters.TriggerPrice, WooXHelper.ToWooXSide(parameters.Side));
                }

                // A market or stop buy on a crypto symbol outside spot-margin mode is sent as a
                // quote amount rather than a quantity. The amount is the quantity times the
                // current ask, so 0.5 at an ask of 30000 is sent as 15000. The order fails if no
                // ask price is cached.
                if (wooXAccount.AccountMode.GetValueOrDefault() != WooXAccountMode.SpotMagin && symbol.SymbolType == WooXSymbolType.Crypto && parameters.Side == Side.Buy)
                {
                    if (!apiClient.TryGetQuote(symbol, out var quote) || !quote.AskPrice.HasValue)
                    {
                        return TradingOperationResult.CreateError(parameters.RequestId, WooXStrings.NoAskPrice());
                    }

                    request.OrderAmount = parameters.Quantity * quote.AskPrice.Value;
                }
                else
                {
                    request.OrderQuantity = parameters.Quantity;
                }
            }
            else if (orderTypeId == WooXStrings.LimitOrderType() || orderTypeId == WooXStrings.StopLimitOrderType())
            {
                // postOnly stays false when the setting is absent, and it is combined with
                // TimeInForce into the exchange order type.
                additionalParameters.TryGetVisibleValue<bool>(WooXStrings.PostOnly(), out bool postOnly);
                if (parameters.OrderTypeId == WooXStrings.LimitOrderType())
                {
                    request = WooXOrderRequest.CreateLimit(symbol, parameters.Price, parameters.Quantity, WooXHelper.ToWooXSide(parameters.Side), WooXHelper.ToWooXOrderType(parameters.TimeInForce, postOnly));
                }
                else
                {
                    request = WooXOrderRequest.CreateStopLimit(symbol, parameters.Price, parameters.TriggerPrice, parameters.Quantity, WooXHelper.ToWooXSide(parameters.Side), WooXHelper.ToWooXOrderType(parameters.TimeInForce, postOnly));
                }
            }
            else if (orderTypeId == WooXStrings.TrailingStopOrderType())
            {
                // The activation price is optional; without it the trailing stop is sent with a
                // null activation price.
                double? activationPrice = null;
                if (additionalParameters.TryGetVisibleValue<double>(WooXStrings.ActivationPrice(), out double activationValue))
                {
                    activationPrice = activationValue;
                }

                // The callback value is the offset in ticks times the tick size, computed in
                // decimal: 3 ticks of 0.1 give exactly 0.3 instead of the double product
                // 0.30000000000000004. TryCreateAlgoOpenOrder divides the same way to get back to
                // ticks.
                double callbackValue = (double)((decimal)parameters.TrailOffset * (decimal)symbol.QuoteTick.Value);
                request = WooXOrderRequest.CreateTrailingStop(symbol, WooXHelper.ToWooXSide(parameters.Side), callbackValue, parameters.Quantity, activationPrice);
            }
            else
            {
                // The localized message is used as a format string with the unsupported order type
                // id.
                return TradingOperationResult.CreateError(parameters.RequestId, string.Format(loc._(WooXStrings.OrderTypeNotSupported(), null, WooXStrings.LocalizationCategory()), parameters.OrderTypeId));
            }

            if (additionalParameters.TryGetVisibleValue<bool>(WooXStrings.ReduceOnly(), out bool reduceOnly))
            {
                request.ReduceOnly = reduceOnly;
            }

            // The visible quantity is sent only when the iceberg flag is set and true and a
            // visible quantity value exists.
            if (additionalParameters.TryGetVisibleValue<bool>(WooXStrings.Iceberg(), out bool iceberg) && iceberg && additionalParameters.TryGetVisibleValue<double>(WooXStrings.VisibleQuantity(), out double visibleQuantity))
            {
                request.VisibleQuantity = visibleQuantity;
            }

            // An explicit order tag setting takes precedence over the request comment.
            if (additionalParameters.TryGetVisibleValue<string>(WooXStrings.OrderTag(), out string orderTag) && !string.IsNullOrEmpty(orderTag))
            {
                request.OrderTag = orderTag;
            }
            else if (!string.IsNullOrEmpty(parameters.Comment))
            {
                request.OrderTag = parameters.Comment;
            }

            // In hedge mode the position side follows the order side, and reduce-only orders
            // target the opposite side, as in PlacePositionalOrder.
            if (wooXAccount.PositionMode == WooXAccountPositionMode.Hedge)
            {
                if (request.ReduceOnly.GetValueOrDefault())
                {
                    request.PositionMode = WooXHelper.Opposite(WooXHelper.ToPositionSide(request.Side));
                }
                else
                {
                    request.PositionMode = WooXHelper.ToPositionSide(request.Side);
                }
            }

            var response = apiClient.PlaceOrder(request, parameters.CancellationToken);
            if (response.IsSuccess)
            {
                return TradingOperationResult.CreateSuccess(parameters.RequestId, response.OrderId);
            }

            return TradingOperationResult.CreateError(parameters.RequestId, response.FormattedError);
        }

        public override TradesHistoryMetadata GetTradesMetadata()
        {
            // Lets the platform keep fetched trades locally.
            return new TradesHistoryMetadata {
                AllowLocalStorage = true
            };
        }

        /// <summary>
        /// Reports progress 0, passes the client's progress through, then reports 100 even when an
        /// error occurred. On error a refuse ticket is pushed and an empty list is returned. Trades
        /// with unknown symbols are dropped by TryCreateTrade.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var trades = new List<MessageTrade>();
            parameters.Progress?.Report(0f);
            var history = apiClient.GetTradesHistory(parameters.From, parameters.To, progress => parameters.Progress?.Report(progress.ProgressPercent), parameters.CancellationToken, out string error);
            parameters.Progress?.Report(100f);
            if (!string.IsNullOrEmpty(error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                return trades;
            }

            foreach (var trade in history)
            {
                if (TryCreateTrade(trade, out var messageTrade))
                {
                    trades.Add(messageTrade);
                }
            }

            return trades;
        }

        /// <summary>
        /// Splits progress in half: regular orders map to 0-50 and algo orders to 50-100, so 40
        /// percent through the algo fetch reports 70. A regular-order error returns an empty list.
        /// An algo-order error returns the regular rows gathered so far, and in both cases no final
        /// 100 is reported.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var ordersHistory = new List<MessageOrderHistory>();
            parameters.Progress?.Report(0f);
            var orders = apiClient.GetOrdersHistory(parameters.From, parameters.To, progress => parameters.Progress?.Report(progress.ProgressPercent / 2f), parameters.CancellationToken, out string error);
            if (!string.IsNullOrEmpty(error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                return ordersHistory;
            }

            foreach (var order in orders)
            {
                if (TryCreateRegularOpenOrder(order, out var openOrder))
                {
                    ordersHistory.Add(new MessageOrderHistory(openOrder));
                }
            }

            parameters.Progress?.Report(50f);
            var algoOrders = apiClient.GetAlgoOrdersHistory(parameters.From, parameters.To, progress => parameters.Progress?.Report(50f + progress.ProgressPercent / 2f), parameters.CancellationToken, out error);
            if (!string.IsNullOrEmpty(error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                return ordersHistory;
            }

            // Algo history goes straight to TryCreateAlgoOpenOrder, so positional SL/TP parents
            // are skipped and their children are not expanded here.
            foreach (var algoOrder in algoOrders)
            {
                if (TryCreateAlgoOpenOrder(algoOrder, out var algoOpenOrder))
                {
                    ordersHistory.Add(new MessageOrderHistory(algoOpenOrder));
                }
            }

            parameters.Progress?.Report(100f);
            return ordersHistory;
        }

        /// <summary>
        /// Report ids 20 and 10 must match the cases in GenerateReport. The internal transfers
        /// report is always offered. Both date settings default to default(DateTime), which the
        /// generators treat as not set.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            var reportTypes = new List<MessageReportType> {
                new MessageReportType {
                    Id = 20,
                    Name = WooXStrings.InternalTransfersReportName(),
                    Parameters = new List<SettingItem> {
                        new SettingItemDateTime(WooXStrings.From(), default(DateTime), 0),
                        new SettingItemDateTime(WooXStrings.To(), default(DateTime), 0)
                    }
                }
            };
            // The asset history report is offered only when descriptions exist for all three enums
            // and the base has at least one balance token. Each selector defaults to its first
            // item.
            if (WooXSettingsHelper.TryGetDescriptions<WooXAssetHistoryType>(out var types) && WooXSettingsHelper.TryGetDescriptions<WooXAssetHistoryTokenSide>(out var tokenSides) && WooXSettingsHelper.TryGetDescriptions<WooXAssetHistoryStatus>(out var statuses) && BalanceTokens.Count > 0)
            {
                var tokenNames = BalanceTokens.Values.Select(t => t.BalanceToken).ToList();
                reportTypes.Add(new MessageReportType {
                    Id = 10,
                    Name = WooXStrings.AssetHistoryReportName(),
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemSelector(WooXStrings.TokenSetting(), tokenNames.FirstOrDefault(), tokenNames, 0) { Text = loc._(WooXStrings.TokenTitle(), null, WooXStrings.LocalizationCategory()) },
                        new SettingItemSelector(WooXStrings.HistoryType(), types.FirstOrDefault(), types, 0) { Text = loc._(WooXStrings.HistoryType(), null, WooXStrings.LocalizationCategory()) },
                        new SettingItemSelector(WooXStrings.TokenSideSetting(), tokenSides.FirstOrDefault(), tokenSides, 0) { Text = loc._(WooXStrings.TokenSideTitle(), null, WooXStrings.LocalizationCategory()) },
                        new SettingItemSelector(WooXStrings.HistoryStatus(), statuses.FirstOrDefault(), statuses, 0) { Text = loc._(WooXStrings.HistoryStatus(), null, WooXStrings.LocalizationCategory()) },
                        new SettingItemDateTime(WooXStrings.From(), default(DateTime), 0),
                        new SettingItemDateTime(WooXStrings.To(), default(DateTime), 0)
                    }
                });
            }

            return reportTypes;
        }

        /// <summary>
        /// Ids 10 and 20 are the ones declared in GetReportsMetaData; any other id is handled by
        /// the base.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters request)
        {
            Report report;
            switch (request.ReportType.Id)
            {
            case 10:
                report = GenerateAssetHistoryReport(request);
                break;
            case 20:
                report = GenerateInternalTransfersReport(request);
                break;
            default:
                report = base.GenerateReport(request);
                break;
            }

            return report;
        }

        /// <summary>
        /// Columns and cells are both added positionally, so the fifteen AddColumn calls and the
        /// fifteen AddCell calls in the loop must stay in the same order. It returns only the
        /// header when a date is unset, when a selector text does not parse back to its enum, or
        /// when the call fails.
        /// </summary>
        private Report GenerateAssetHistoryReport(ReportRequestParameters request)
        {
            var report = new Report();
            report.AddColumn(loc.key(WooXStrings.ColumnId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnExternalId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnAppId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnTxId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnToken()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnTarget()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnSource()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.HistoryType()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.TokenSideTitle()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.HistoryStatus()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnAmount()), ComparingType.Double);
            report.AddColumn(loc.key(WooXStrings.ColumnFeeToken()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnFeeAmount()), ComparingType.Double);
            report.AddColumn(loc.key(WooXStrings.ColumnCreatedTime()), ComparingType.DateTime);
            report.AddColumn(loc.key(WooXStrings.ColumnUpdatedTime()), ComparingType.DateTime);
            var settings = request.ReportType.Settings;
            var token = request.CancellationToken;
            string balanceToken = settings.GetValue<string>(WooXStrings.TokenSetting());
            string typeValue = settings.GetValue<string>(WooXStrings.HistoryType());
            string tokenSideValue = settings.GetValue<string>(WooXStrings.TokenSideSetting());
            string statusValue = settings.GetValue<string>(WooXStrings.HistoryStatus());
            DateTime from = settings.GetValue<DateTime>(WooXStrings.From());
            DateTime to = settings.GetValue<DateTime>(WooXStrings.To());
            if (from == default(DateTime) || to == default(DateTime))
            {
                return report;
            }

            // The selector values are descriptions, so they are parsed back to enum values with
            // TryParseDescription.
            if (!typeValue.TryParseDescription<WooXAssetHistoryType>(out var type) || !tokenSideValue.TryParseDescription<WooXAssetHistoryTokenSide>(out var tokenSide) || !statusValue.TryParseDescription<WooXAssetHistoryStatus>(out var status))
            {
                return report;
            }

            var rows = apiClient.GetAssetHistory(balanceToken, type, tokenSide, status, from, to, token, out string error);
            if (!string.IsNullOrEmpty(error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(WooXStrings.AssetHistoryErrorTitle(), error));
                return report;
            }

            foreach (var item in rows)
            {
                var reportRow = new ReportRow();
                reportRow.AddCell(item.Id);
                reportRow.AddCell(item.ExternalId);
                reportRow.AddCell(item.AppId);
                reportRow.AddCell(item.TxId);
                reportRow.AddCell(item.Token);
                reportRow.AddCell(item.Target);
                reportRow.AddCell(item.Source);
                reportRow.AddCell(item.Type);
                reportRow.AddCell(item.TokenSide);
                reportRow.AddCell(item.Status);
                // Missing amounts show as 0 and missing times as DateTime.MinValue, so every row
                // keeps one cell per column.
                reportRow.AddCell(item.Amount ?? 0.0);
                reportRow.AddCell(item.FeeToken);
                reportRow.AddCell(item.FeeAmount ?? 0.0);
                reportRow.AddCell(item.CreatedTime ?? DateTime.MinValue);
                reportRow.AddCell(item.UpdatedTime ?? DateTime.MinValue);
                report.Rows.Add(reportRow);
            }

            return report;
        }

        /// <summary>
        /// Ten columns matched by ten cells per row in the same order. It returns only the header
        /// when either date is unset or the call fails.
        /// </summary>
        private Report GenerateInternalTransfersReport(ReportRequestParameters request)
        {
            var report = new Report();
            report.AddColumn(loc.key(WooXStrings.ColumnId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnToken()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.HistoryStatus()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnAmount()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnFromAppId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnToAppId()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnFromUser()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnToUser()), ComparingType.String);
            report.AddColumn(loc.key(WooXStrings.ColumnCreatedTime()), ComparingType.DateTime);
            report.AddColumn(loc.key(WooXStrings.ColumnUpdatedTime()), ComparingType.DateTime);
            var settings = request.ReportType.Settings;
            var token = request.CancellationToken;
            DateTime from = settings.GetValue<DateTime>(WooXStrings.From());
            DateTime to = settings.GetValue<DateTime>(WooXStrings.To());
            if (from == default(DateTime) || to == default(DateTime))
            {
                return report;
            }

            var rows = apiClient.GetInternalTransfers(from, to, token, out string error);
            if (!string.IsNullOrEmpty(error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(WooXStrings.InternalTransfersErrorTitle(), error));
                return report;
            }

            foreach (var transfer in rows)
            {
                var reportRow = new ReportRow();
                reportRow.AddCell(transfer.Id);
                reportRow.AddCell(transfer.Token);
                reportRow.AddCell(transfer.Status);
                reportRow.AddCell(transfer.Amount ?? 0.0);
                reportRow.AddCell(transfer.FromAppId);
                reportRow.AddCell(transfer.ToAppId);
                reportRow.AddCell(transfer.FromUser);
                reportRow.AddCell(transfer.ToUser);
                reportRow.AddCell(transfer.CreatedTime ?? DateTime.MinValue);
                reportRow.AddCell(transfer.UpdatedTime ?? DateTime.MinValue);
                report.Rows.Add(reportRow);
            }

            return report;
        }

        /// <summary>
        /// Value-changed handler for the account-mode editor built in TryCreateAccount. It parses
        /// the chosen description, does nothing if the mode is unchanged, and calls the API with a
        /// 30-second timeout. The cached account is not changed here; the new mode arrives through
        /// OnAccountUpdate after the manager refresh.
        /// </summary>
        private void OnAccountModeChanged(SettingItem item)
        {
            if (!(item.Value is string value) || !value.TryParseDescription<WooXAccountMode>(out var accountMode))
            {
                return;
            }

            if (wooXAccount.AccountMode == accountMode)
            {
                return;
            }

            using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
            {
                // A ticket is pushed only when the call fails with a message; a failure with an
                // empty error still goes on to refresh.
                if (!apiClient.SetAccountMode(accountMode, cts.Token, out string error) && !string.IsNullOrEmpty(error))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    return;
                }

                accountManager.Refresh();
            }
        }

        /// <summary>
        /// Same flow as OnAccountModeChanged for the position-mode editor, parsing the chosen text
        /// through the enum's DescriptionAttribute.
        /// </summary>
        private void OnPositionModeChanged(SettingItem item)
        {
            if (!(item.Value is string value) || !value.TryParseEnum<WooXAccountPositionMode, DescriptionAttribute>(attribute => attribute.Description, out var positionMode))
            {
                return;
            }

            if (wooXAccount.PositionMode == positionMode)
            {
                return;
            }

            using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
            {
                if (!apiClient.SetPositionMode(positionMode, cts.Token, out string error) && !string.IsNullOrEmpty(error))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    return;
                }

                accountManager.Refresh();
            }
        }

        /// <summary>
        /// The spot and futures editors share ChangeLeverage and differ only in the cached value
        /// the new choice is compared against.
        /// </summary>
        private void OnSpotLeverageChanged(SettingItem item)
        {
            ChangeLeverage(item, wooXAccount.SpotLeverage.Value);
        }

        private void OnFuturesLeverageChanged(SettingItem item)
        {
            ChangeLeverage(item, wooXAccount.FuturesLeverage.Value);
        }

        /// <summary>
        /// Parses the chosen leverage text and skips the call when it equals the current value
        /// exactly. Both editors send the same SetLeverage call with a 30-second timeout, then
        /// refresh the account manager so the change comes back through OnAccountUpdate.
        /// </summary>
        private void ChangeLeverage(SettingItem item, double currentLeverage)
        {
            if (!(item.Value is string value) || !WooXHelper.TryParseLeverage(value, out double leverage))
            {
                return;
            }

            if (currentLeverage == leverage)
            {
                return;
            }

            using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
            {
                if (!apiClient.SetLeverage(leverage, cts.Token, out string error) && !string.IsNullOrEmpty(error))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    return;
                }

                accountManager.Refresh();
            }
        }

        private void OnOrderUpdate(WooXExecutionReport report)
        {
            ProcessOrderUpdate(report);
        }

        private void OnAlgoOrderUpdate(WooXAlgoOrder algoOrder)
        {
            ProcessOrderUpdate(algoOrder);
        }

        /// <summary>
        /// Shared by execution reports and algo updates. It keeps openOrders and the position SL/TP
        /// entries in step with the order status and pushes platform messages. Close-order messages
        /// are pushed inside the switch, while the open-order and history messages are pushed after
        /// it. So for a final fill the close message goes out before the history record. A null
        /// status throws at Status.Value, and an unlisted status throws an ArgumentException.
        /// </summary>
        private void ProcessOrderUpdate(IWooXOrder order)
        {
            MessageOpenOrder openOrderMessage = null;
            MessageOrderHistory historyMessage = null;
            var status = order.Status.Value;
            switch (status)
            {
            case WooXOrderStatus.New:
            case WooXOrderStatus.Replaced:
                // New and Replaced both overwrite the cache entry under the order id, so a replace
                // updates the existing order rather than adding one.
                if (TryCreateOpenOrder(order, out var newOrder))
                {
                    openOrders[newOrder.OrderId] = newOrder;
                    openOrderMessage = newOrder;
                    historyMessage = new MessageOrderHistory(newOrder);
                    if (newOrder.PositionId != null)
                    {
                        RegisterPositionOrder(newOrder);
                    }
                }

                break;
            case WooXOrderStatus.PartialFilled:
            case WooXOrderStatus.Filled:
                // The trade is pushed before the order checks, so a fill still yields a trade even
                // if the order cannot be converted below.
                if (order is IWooXExecution execution && TryCreateTrade(execution, out var trade))
                {
                    PushMessage(trade);
                }

                if (!TryCreateOpenOrder(order, out var filledOrder))
                {
                    return;
                }

                // A full fill removes the order; a partial fill keeps it cached with the updated
                // filled quantity.
                if (order.Status.GetValueOrDefault() == WooXOrderStatus.Filled)
                {
                    historyMessage = new MessageOrderHistory(filledOrder);
                    PushMessage(new MessageCloseOrder { OrderId = filledOrder.OrderId });
                    openOrders.Remove(order.OrderId);
                    if (filledOrder.PositionId != null)
                    {
                        UnregisterPositionOrder(filledOrder);
                    }
                }
                else
                {
                    openOrders[filledOrder.OrderId] = filledOrder;
                    openOrderMessage = filledOrder;
                    historyMessage = new MessageOrderHistory(filledOrder);
                    if (filledOrder.PositionId != null)
                    {
                        RegisterPositionOrder(filledOrder);
                    }
                }

                break;
            case WooXOrderStatus.Cancelled:
            case WooXOrderStatus.Rejected:
                // Cancelled and rejected orders are both treated as closed, with a history record
                // and a close message.
                if (!TryCreateOpenOrder(order, out var closedOrder))
                {
                    return;
                }

                historyMessage = new MessageOrderHistory(closedOrder);
                PushMessage(new MessageCloseOrder { OrderId = closedOrder.OrderId });
                openOrders.Remove(order.OrderId);
                if (closedOrder.PositionId != null)
                {
                    UnregisterPositionOrder(closedOrder);
                }

                break;
            default:
                throw new ArgumentException($"{WooXStrings.UnknownOrderStatus()}{order.Status}");
            }

            if (openOrderMessage != null)
            {
                PushMessage(openOrderMessage);
            }

            if (historyMessage != null)
            {
                PushMessage(historyMessage);
            }
        }

        /// <summary>
        /// The cache decides whether an update is new: an open update is pushed only if TryUpdate
        /// accepts it, and a close is pushed only if a cached position was removed.
        /// </summary>
        private void OnPositionUpdate(WooXPositionUpdate position)
        {
            if (position.IsOpened)
            {
                if (positionsCache.TryUpdate(position) && TryCreateOpenPosition(position, out var openPosition))
                {
                    PushMessage(openPosition);
                }
            }
            else if (positionsCache.TryRemove(position))
            {
                PushMessage(new MessageClosePosition { PositionId = position.Id });
            }
        }

        /// <summary>
        /// Compares each incoming field with the cached snapshot, copies any change, pushes an info
        /// ticket per change, and finally pushes the account once if anything changed. Account mode
        /// is compared first, so the leverage branch below already sees the new mode.
        /// </summary>
        private void OnAccountUpdate(WooXAccountInfo accountInfo)
        {
            bool changed = false;
            if (wooXAccount.AccountMode != accountInfo.AccountMode)
            {
                changed = true;
                wooXAccount.AccountMode = accountInfo.AccountMode;
                PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.AccountModeChangedTitle(), string.Concat(WooXStrings.AccountModeChangedText(), wooXAccount.AccountMode.Value.GetDescription(), WooXStrings.MessageSuffix())));
            }

            // Position mode is compared only when the update carries one, so an update without it
            // keeps the cached mode.
            if (accountInfo.PositionMode.HasValue && wooXAccount.PositionMode != accountInfo.PositionMode)
            {
                changed = true;
                wooXAccount.PositionMode = accountInfo.PositionMode;
                PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.PositionModeChangedTitle(), string.Concat(WooXStrings.PositionModeChangedText(), wooXAccount.PositionMode.Value.GetDescription(), WooXStrings.MessageSuffix())));
            }

            if (accountInfo.SpotLeverage.HasValue)
            {
                // In spot-futures mode the incoming spot leverage is stored as the futures
                // leverage, the same mapping Connect uses; otherwise it updates the spot leverage.
                if (wooXAccount.AccountMode.GetValueOrDefault() == WooXAccountMode.SpotFutures)
                {
                    if (wooXAccount.FuturesLeverage != accountInfo.SpotLeverage)
                    {
                        changed = true;
                        wooXAccount.FuturesLeverage = accountInfo.SpotLeverage;
                        PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.FuturesLeverageChangedTitle(), string.Concat(WooXStrings.FuturesLeverageChangedText(), WooXHelper.FormatLeverage(wooXAccount.FuturesLeverage.Value), WooXStrings.MessageSuffix())));
                        AccountStateChanged?.Invoke();
                    }
                }
                else if (wooXAccount.SpotLeverage != accountInfo.SpotLeverage)
                {
                    changed = true;
                    wooXAccount.SpotLeverage = accountInfo.SpotLeverage;
                    PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.SpotLeverageChangedTitle(), string.Concat(WooXStrings.SpotLeverageChangedText(), WooXHelper.FormatLeverage(wooXAccount.SpotLeverage.Value), WooXStrings.MessageSuffix())));
                    AccountStateChanged?.Invoke();
                }
            }

            // Fee rates are compared including nulls, so an update without a rate clears the
            // cached one and still counts as a change.
            if (wooXAccount.SpotMakerFeeRate != accountInfo.SpotMakerFeeRate)
            {
                changed = true;
                wooXAccount.SpotMakerFeeRate = accountInfo.SpotMakerFeeRate;
                PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.SpotFeeChangedTitle(), $"{WooXStrings.MakerFeeChangedText()}{wooXAccount.SpotMakerFeeRate}{WooXStrings.MessageSuffix()}"));
            }

            if (wooXAccount.SpotTakerFeeRate != accountInfo.SpotTakerFeeRate)
            {
                changed = true;
                wooXAccount.SpotTakerFeeRate = accountInfo.SpotTakerFeeRate;
                PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.SpotFeeChangedTitle(), $"{WooXStrings.TakerFeeChangedText()}{wooXAccount.SpotTakerFeeRate}{WooXStrings.MessageSuffix()}"));
            }

            if (wooXAccount.FuturesMakerFeeRate != accountInfo.FuturesMakerFeeRate)
            {
                changed = true;
                wooXAccount.FuturesMakerFeeRate = accountInfo.FuturesMakerFeeRate;
                PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.FuturesFeeChangedTitle(), $"{WooXStrings.MakerFeeChangedText()}{wooXAccount.FuturesMakerFeeRate}{WooXStrings.MessageSuffix()}"));
            }

            if (wooXAccount.FuturesTakerFeeRate != accountInfo.FuturesTakerFeeRate)
            {
                changed = true;
                wooXAccount.FuturesTakerFeeRate = accountInfo.FuturesTakerFeeRate;
                PushMessage(MessageDealTicket.CreateInfoDealTicket(WooXStrings.FuturesFeeChangedTitle(), $"{WooXStrings.TakerFeeChangedText()}{wooXAccount.FuturesTakerFeeRate}{WooXStrings.MessageSuffix()}"));
            }

            if (changed && TryCreateAccount(wooXAccount, out var cryptoAccount))
            {
                PushMessage(cryptoAccount);
            }
        }

        /// <summary>
        /// The update's content is not read; the manager reloads all balances, and changes come
        /// back through OnBalanceChanged.
        /// </summary>
        private void OnBalanceUpdate(WooXBalanceUpdate balanceUpdate)
        {
            balancesManager.Refresh();
        }

        /// <summary>
        /// Every five seconds, with a 30-second timeout: fetches all tickers, feeds close prices
        /// into the cross-rate cache and mark prices into cached positions, then re-pushes balances
        /// and the account. The try/catch keeps an exception inside the timer callback from
        /// escaping; it is logged at verbose level instead.
        /// </summary>
        private void OnTimerTick(object state)
        {
            try
            {
                using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(30)))
                {
                    var tickers = ((IWooXTickersProvider)apiClient).GetTickers(cts.Token, out string error);
                    if (!string.IsNullOrEmpty(error))
                    {
                        // A ticker error is only logged, and the balances and account are not
                        // re-pushed on that tick.
                        TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(WooXStrings.TickersRefreshError() + error, LoggingLevel.Verbose, ConnectionName);
                    }
                    else
                    {
                        foreach (var ticker in tickers)
                        {
                            if (Symbols.TryGetValue(ticker.Symbol, out var symbol))
                            {
                                // Each known symbol contributes its base/quote close price, which
                                // lets TryGetCrossRate value tokens in USD and BTC.
                                crossRateCache.ProcessPrice(symbol.BaseAsset, symbol.QuoteAsset, ticker.ClosePrice.Value);
                            }

                            // Positions are looked up by the ticker's symbol; CalculatePnL uses
                            // the mark price stored here.
                            if (positionsCache.TryGetPosition(ticker.Symbol, out var position))
                            {
                                position.MarkPrice = ticker.MarkPrice;
                            }
                        }

                        // Balances are rebuilt before the account because TryCreateAssetBalances
                        // writes each balance's USD total, which TryCreateAccount then sums into
                        // the account balance.
                        foreach (var balance in balancesManager.Balances.Values)
                        {
                            if (TryCreateAssetBalances(balance, out var assetBalance))
                            {
                                PushMessage(assetBalance);
                            }
                        }

                        if (TryCreateAccount(wooXAccount, out var cryptoAccount))
                        {
                            PushMessage(cryptoAccount);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, WooXStrings.TickersRefreshError(), LoggingLevel.Verbose, ConnectionName);
            }
        }

        /// <summary>
        /// Pushes the rebuilt balance and raises AccountStateChanged even if the balance could not
        /// be converted.
        /// </summary>
        private void OnBalanceChanged(WooXBalance balance)
        {
            if (TryCreateAssetBalances(balance, out var assetBalance))
            {
                PushMessage(assetBalance);
            }

            AccountStateChanged?.Invoke();
        }

        /// <summary>
        /// Builds the account message with editable mode and leverage items and read-only fee
        /// items. The null check is on the field, and every caller passes that same field. One-way
        /// position mode maps to one position per symbol; any other or missing mode maps to one
        /// position per side.
        /// </summary>
        private bool TryCreateAccount(WooXAccount accountInfo, out MessageCryptoAccount cryptoAccount)
        {
            cryptoAccount = null;
            if (wooXAccount == null)
            {
                return false;
            }

            cryptoAccount = new MessageCryptoAccount {
                AccountId = accountInfo.Id,
                AccountName = accountInfo.Alias,
                NettingType = accountInfo.PositionMode.GetValueOrDefault() == WooXAccountPositionMode.OneWay ? NettingType.OnePositionPerSymbol : NettingType.OnePositionPerSide,
                AssetId = WooXStrings.UsdAsset(),
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
            };
            // The account-mode editor is added only when a mode is known and its enum descriptions
            // are available. Its ValueChanged handler sends the chosen mode to the API.
            if (accountInfo.AccountMode.HasValue && WooXSettingsHelper.TryGetDescriptions<WooXAccountMode>(out var accountModes))
            {
                var accountModeDescription = accountInfo.AccountMode.HasValue ? accountInfo.AccountMode.GetValueOrDefault().GetDescription() : null;
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.AccountModeInfoId(),
                    DataType = ComparingType.String,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.AccountSettingsGroup(),
                    NameKey = loc.key(WooXStrings.AccountModeTitle()),
                    ToolTipKey = loc.key(WooXStrings.AccountModeTitle()),
                    SortIndex = 1000,
                    Value = accountModeDescription,
                    EditingInfo = new EditingInfo {
                        SettingItem = new SettingItemSelector(WooXStrings.AccountModeSetting(), accountModeDescription, accountModes, 0),
                        ValueChanged = OnAccountModeChanged
                    },
                    Hidden = false
                });
            }

            if (accountInfo.PositionMode.HasValue && WooXSettingsHelper.TryGetDescriptions<WooXAccountPositionMode>(out var positionModes))
            {
                var positionModeDescription = accountInfo.PositionMode.HasValue ? accountInfo.PositionMode.GetValueOrDefault().GetDescription() : null;
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.PositionModeInfoId(),
                    DataType = ComparingType.String,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.AccountSettingsGroup(),
                    NameKey = loc.key(WooXStrings.PositionModeTitle()),
                    ToolTipKey = loc.key(WooXStrings.PositionModeTitle()),
                    SortIndex = 1000,
                    Value = positionModeDescription,
                    EditingInfo = new EditingInfo {
                        SettingItem = new SettingItemSelector(WooXStrings.PositionModeSetting(), positionModeDescription, positionModes, 0),
                        ValueChanged = OnPositionModeChanged
                    },
                    Hidden = false
                });
            }

            // Spot leverage is shown only in spot-margin mode; the futures item below is shown
            // only in spot-futures mode.
            if (accountInfo.SpotLeverage.HasValue)
            {
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.SpotLeverageInfoId(),
                    DataType = ComparingType.String,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.SpotGroup(),
                    NameKey = loc.key(WooXStrings.LeverageTitle()),
                    ToolTipKey = loc.key(WooXStrings.LeverageTitle()),
                    SortIndex = 20,
                    Value = WooXHelper.FormatLeverage(accountInfo.SpotLeverage.Value),
                    EditingInfo = new EditingInfo {
                        SettingItem = new SettingItemSelector(WooXStrings.SpotLeverageSetting(), WooXHelper.FormatLeverage(accountInfo.SpotLeverage.Value), WooXSettingsHelper.GetAllowedFormattedSpotLeverage, 0),
                        ValueChanged = OnSpotLeverageChanged
                    },
                    Visible = wooXAccount.AccountMode.GetValueOrDefault() == WooXAccountMode.SpotMagin
                });
            }

            // Fee rates are shown divided by 100, so a stored 5 is shown as 0.05; CalculatePnL
            // divides the taker rate by 10000 instead.
            if (accountInfo.SpotMakerFeeRate.HasValue)
            {
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.SpotMakerFeeInfoId(),
                    DataType = ComparingType.Double,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.SpotGroup(),
                    NameKey = loc.key(WooXStrings.MakerFeeTitle()),
                    ToolTipKey = loc.key(WooXStrings.MakerFeeTitle()),
                    SortIndex = 20,
                    Value = accountInfo.SpotMakerFeeRate.Value / 100.0
                });
            }

            if (accountInfo.SpotTakerFeeRate.HasValue)
            {
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.SpotTakerFeeInfoId(),
                    DataType = ComparingType.Double,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.SpotGroup(),
                    NameKey = loc.key(WooXStrings.TakerFeeTitle()),
                    ToolTipKey = loc.key(WooXStrings.TakerFeeTitle()),
                    SortIndex = 20,
                    Value = accountInfo.SpotTakerFeeRate.Value / 100.0
                });
            }

            if (accountInfo.FuturesLeverage.HasValue)
            {
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.FuturesLeverageInfoId(),
                    DataType = ComparingType.String,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.FuturesGroup(),
                    NameKey = loc.key(WooXStrings.LeverageTitle()),
                    ToolTipKey = loc.key(WooXStrings.LeverageTitle()),
                    SortIndex = 20,
                    Value = WooXHelper.FormatLeverage(accountInfo.FuturesLeverage.Value),
                    EditingInfo = new EditingInfo {
                        SettingItem = new SettingItemSelector(WooXStrings.FuturesLeverageSetting(), WooXHelper.FormatLeverage(accountInfo.FuturesLeverage.Value), WooXSettingsHelper.GetAllowedFormattedFuturesLeverage, 0),
                        ValueChanged = OnFuturesLeverageChanged
                    },
                    Visible = wooXAccount.AccountMode.GetValueOrDefault() == WooXAccountMode.SpotFutures
                });
            }

            if (accountInfo.FuturesMakerFeeRate.HasValue)
            {
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.FuturesMakerFeeInfoId(),
                    DataType = ComparingType.Double,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.FuturesGroup(),
                    NameKey = loc.key(WooXStrings.MakerFeeTitle()),
                    ToolTipKey = loc.key(WooXStrings.MakerFeeTitle()),
                    SortIndex = 20,
                    Value = accountInfo.FuturesMakerFeeRate.Value / 100.0
                });
            }

            if (accountInfo.FuturesTakerFeeRate.HasValue)
            {
                cryptoAccount.AccountAdditionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.FuturesTakerFeeInfoId(),
                    DataType = ComparingType.Double,
                    FormatingType = AdditionalInfoItemFormatingType.Default,
                    GroupInfo = WooXStrings.FuturesGroup(),
                    NameKey = loc.key(WooXStrings.TakerFeeTitle()),
                    ToolTipKey = loc.key(WooXStrings.TakerFeeTitle()),
                    SortIndex = 20,
                    Value = accountInfo.FuturesTakerFeeRate.Value / 100.0
                });
            }

            // Enumerable.Sum over nullable values skips nulls, so balances not yet priced add
            // nothing, and the total is 0 when none are priced.
            var totalInUsd = balancesManager.Balances.Values.Sum(b => b.TotalInUSD);
            if (totalInUsd.HasValue)
            {
                cryptoAccount.Balance = totalInUsd.Value;
            }

            return cryptoAccount != null;
        }

        /// <summary>
        /// Dispatches on the runtime type: algo items get the algo conversion and everything else
        /// the regular conversion. A null order returns false.
        /// </summary>
        private bool TryCreateOpenOrder(IWooXOrder order, out MessageOpenOrder openOrder)
        {
            openOrder = null;
            if (order == null)
            {
                return false;
            }

            if (order is WooXAlgoOrderItem algoOrder)
            {
                return TryCreateAlgoOpenOrder(algoOrder, out openOrder);
            }

            return TryCreateRegularOpenOrder(order, out openOrder);
        }

        /// <summary>
        /// Converts an algo order, or one child of it, into an open order. Positional SL/TP parents
        /// are rejected because their children are stored instead, and unknown symbols are
        /// rejected. FillOpenOrder replaces the whole AdditionalInfoItems list, so the items added
        /// after it here must stay after that call.
        /// </summary>
        private bool TryCreateAlgoOpenOrder(WooXAlgoOrderItem algoOrder, out MessageOpenOrder openOrder)
        {
            openOrder = null;
            if (algoOrder.AlgoType.GetValueOrDefault() == WooXAlgoOrderType.PositionalSlTp)
            {
                return false;
            }

            if (!Symbols.TryGetValue(algoOrder.Symbol, out var symbol))
            {
                return false;
            }

            openOrder = new MessageOpenOrder(symbol.SymbolId) {
                OrderTypeId = WooXHelper.GetOrderTypeId(algoOrder)
            };
            FillOpenOrder(algoOrder, openOrder);

            switch (algoOrder.AlgoType)
            {
            case WooXAlgoOrderType.TakeProfit:
            case WooXAlgoOrderType.StopLoss:
                // Ordinary stop-loss and take-profit orders keep their trigger price as the
                // trigger. Only closing-position orders continue below and become position-linked.
                if (algoOrder.Type.GetValueOrDefault() != WooXOrderType.ClosePosition)
                {
                    openOrder.TriggerPrice = algoOrder.TriggerPrice.GetValueOrDefault();
                    return true;
                }

                // A closing-position order without a usable trigger price is dropped.
                if (!algoOrder.TriggerPrice.HasValue || algoOrder.TriggerPrice.Value.IsNanOrDefault())
                {
                    return false;
                }

                // A take-profit level goes into Price and a stop-loss level into TriggerPrice.
                // PlacePositionalOrder reads them back as TriggerPrice, falling back to Price.
                if (algoOrder.AlgoType == WooXAlgoOrderType.TakeProfit)
                {
                    openOrder.Price = algoOrder.TriggerPrice.GetValueOrDefault();
                }
                else
                {
                    openOrder.TriggerPrice = algoOrder.TriggerPrice.GetValueOrDefault();
                }

                // The quantity follows the cached position for the symbol, as an absolute value,
                // so a short holding of -3 becomes 3.
                if (positionsCache.TryGetPosition(algoOrder.Symbol, out var position) && position.Holding.HasValue)
                {
                    openOrder.TotalQuantity = Math.Abs(position.Holding.Value);
                }

                openOrder.PositionId = WooXPositionIdHelper.Build(symbol.SymbolId, algoOrder.PositionSide);
                // The root algo id is stored hidden. CancelOrderInternal cancels by it, and
                // RegisterPositionOrder attaches the order to the position entry under it.
                if (algoOrder.RootAlgoOrderId != null)
                {
                    openOrder.AdditionalInfoItems.Add(new AdditionalInfoItem {
                        Id = WooXStrings.RootAlgoOrderIdKey(),
                        Value = algoOrder.RootAlgoOrderId,
                        Visible = false
                    });
                }

                return true;
            case WooXAlgoOrderType.Trailing:
                if (algoOrder.CallbackValue.HasValue)
                {
                    // Converts the callback value back to ticks in decimal: a callback of 0.25
                    // with a tick of 0.01 gives 25. The displayed price sits above the extreme for
                    // buys and below it for sells, so a sell with extreme 100 and callback 2 shows
                    // 98.
                    openOrder.TrailOffset = (double)((decimal)algoOrder.CallbackValue.Value / (decimal)symbol.QuoteTick.Value);
                    openOrder.Price = algoOrder.Side == WooXSide.BUY
                        ? (algoOrder.ExtremePrice + algoOrder.CallbackValue).GetValueOrDefault()
                        : (algoOrder.ExtremePrice - algoOrder.CallbackValue).GetValueOrDefault();
                }

                // An activated trailing order triggers at its computed price; one not yet
                // activated shows its activation price as the trigger.
                if (algoOrder.IsActivated)
                {
                    openOrder.TriggerPrice = openOrder.Price;
                }
                else
                {
                    openOrder.TriggerPrice = algoOrder.ActivatedPrice.GetValueOrDefault();
                }

                // A trailing order not yet activated carries hidden flags with its activation
                // price plus a visible status item; an activated one gets only the status item.
                if (!algoOrder.IsActivated)
                {
                    openOrder.AdditionalInfoItems.Add(new AdditionalInfoItem {
                        Id = WooXStrings.TrailingNotActivated(),
                        Value = true,
                        Visible = false
                    });
                    openOrder.AdditionalInfoItems.Add(new AdditionalInfoItem {
                        Id = WooXStrings.ActivationPrice(),
                        Value = algoOrder.ActivatedPrice.Value,
                        Visible = false
                    });
                    openOrder.AdditionalInfoItems.Add(new AdditionalInfoItem {
                        Id = WooXStrings.TrailingStatus(),
                        NameKey = loc.key(WooXStrings.TrailingWaitingActivation()),
                        Value = true,
                        Visible = true
                    });
                    return true;
                }

                openOrder.AdditionalInfoItems.Add(new AdditionalInfoItem {
                    Id = WooXStrings.TrailingStatus(),
                    NameKey = loc.key(WooXStrings.TrailingActivated()),
                    Value = true,
                    Visible = true
                });
                return true;
            default:
                openOrder.TriggerPrice = algoOrder.TriggerPrice.GetValueOrDefault();
                return true;
            }
        }

        /// <summary>
        /// Returns false for unknown symbols; the order type id comes from the exchange order type.
        /// </summary>
        private bool TryCreateRegularOpenOrder(IWooXOrder order, out MessageOpenOrder openOrder)
        {
            openOrder = null;
            if (!Symbols.TryGetValue(order.Symbol, out var symbol))
            {
                return false;
            }

            openOrder = new MessageOpenOrder(symbol.SymbolId) {
                OrderTypeId = WooXHelper.GetOrderTypeId(order.Type)
            };
            FillOpenOrder(order, openOrder);
            return openOrder != null;
        }

        /// <summary>
        /// Returns false for null, closed, unpriced or unknown-symbol positions.
        /// </summary>
        private bool TryCreateOpenPosition(WooXPosition position, out MessageOpenPosition openPosition)
        {
            openPosition = null;
            if (position == null)
            {
                return false;
            }

            if (!position.IsOpened)
            {
                return false;
            }

            if (!position.AverageOpenPrice.HasValue)
            {
                return false;
            }

            if (!Symbols.TryGetValue(position.Symbol, out var symbol))
            {
                return false;
            }

            // The open price is cut toward zero to the precision CoreMath derives from the tick.
            // If that precision is 2, 123.4567 becomes 123.45; without a tick the raw average is
            // used.
            double openPrice = symbol.QuoteTick.HasValue ? Math.Round(position.AverageOpenPrice.Value, CoreMath.GetValuePrecision((decimal)symbol.QuoteTick.Value), MidpointRounding.ToZero) : position.AverageOpenPrice.Value;
            openPosition = new MessageOpenPosition(symbol.SymbolId) {
                AccountId = wooXAccount.Id,
                Side = WooXHelper.ToSide(position.Side.Value),
                Quantity = position.Quantity.GetValueOrDefault(),
                OpenPrice = openPrice,
                OpenTime = position.Time.GetValueOrDefault(),
                PositionId = position.Id
            };
            return openPosition != null;
        }

        private bool TryCreateTrade(IWooXExecution execution, out MessageTrade trade)
        {
            trade = null;
            if (execution == null)
            {
                return false;
            }

            if (!Symbols.TryGetValue(execution.Symbol, out var symbol))
            {
                return false;
            }

            // A trade history row (WooXTrade) has no order type of its own: it is kept without one.
            if (!execution.Type.HasValue && execution is not WooXTrade)
            {
                return false;
            }

            // Algo items map their type through the algo overload, other executions through their
            // order type, and anything else gets no order type id.
            string orderTypeId = execution is WooXAlgoOrderItem algoOrder ? WooXHelper.GetOrderTypeId(algoOrder) : execution.Type.HasValue ? WooXHelper.GetOrderTypeId(execution.Type) : null;

            trade = new MessageTrade {
                AccountId = wooXAccount.Id,
                SymbolId = symbol.SymbolId,
                OrderId = execution.OrderId,
                OrderTypeId = orderTypeId,
                TradeId = execution.TradeId,
                Side = WooXHelper.ToSide(execution.Side.Value),
                DateTime = execution.Time.GetValueOrDefault(),
                Price = execution.ExecutedPrice.GetValueOrDefault(),
                Quantity = execution.ExecutedQuantity.GetValueOrDefault()
            };
            // The default order tag is not copied as a comment; only custom tags appear.
            if (execution.OrderTag != WooXStrings.DefaultOrderTag())
            {
                trade.Comment = execution.OrderTag;
            }

            // The fee is set only when the execution reports one, in the execution's fee asset.
            if (execution.Fee.HasValue)
            {
                trade.Fee = new PnLItem {
                    AssetID = execution.FeeAsset,
                    Value = execution.Fee.GetValueOrDefault()
                };
            }

            return trade != null;
        }

        /// <summary>
        /// Reserved balance is total minus available, so total 10 and available 7 give 3. The USD
        /// total needs a token/USD cross rate, so 2 units at 1500 give 3000. The BTC total divides
        /// that by the BTC/USD rate, so 3000 at 60000 gives 0.05, and it stays null while the USD
        /// total is null.
        /// </summary>
        private bool TryCreateAssetBalances(WooXBalance balance, out MessageCryptoAssetBalances assetBalances)
        {
            assetBalances = null;
            if (balance == null)
            {
                return false;
            }

            assetBalances = new MessageCryptoAssetBalances {
                AccountId = wooXAccount.Id,
                AssetId = balance.Token,
                TotalBalance = balance.Holding.GetValueOrDefault(),
                AvailableBalance = balance.AvailableBalance.GetValueOrDefault()
            };
            assetBalances.ReservedBalance = assetBalances.TotalBalance - assetBalances.AvailableBalance;
            if (crossRateCache.TryGetCrossRate(balance.Token, WooXStrings.UsdAsset(), out double rate))
            {
                assetBalances.TotalInUSD = assetBalances.TotalBalance * rate;
            }

            if (crossRateCache.TryGetCrossRate(WooXStrings.BtcAsset(), WooXStrings.UsdAsset(), out rate))
            {
                assetBalances.TotalInBTC = assetBalances.TotalInUSD / rate;
            }

            // The USD value is also written back onto the manager's balance, which
            // TryCreateAccount sums for the account balance.
            balance.TotalInUSD = assetBalances.TotalInUSD;
            return assetBalances != null;
        }

        /// <summary>
        /// Futures and swap symbols get calculators that read this instance through its provider
        /// and cache interfaces; other symbol types get null.
        /// </summary>
        private IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
        {
            if (symbol.SymbolType == SymbolType.Futures)
            {
                return new WooXFuturesBalanceCalculator(this);
            }

            if (symbol.SymbolType == SymbolType.Swap)
            {
                return new WooXSwapBalanceCalculator(this);
            }

            return null;
        }

        /// <summary>
        /// Copies the common order fields and rebuilds the additional info list from scratch. Price
        /// falls back to the average fill price and total quantity to the executed quantity when
        /// the order has none, both after WooXHelper.Normalize. The info ids match the setting keys
        /// PlaceRegularOrder reads.
        /// </summary>
        private void FillOpenOrder(IWooXOrder order, MessageOpenOrder openOrder)
        {
            var additionalInfo = new List<AdditionalInfoItem>();
            openOrder.AccountId = wooXAccount.Id;
            openOrder.OrderId = order.OrderId;
            openOrder.AverageFillPrice = order.AveragePrice.GetValueOrDefault();
            openOrder.FilledQuantity = order.Executed.GetValueOrDefault();
            openOrder.OriginalStatus = EnumExtensions.GetEnumMember(order.Status);
            openOrder.Price = WooXHelper.Normalize(order.Price, false) ?? WooXHelper.Normalize(order.AveragePrice, false).GetValueOrDefault();
            openOrder.TotalQuantity = WooXHelper.Normalize(order.Quantity, false) ?? WooXHelper.Normalize(order.Executed, false).GetValueOrDefault();
            openOrder.TimeInForce = WooXHelper.GetTimeInForce(order);
            openOrder.Status = WooXHelper.ToOrderStatus(order.Status.Value);
            openOrder.Side = WooXHelper.ToSide(order.Side.Value);
            openOrder.LastUpdateTime = order.Time.GetValueOrDefault();
            if (order.OrderTag != WooXStrings.DefaultOrderTag())
            {
                openOrder.Comment = order.OrderTag;
            }

            if (order.Type.GetValueOrDefault() == WooXOrderType.PostOnly)
            {
                additionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.PostOnly(),
                    NameKey = WooXStrings.PostOnly(),
                    Value = true,
                    Visible = true
                });
            }
            else if (order.Type.GetValueOrDefault() == WooXOrderType.AutoCancel)
            {
                additionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.AutoCancel(),
                    NameKey = WooXStrings.AutoCancel(),
                    Value = true,
                    Visible = true
                });
            }

            if (order.IsReduceOnly)
            {
                additionalInfo.Add(new AdditionalInfoItem {
                    Id = WooXStrings.ReduceOnly(),
                    NameKey = loc._(WooXStrings.ReduceOnlyTitle(), null, WooXStrings.LocalizationCategory()),
                    Value = true,
                    Visible = true
                });
            }

            // The iceberg flags are added only when the visible quantity differs from the total; a
            // visible quantity equal to the total adds nothing.
            if (order.Visible.HasValue)
            {
                if (order.Visible != openOrder.TotalQuantity)
                {
                    additionalInfo.Add(new AdditionalInfoItem {
                        Id = WooXStrings.Iceberg(),
                        NameKey = loc._(WooXStrings.Iceberg(), null, WooXStrings.LocalizationCategory()),
                        Value = true,
                        Visible = false
                    });
                    additionalInfo.Add(new AdditionalInfoItem {
                        Id = WooXStrings.VisibleQuantity(),
                        NameKey = loc._(WooXStrings.VisibleQuantity(), null, WooXStrings.LocalizationCategory()),
                        Value = order.Visible.Value,
                        Visible = true
                    });
                }
            }

            openOrder.AdditionalInfoItems = additionalInfo;
        }

        /// <summary>
        /// Both cancel-all variants cancel every order on the symbol; the account in the second
        /// request is not used. Other requests go to the base.
        /// </summary>
        public override void SendCustomRequest(RequestParameters parameters)
        {
            if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest symbolRequest)
            {
                CancelAllOrders(symbolRequest.SymbolComplexIdentifier.SymbolId, symbolRequest.RequestId, symbolRequest.CancellationToken);
            }
            else if (parameters is CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest accountRequest)
            {
                CancelAllOrders(accountRequest.SymbolComplexIdentifier.SymbolId, accountRequest.RequestId, accountRequest.CancellationToken);
            }
            else
            {
                base.SendCustomRequest(parameters);
            }
        }

        /// <summary>
        /// Orders without a root algo id are not attached; attached orders are keyed in the cache
        /// by that root id.
        /// </summary>
        private void RegisterPositionOrder(MessageOpenOrder order)
        {
            if (order.PositionId != null && WooXHelper.TryGetAdditionalInfo<string>(order, WooXStrings.RootAlgoOrderIdKey(), out var rootAlgoOrderId))
            {
                positionsCache.AttachOrder(rootAlgoOrderId, order);
            }
        }

        private void UnregisterPositionOrder(MessageOpenOrder order)
        {
            if (order.PositionId != null)
            {
                positionsCache.DetachOrder(order);
            }
        }

        /// <summary>
        /// Returns the available balance, falling back to the holding, or null when the asset has
        /// no balance.
        /// </summary>
        double? IWooXBalanceProvider.GetAvailableBalance(Asset asset, OrderRequestParameters parameters)
        {
            if (balancesManager.Balances.TryGetValue(asset.Id, out var balance))
            {
                return balance.AvailableBalance ?? balance.Holding;
            }

            return null;
        }

        /// <summary>
        /// Returns 1 while disconnected, otherwise the spot leverage or 1 if it is unset; the
        /// symbol and account are not used.
        /// </summary>
        public double? GetLeverage(Symbol symbol, Account account)
        {
            if (wooXAccount == null)
            {
                return 1.0;
            }

            return wooXAccount.SpotLeverage.GetValueOrDefault(1.0);
        }

        bool IWooXTradingCache.TryGetTokenInfo(string token, out WooXTokenInfo tokenInfo)
        {
            return tokens.TryGetValue(token, out tokenInfo);
        }

        /// <summary>
        /// Returns every cached position whatever the token.
        /// </summary>
        IEnumerable<WooXPosition> IWooXTradingCache.GetPositions(WooXTokenInfo tokenInfo)
        {
            return positionsCache;
        }

        WooXCachedValue<WooXPositionInfo[]> IWooXTradingCache.GetPositionsSnapshot()
        {
            return positionsSnapshot;
        }

        /// <summary>
        /// Keeps orders whose symbol has the token as its base or quote asset. Where is evaluated
        /// lazily, so the dictionary is read when the caller enumerates the result.
        /// </summary>
        IEnumerable<MessageOpenOrder> IWooXTradingCache.GetOpenOrders(WooXTokenInfo tokenInfo)
        {
            return openOrders.Values.Where(order => Symbols.TryGetValue(order.SymbolId, out var symbol) && (symbol.BaseAsset == tokenInfo.Token || symbol.QuoteAsset == tokenInfo.Token));
        }
    }
}
