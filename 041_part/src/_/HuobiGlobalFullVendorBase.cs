// ReSharper disable once CheckNamespace
namespace 낣
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    using API = HuobiGlobalFullVendor.API;

    /// <summary>
    /// Generic market-vendor base that keeps per-account caches (pending orders, trigger orders,
    /// positions and margins) and converts them into platform messages. The caches are filled once
    /// in the connect override and then kept current by the push callbacks registered in the
    /// constructor. Trading calls route through overridable request hooks, so derived vendors can
    /// change how a request is sent without changing how its result is handled.
    /// </summary>
    internal abstract class HuobiGlobalFullVendorBase<TSymbol, TMargin, TPosition, TOrder, TTriggerOrder> : MarketVendorBase<TSymbol>, 낣납
        where TSymbol       : 낣냝
        where TMargin       : 낰.낰넂
        where TPosition     : 낰.낰냙
        where TOrder        : 낰.낰넀
        where TTriggerOrder : 낰.낰넉
    {
        #region Fields

        /// <summary>
        /// Same client instance handed to the base constructor; every REST request, subscription
        /// and push callback in this class goes through it.
        /// </summary>
        private readonly 낰.낰내<TSymbol, TMargin, TPosition, TOrder, TTriggerOrder> apiClient;

        /// <summary>
        /// Pending regular orders keyed by OrderId; filled in LoadPendingOrders, replaced on each
        /// order push and removed when an order is fully matched or cancelled.
        /// </summary>
        protected readonly IDictionary<string, TOrder>        ordersById;
        /// <summary>
        /// Open positions keyed by position Id; only positions with IsActive set are stored, and an
        /// inactive update removes the entry.
        /// </summary>
        protected readonly IDictionary<string, TPosition>     positionsById;
        /// <summary>
        /// Margin records keyed by Currency; a later record for the same currency overwrites the
        /// earlier one, so there is at most one per currency.
        /// </summary>
        protected readonly IDictionary<string, TMargin>       marginsByCurrency;
        /// <summary>
        /// Pending trigger orders keyed by OrderId; CancelPendingOrder checks this cache before
        /// ordersById, so an id present in both is cancelled as a trigger order.
        /// </summary>
        protected readonly IDictionary<string, TTriggerOrder> triggerOrdersById;
        /// <summary>
        /// Symbols keyed by HuobiSymbolId, filled by LoadSymbols and read only when mark prices are
        /// matched back to symbols.
        /// </summary>
        protected readonly IDictionary<string, TSymbol>       symbolsByContract;


        #endregion
        #region Abstract

        /// <summary>
        /// Factory for an empty TSymbol; CreateSymbolFromContract calls it once per contract and
        /// then sets that symbol's fields.
        /// </summary>
        protected abstract TSymbol CreateSymbol();

        #endregion
        #region Constructors

        /// <summary>
        /// The handlers registered here read the dictionaries created at the end of the
        /// constructor, so the client must not raise any callback before construction completes.
        /// </summary>
        public HuobiGlobalFullVendorBase(낰.낰내<TSymbol, TMargin, TPosition, TOrder, TTriggerOrder> apiClient) : base(apiClient)
        {
            this.apiClient = apiClient;

            // Candle pushes feed two streams: one becomes Last ticks and the other becomes Mark
            // prices, both using the candle's Close and Time.
            this.apiClient.낿(new 낰.낰냽<TSymbol>(this.PushLast));
            this.apiClient.낿(new 낰.낰낝<TSymbol>(this.PushMark));

            this.apiClient.낿(new Action<string>(this.OnError));

            // Both order-book feeds use the same delegate type and differ only by the registration
            // call: the 낿 feed is pushed as a full DOM snapshot, the 낭 feed as individual Level2
            // quotes.
            this.apiClient.낿(new 낰.낰낹<TSymbol>(this.PushDom));
            this.apiClient.낭(new 낰.낰낹<TSymbol>(this.PushLevel2));
            this.apiClient.낿(new Action<TOrder>(this.OnOrderUpdate));
            this.apiClient.낿(new Action<TPosition>(this.OnPositionUpdate));
            // Trigger-order pushes carry an event type alongside the order, and
            // OnTriggerOrderUpdate switches on that event, not on the order's own status.
            this.apiClient.낿(new Action<API.HoubiGlobalDirevativeTriggerEventType, TTriggerOrder>(this.OnTriggerOrderUpdate));
			this.apiClient.낿(new Action<TMargin>(this.OnMarginUpdate));

            this.symbolsByContract = new Dictionary<string, TSymbol>();
            this.ordersById     = new Dictionary<string, TOrder>();
            this.positionsById      = new Dictionary<string, TPosition>();
            this.marginsByCurrency      = new Dictionary<string, TMargin>();
            this.triggerOrdersById    = new Dictionary<string, TTriggerOrder>();
        }

        #endregion

        #region Connections

        /// <summary>
        /// Connects the base first and continues only on a successful, uncancelled result. Account
        /// data is loaded only for an authenticated client, in this order: PrepareAccount, margins,
        /// positions, then pending orders. Any error string turns the connection into a failure,
        /// and either token being cancelled returns a cancelled result. An unauthenticated client
        /// still connects successfully, with empty account caches.
        /// </summary>
        public override ConnectionResult 낿(ConnectRequestParameters connectRequestParameters, CancellationTokenSource cancellationTokenSource)
        {
            var result = base.낿(connectRequestParameters, cancellationTokenSource);
            if (result.Cancelled || result.State != ConnectionState.Success)
                return result;

            // Two cancellation sources are honoured: the token carried in the request parameters
            // and the separate token source argument; both are checked after every blocking
            // request.
            var token = connectRequestParameters.CancellationToken;

            if (this.apiClient.IsAuthenticated)
            {
                this.PrepareAccount(token);

                var margins = this.apiClient.넌(token, out var marginError);
                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(string.Empty);

                if (cancellationTokenSource.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(string.Empty);

                if (!String.IsNullOrEmpty(marginError))
                    return ConnectionResult.CreateFail(marginError, null);

                // Margins are stored before OnMarginReceived runs, so the hook can already read
                // the cache; the hook gets notify false here and true from OnMarginUpdate.
                foreach (var mergin in margins)
                {
                    this.marginsByCurrency[mergin.Currency] = mergin;
                    this.OnMarginReceived(mergin, false);
                }

                var positions = this.apiClient.냶(token, out var positionsError);
                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(string.Empty);

                if (cancellationTokenSource.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(string.Empty);

                if (!String.IsNullOrEmpty(positionsError))
                    return ConnectionResult.CreateFail(positionsError, null);

                // Inactive positions returned by the request are dropped, so positionsById starts
                // with open positions only.
                foreach (var position in positions)
                {
                    if (position.IsActive)
                        this.positionsById[position.Id] = position;
                }

                // A failure or cancellation while loading orders is returned unchanged; on success
                // the method builds a fresh success result rather than returning the one from the
                // base connect.
                result = this.LoadPendingOrders(token, cancellationTokenSource);
                if (result.Cancelled || result.State != ConnectionState.Success)
                    return result;
            }

            return ConnectionResult.CreateSuccess(string.Empty, null);
        }

        /// <summary>
        /// Requests pending regular orders and then pending trigger orders for every symbol
        /// returned by 넌, through RequestForSymbols so the request-rate limits are respected. An
        /// error in the regular-order step returns before any trigger orders are requested, so a
        /// failure leaves at most the regular-order cache filled.
        /// </summary>
        protected virtual ConnectionResult LoadPendingOrders(CancellationToken token, CancellationTokenSource cancellationTokenSource)
        {
            var symbols = this.넌();

            // Both cancellation tokens are handed to RequestForSymbols, so it stops issuing new
            // batches when either one is cancelled.
            var orders     = this.RequestForSymbols<TOrder>(symbols, symbol => this.apiClient.낿(symbol, token), new[] { token, cancellationTokenSource.Token });
            if (token.IsCancellationRequested || cancellationTokenSource.IsCancellationRequested) return ConnectionResult.CreateCancelled(string.Empty);
            if (!String.IsNullOrEmpty(orders.Error)) return ConnectionResult.CreateFail(orders.Error, null);

            if (orders.Items != null)
            {
                foreach (var order in orders.Items)
                {
                    // Orders are keyed by OrderId; if two symbols return the same id, the later
                    // item overwrites the earlier one.
                    this.ordersById[order.OrderId] = order;
                }
            }

            var stopOrders = this.RequestForSymbols<TTriggerOrder>(symbols, symbol => this.apiClient.낒(symbol, token), new[] { token, cancellationTokenSource.Token });
            if (token.IsCancellationRequested || cancellationTokenSource.IsCancellationRequested) return ConnectionResult.CreateCancelled(string.Empty);
            if (!String.IsNullOrEmpty(stopOrders.Error)) return ConnectionResult.CreateFail(stopOrders.Error, null);

            if (stopOrders.Items != null)
            {
                foreach (var order in stopOrders.Items)
                {
                    this.triggerOrdersById[order.OrderId] = order;
                }
            }

            return ConnectionResult.CreateSuccess(string.Empty, null);
        }

        #endregion

        #region Abstract methods : HmacVendor

        #region History

        /// <summary>
        /// Tick aggregation offers only Last history, while time aggregation offers BidAsk and
        /// Last, with the periods taken from the keys of AllowedPeriods.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return new HistoryMetadata
            {
                AllowedAggregations = new[] { HistoryAggregationTick.TypeID, HistoryAggregationTime.TypeID},
                AllowedPeriodsHistoryAggregationTime = AllowedPeriods.Keys.ToArray(),
                AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.BidAsk, HistoryType.Last},
                AllowedHistoryTypesHistoryAggregationTick = new[] {HistoryType.Last}
            };
        }

        /// <summary>
        /// Forwards to the longer 낿 overload with the same arguments plus the fixed value 1999
        /// before the token.
        /// </summary>
        protected override IList<IHistoryItem> 낿(
            TSymbol symbol,
            Period period,
            HistoryType historyType,
            DateTime from,
            DateTime to,
            CancellationToken token)
            => this.낿(symbol, period, historyType, from, to, 1999, token);

        #endregion

        #region Initializing Portfolio

        /// <summary>
        /// Merges the base assets with one asset per cached margin currency. Assets are keyed by
        /// Id, and an id already present from the base list is kept, so a margin never replaces a
        /// base asset.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var result = base.GetAssets(token).ToDictionary(i => i.Id, i => i);

            foreach (var mergin in this.marginsByCurrency.Values)
            {
                var asset = this.CreateAsset(mergin.Currency);

                // CreateAsset can be overridden to return null, and null results are skipped.
                if (asset != null && !result.ContainsKey(asset.Id))
                {
                    result[asset.Id] = asset;
                }
            }

            return result.Values.ToList();
        }

        /// <summary>
        /// Builds one balance per cached margin, in the dictionary's enumeration order; with no
        /// margins cached (for example an unauthenticated connection) the list is empty.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            var resultBalances = new List<MessageCryptoAssetBalances>();

            foreach (var balance in this.marginsByCurrency)
            {
                var messageCryptoAssetBalances = this.CreateBalance(balance.Value);

                resultBalances.Add(messageCryptoAssetBalances);
            }

            return resultBalances;
        }

        /// <summary>
        /// Regular pending orders come first, then trigger orders; any order whose contract code
        /// has no entry in 냻난 is left out instead of failing the whole list.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var orders = new List<MessageOpenOrder>();

            foreach (var order in this.ordersById.Values)
            {
                if (!this.냻난.TryGetValue(order.ContractCode, out var symbol)) continue;

                orders.Add(this.CreateOpenOrder(symbol, order));
            }

            foreach (var order in this.triggerOrdersById.Values)
            {
                if (!this.냻난.TryGetValue(order.ContractCode, out var symbol)) continue;

                orders.Add(this.CreateTriggerOpenOrder(symbol, order));
            }

            return orders;
        }

        /// <summary>
        /// Positions whose contract code has no entry in 냻난 are skipped, like pending orders above.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var positions = new List<MessageOpenPosition>();

            foreach (var position in this.positionsById.Values)
            {
                if (!this.냻난.TryGetValue(position.ContractCode, out var symbol)) continue;

                positions.Add(this.CreateOpenPosition(symbol, position));
            }

            return positions;
        }

        /// <summary>
        /// Computes gross PnL with reciprocal prices, scaled by quantity and the symbol's contract
        /// size. Example for a Buy with Price 50000, LastPrice 40000, Quantity 2 and ContractSize
        /// 100: (1/50000 − 1/40000) × 2 × 100 = −0.001. A Sell swaps the terms and gives +0.001.
        /// The current price is the position's cached LastPrice, not a live quote.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            // An unknown position id or contract code falls back to the base calculation, so this
            // method never fails on a missing entry.
            if (!this.positionsById.TryGetValue(parameters.PositionId, out var position))
                return base.CalculatePnL(parameters);

            if (!this.냻난.TryGetValue(position.ContractCode, out var symbol))
                return base.CalculatePnL(parameters);

            var grossPnL = position.Side == API.HoubiGlobalSide.Buy
                ? (1.0 / position.Price - 1.0 / position.LastPrice) * parameters.Quantity * symbol.ContractSize
                : (1.0 / position.LastPrice - 1.0 / position.Price) * parameters.Quantity * symbol.ContractSize;

            return new PnL
            {
                GrossPnL = new PnLItem
                {
                    AssetID = symbol.Symbol,
                    Value = grossPnL,
                    ValuePercent = this.CalculatePnLPercent(parameters, symbol, grossPnL)
                }
            };
        }

        /// <summary>
        /// Expresses PnL as a fraction of the position's value. For inverse contracts the value is
        /// LotSize × Quantity × ContractSize / OpenPrice; otherwise OpenPrice multiplies instead.
        /// Continuing the PnL example with LotSize 1, Quantity 2, ContractSize 100 and OpenPrice
        /// 50000: the inverse value is 200 / 50000 = 0.004, so −0.001 / 0.004 = −0.25. A zero
        /// denominator (zero quantity, or a zero open price in the linear case) is not guarded
        /// against.
        /// </summary>
        protected double CalculatePnLPercent(PnLRequestParameters parameters, TSymbol symbol, double pnl)
        {
            if (symbol.IsInverseContract)
                return pnl / (parameters.Symbol.LotSize * parameters.Quantity * symbol.ContractSize / parameters.OpenPrice);
            
            return pnl / (parameters.Symbol.LotSize * parameters.Quantity * symbol.ContractSize * parameters.OpenPrice);
        }

        #endregion

        #region Trading Actions

        /// <summary>
        /// Only the account whose Id equals strings.FutureAccountID can trade. The client order id
        /// comes from the order comment and must parse as a long. Market, Limit and Trigger orders
        /// each get their own request shape, and any other type is rejected before anything is
        /// sent.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Starts as a generic error; every branch below replaces it, except the early returns,
            // which build their own error results.
            var result = TradingOperationResult.CreateError(parameters.RequestId, strings.Error);
            if (parameters.Account.Id == strings.FutureAccountID)
            {
                if (!this.냻너.TryGetValue(parameters.SymbolId, out var symbol))
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, $"{strings.SymbolNotFoundError}{parameters.SymbolId}");
                    return result;
                }

                // An explicit Comment takes priority; otherwise the comment setting from the
                // additional parameters is used.
                var comment        = !String.IsNullOrEmpty(parameters.Comment) ? parameters.Comment : parameters.AdditionalParameters.GetVisibleValue<String>(strings.OrderParameterCommentTitle);

                long? clientOrderID = null;
                if (!String.IsNullOrEmpty(comment))
                {
                    // Example: comment "12345" gives client id 12345, "abc" rejects the order, and
                    // an empty comment sends no client id.
                    if (!long.TryParse(comment, out var parsedClientOrderID))
                    {
                        result = TradingOperationResult.CreateError(parameters.RequestId, strings.OrderCommentParsingError);
                        return result;
                    }

                    clientOrderID = parsedClientOrderID;
                }

                // These settings are read for every order type, but post-only is passed only to
                // the Limit request.
                var postOnly        = parameters.AdditionalParameters.GetVisibleValue<bool>(strings.OrderParameterPostTitle);
                var reduceOnly      = parameters.AdditionalParameters.GetVisibleValue<bool>(strings.OrderParameterReduceTitle);
                var orderPriceType  = parameters.AdditionalParameters.GetVisibleValue<API.HoubiGlobalDirevativePlaceOrderPriceType>(strings.OrderParameterOrderPriceTypeTitle);

                var needPullTrigger = false;

                낰.낰냢 request;

                switch (parameters.OrderTypeId)
                {
                    case OrderType.Market:
                        request = 낰.낰냢.낿(symbol, parameters.Quantity, parameters.Side, symbol.LeverageRate, reduceOnly, parameters.TimeInForce, clientOrderID);
                        break;

                    case OrderType.Limit:
                        request = 낰.낰냢.낿(symbol, parameters.Price, parameters.Quantity, parameters.Side, symbol.LeverageRate, postOnly, reduceOnly, parameters.TimeInForce, orderPriceType, clientOrderID);
                        break;

                    case OrderType.Trigger:
                        // The trigger direction is chosen from the current price. Example: with
                        // price 100, a trigger at 90 gives LessOrEqual, and a trigger at 110 or
                        // 100 gives GreatOrEqual. If no price is available, GreatOrEqual is kept.
                        var triggerOrderType = API.HoubiGlobalDirevativeTriggerOrderType.GreatOrEqual;
                        if (this.apiClient.낿(symbol, out var price))
                        {
                            if (price > parameters.TriggerPrice)
                            {
                                triggerOrderType = API.HoubiGlobalDirevativeTriggerOrderType.LessOrEqual;
                            }
                            else
                            {
                                triggerOrderType = API.HoubiGlobalDirevativeTriggerOrderType.GreatOrEqual;
                            }
                        }
                        request = 낰.낰냢.낿(symbol, parameters.Price, parameters.TriggerPrice, parameters.Quantity, parameters.Side, reduceOnly, symbol.LeverageRate, orderPriceType, triggerOrderType);
                        needPullTrigger = true;
                        break;

                    default:
                        result = TradingOperationResult.CreateError(parameters.RequestId, $"{strings.OrderTypeError}{parameters.OrderTypeId}");
                        return result;
                }

                낰.낰나 orderResult;
                string errorMessage;
                // The Optimal30 price type is checked before the trigger flag, so a Trigger order
                // with that price type goes through PlaceOptimalOrderRequest, not
                // PlaceTriggerOrderRequest.
                if (orderPriceType == API.HoubiGlobalDirevativePlaceOrderPriceType.Optimal30)
                {
                    orderResult = this.PlaceOptimalOrderRequest(symbol, request, parameters, out errorMessage);
                }
                else if (needPullTrigger)
                {
                    orderResult = this.PlaceTriggerOrderRequest(symbol, request, parameters, out errorMessage);
                }
                else
                {
                    orderResult = this.PlaceOrderRequest(symbol, request, parameters, out errorMessage);
                }

                // A null result is treated as a failure and reports whatever errorMessage the hook
                // set.
                if (orderResult != null && orderResult.IsSuccess)
                {
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, orderResult.OrderId);
                }
                else
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, errorMessage);
                }
            }
            else
            {
                // Orders on any other account are refused, with the account and symbol names in
                // the message.
                result = TradingOperationResult.CreateError(parameters.RequestId, $"{strings.VirtualAccNotSupport}{parameters.Account.Name}! {strings.Symbol}{parameters.Symbol.Name}!");
            }

            return result;
        }

        /// <summary>
        /// A modification is carried out as a cancel followed by a fresh PlaceOrder with the same
        /// request id. If the cancel fails, nothing is placed. If the new placement fails, its
        /// error is returned and the original order remains cancelled.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, strings.Error);

            var additionalParameters = new List<SettingItem>();

            // An unknown symbol returns the generic error without touching the exchange.
            if (!this.냻너.TryGetValue(parameters.SymbolId, out var symbol))
                return result;

            if (this.ordersById.TryGetValue(parameters.OrderId, out var order))
            {
                // Only regular orders get the post-only entry; trigger orders below get the
                // reduce-only and price-type entries only.
                낣낤.낒(additionalParameters, order.OrderPriceType == API.HoubiGlobalDirevativeOrderPriceType.PostOnly, 0);

                낣낤.낿(additionalParameters, order.Offset == API.HoubiGlobalDirevativeOrderOffset.Close, 0);
                낣낤.낿(additionalParameters, false, 낰.HuobiConverter.낒(order.OrderPriceType), 0);
            }
            else if (this.triggerOrdersById.TryGetValue(parameters.OrderId, out var stopOrder))
            {
                낣낤.낿(additionalParameters, stopOrder.Offset == API.HoubiGlobalDirevativeOrderOffset.Close, 0);
                낣낤.낿(additionalParameters, false, 낰.HuobiConverter.낒(stopOrder.OrderPriceType), 0);
            }
            else
            {
                // An id found in neither cache is reported as not pending.
                result = TradingOperationResult.CreateError(parameters.RequestId, $"{strings.OrderPendingNotFount}{parameters.OrderId}{strings.OrderClosed}");
                return result;
            }

            // ModifyOrder cancels the pending order and then places its replacement. The additional parameters are
            // rebuilt from the stored order's post-only flag, reduce-only flag and price type.
            var placeOrderParameters = new PlaceOrderRequestParameters(parameters) { AdditionalParameters = additionalParameters };

            // The cancel goes through CancelPendingOrder, which looks the id up again in both
            // caches.
            result = this.CancelPendingOrder(symbol, parameters.RequestId, parameters.OrderId, parameters.CancellationToken);
            if (result.Status == TradingOperationResultStatus.Success)
                result = this.PlaceOrder(placeOrderParameters);
            return result;
        }

        /// <summary>
        /// The symbol comes from the order attached to the request, not from a separate symbol id.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, strings.Error);

            if (!this.냻너.TryGetValue(parameters.Order.Symbol.Id, out var symbol))
                return result;

            return this.CancelPendingOrder(symbol, parameters.RequestId, parameters.OrderId, parameters.CancellationToken);
        }

        /// <summary>
        /// Closes a position by placing an IOC order for CloseQuantity. The side is derived from
        /// the cached position's side through two HuobiConverter conversions. The position must be
        /// in positionsById, otherwise the generic error is returned.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, strings.Error);

            if (!this.냻너.TryGetValue(parameters.Position.Symbol.Id, out var symbol))
                return result;

            if (!this.positionsById.TryGetValue(parameters.Position.Id, out var position))
                return result;

            var placeOrderRequest = 낰.낰냢.낿(symbol, parameters.CloseQuantity, 낰.HuobiConverter.낿(낰.HuobiConverter.낿(position.Side)), TimeInForce.IOC);
            var tradesResult      = this.ClosePositionRequest(symbol, placeOrderRequest, position, parameters, out var tradesResultError);

            if (tradesResult != null && tradesResult.IsSuccess)
            {
                result = TradingOperationResult.CreateSuccess(parameters.RequestId, tradesResult.OrderId);
            }
            else
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, tradesResultError);
            }

            return result;
        }

        /// <summary>
        /// The trigger cache is checked first, so the matching cancel hook is chosen by cache
        /// membership. A result listing errors pushes one refuse ticket per error and returns the
        /// last one. If Errors is an empty list, the generic error from the start is returned and
        /// errorMessage is not used.
        /// </summary>
        protected TradingOperationResult CancelPendingOrder(
            TSymbol symbol,
            long requestId,
            string  orderId,
            CancellationToken  token)
        {
            var result = TradingOperationResult.CreateError(requestId, strings.Error);

            낰.낰냑 cancelRes;
            string errorMessage;
            if (this.triggerOrdersById.TryGetValue(orderId, out var stopOrder))
                cancelRes = this.CancelTriggerOrderRequest(symbol, stopOrder, token, out errorMessage);
            else if (this.ordersById.TryGetValue(orderId, out var limitOrder))
                cancelRes = this.CancelOrderRequest(symbol, limitOrder, token, out errorMessage);
            else
                return TradingOperationResult.CreateError(requestId, $"{strings.OrderPendingNotFount}{symbol.UniqueSymbolId} {orderId}");

            // A null cancel result would throw here; the hooks are expected to return an object
            // even on failure.
            if (cancelRes.IsSuccess)
            {
                result = TradingOperationResult.CreateSuccess(requestId, cancelRes.OrderId);
            }
            else if (cancelRes.Errors != null)
            {
                // Example: two errors produce two refuse tickets, and the caller receives only the
                // second one.
                foreach (var error in cancelRes.Errors)
                {
                    result = TradingOperationResult.CreateError(requestId, $"{strings.Code}{error.ErrorCode}{strings.Message}{error.ErrorMessage}");
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(result.Message));
                }
            }
            else
            {
                result = TradingOperationResult.CreateError(requestId, errorMessage);
            }

            return result;
        }

        #region Functions for create API request

        /// <summary>
        /// Overridable hook for sending a regular Market or Limit request through the client's 낿
        /// call; symbol is unused here but available to overrides.
        /// </summary>
        protected virtual 낰.낰나 PlaceOrderRequest(
            TSymbol symbol,
            낰.낰냢 request,
            PlaceOrderRequestParameters parameters,
            out string errorMessage)
        {
            return this.apiClient.낿(request, parameters.CancellationToken, out errorMessage);
        }

        /// <summary>
        /// Overridable hook for cancelling a regular order; receives the cached order object, not
        /// just its id.
        /// </summary>
        protected virtual 낰.낰냑 CancelOrderRequest(
            TSymbol symbol,
            TOrder order,
            CancellationToken token,
            out string errorMessage)
        {
            return this.apiClient.낿(order, token, out errorMessage);
        }

        /// <summary>
        /// Overridable hook for cancelling a trigger order; called with the cached trigger order.
        /// </summary>
        protected virtual 낰.낰냑 CancelTriggerOrderRequest(TSymbol symbol,
            TTriggerOrder  order,
            CancellationToken token,
            out string errorMessage)
        {
            return this.apiClient.낿(order, token, out errorMessage);
        }

        /// <summary>
        /// Hook for Optimal30 orders; by default it uses the client's 낒 call, the same call
        /// ClosePositionRequest uses.
        /// </summary>
        protected virtual 낰.낰나 PlaceOptimalOrderRequest(
            TSymbol symbol,
            낰.낰냢 request,
            OrderRequestParameters parameters,
            out string errorMessage)
        {
            return this.apiClient.낒(request, parameters.CancellationToken, out errorMessage);
        }

        /// <summary>
        /// Hook for closing positions; the default ignores the position argument and sends the
        /// prepared IOC request through the client's 낒 call.
        /// </summary>
        protected virtual 낰.낰나 ClosePositionRequest(
            TSymbol symbol,
            낰.낰냢 request,
            TPosition position,
            ClosePositionRequestParameters parameters,
            out string errorMessage)
        {
            return this.apiClient.낒(request, parameters.CancellationToken, out errorMessage);
        }

        /// <summary>
        /// Hook for trigger orders; by default it uses the client's 낭 call.
        /// </summary>
        protected virtual 낰.낰나 PlaceTriggerOrderRequest(
            TSymbol symbol,
            낰.낰냢 request,
            PlaceOrderRequestParameters parameters,
            out string errorMessage)
        {
            return this.apiClient.낭(request, parameters.CancellationToken, out errorMessage);
        }

        #endregion

        #endregion

        #region History Trades

        /// <summary>
        /// Trade history is limited to the last 90 days. A range ending more than 90 days ago
        /// returns empty. Otherwise the day count is the whole days from From to now, rounded up
        /// and capped at 90. Example: From 10.2 days ago gives 11; From 200 days ago gives 90. The
        /// To bound is applied later as a filter.
        /// </summary>
        public override IList<MessageTrade> 낒(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            var tradesResult    = new List<MessageTrade>();
            var maxHistoryDepth = 90;

            if ((Core.Instance.TimeUtils.DateTimeUtcNow - parameters.To).TotalDays > maxHistoryDepth)
            {
                return tradesResult;
            }

            var dayCount = (int) Math.Ceiling((Core.Instance.TimeUtils.DateTimeUtcNow - parameters.From).TotalDays);
            if (dayCount > maxHistoryDepth)
            {
                dayCount = maxHistoryDepth;
            }

            var token = parameters.CancellationToken;
            if (token.IsCancellationRequested)
                return tradesResult;

            return this.LoadTradesHistory(parameters, dayCount, progressFrom, progressTo);
        }

        /// <summary>
        /// Requests executions for every symbol through RequestForSymbols and reports progress
        /// before each symbol's request. Example: progress 0 to 1 over 4 symbols reports 0, 0.25,
        /// 0.5, 0.75 and then 1. Results are kept only when their contract code has an entry in 냻난
        /// and CreateTime lies within From..To inclusive.
        /// </summary>
        protected virtual IList<MessageTrade> LoadTradesHistory(
            TradesHistoryRequestParameters parameters,
            int dayCount,
            float progressFrom,
            float progressTo)
        {
            var result = new List<MessageTrade>();

            var token  = parameters.CancellationToken;
            if (token.IsCancellationRequested)
                return result;

            var symbols = this.넌();

            var progress = progressFrom;
            var progressStep = (progressTo - progressFrom) / symbols.Count;

            var cursorExecResults = this.RequestForSymbols<낣냮>(
                symbols,
                symbol =>
                {
                    // The lambda updates progress as a captured variable, so the reported values
                    // follow the order in which requests start.
                    parameters.Progress?.Report(progress);
                    progress += progressStep;
                    return this.apiClient.낿(symbol, API.HoubiGlobalDirevativeTradeTransactionType.All, dayCount, token);
                },
                new[] { token });
            parameters.Progress?.Report(progressTo);

            if (token.IsCancellationRequested)
                return result;

            // An error discards every item already fetched; the error is shown as a refuse ticket
            // and an empty list is returned.
            if (!String.IsNullOrEmpty(cursorExecResults.Error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(cursorExecResults.Error));
                return result;
            }

            if (cursorExecResults.Items == null)
                return result;

            foreach (var execHistoryItem in cursorExecResults.Items)
            {
                if (execHistoryItem == null) continue;

                if (!this.냻난.TryGetValue(execHistoryItem.ContractCode, out var symbol))
                    continue;

                if (execHistoryItem.CreateTime >= parameters.From &&
                    execHistoryItem.CreateTime <= parameters.To)
                {
                    result.Add(this.CreateTrade(symbol, execHistoryItem));
                }
            }

            return result;
        }

        #endregion

        #region Orders History

        /// <summary>
        /// Applies the same 90-day limit and day-count rounding as the trade-history override, then
        /// delegates to LoadOrdersHistory.
        /// </summary>
        public override IList<MessageOrderHistory> 낒(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            var result = new List<MessageOrderHistory>();
            var maxHistoryDepth = 90;

            if ((Core.Instance.TimeUtils.DateTimeUtcNow - parameters.To).TotalDays > maxHistoryDepth)
            {
                return result;
            }

            var dayCount = (int) Math.Ceiling((Core.Instance.TimeUtils.DateTimeUtcNow - parameters.From).TotalDays);
            if (dayCount > maxHistoryDepth)
            {
                dayCount = maxHistoryDepth;
            }

            var token = parameters.CancellationToken;
            if (token.IsCancellationRequested)
                return result;

            return this.LoadOrdersHistory(parameters, dayCount, progressFrom, progressTo);
        }

        /// <summary>
        /// Loads regular orders first, then trigger orders, with the same From..To filter as trade
        /// history. An error or cancellation during the trigger step returns the regular orders
        /// already collected; an error in the first step returns an empty list.
        /// </summary>
        protected virtual IList<MessageOrderHistory> LoadOrdersHistory(OrdersHistoryRequestParameters parameters, int dayCount, float progressFrom, float progressTo)
        {
            var result = new List<MessageOrderHistory>();

            var token  = parameters.CancellationToken;
            if (token.IsCancellationRequested)
                return result;

            var symbols = this.넌();

            // The day count computed by the caller is sent to the server, and the exact From..To
            // window is applied below.
            var ordersResult        = this.RequestForSymbols<TOrder>(symbols, symbol => this.apiClient.낿(symbol, dayCount, token), new[] { token });
            if (token.IsCancellationRequested)
                return result;

            if (!String.IsNullOrEmpty(ordersResult.Error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(ordersResult.Error));
                return result;
            }

            if (ordersResult.Items == null)
                return result;

            foreach (var orderHistoryItem in ordersResult.Items)
            {
                if (orderHistoryItem == null) continue;

                if (!this.냻난.TryGetValue(orderHistoryItem.ContractCode, out var symbol)) continue;

                if (orderHistoryItem.CreateTime >= parameters.From &&
                    orderHistoryItem.CreateTime <= parameters.To)
                {
                    result.Add(this.CreateOrderHistory(this.CreateOpenOrder(symbol, orderHistoryItem)));
                }
            }

            var stopOrdersResult    = this.RequestForSymbols<TTriggerOrder>(symbols, symbol => this.apiClient.낒(symbol, dayCount, token), new[] { token });
            if (token.IsCancellationRequested)
                return result;

            if (!String.IsNullOrEmpty(stopOrdersResult.Error))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(stopOrdersResult.Error));
                return result;
            }

            if (stopOrdersResult.Items == null)
                return result;

            foreach (var orderHistoryItem in stopOrdersResult.Items)
            {
                if (orderHistoryItem == null) continue;

                if (!this.냻난.TryGetValue(orderHistoryItem.ContractCode, out var symbol))
                    continue;

                if (orderHistoryItem.CreateTime >= parameters.From &&
                    orderHistoryItem.CreateTime <= parameters.To)
                {
                    // The event type is null, so the trigger order's own status is used in the
                    // history entry.
                    result.Add(this.CreateOrderHistory(this.CreateTriggerOpenOrder(symbol, orderHistoryItem, null)));
                }
            }

            return result;
        }

        #endregion

        #region Subscribe

        /// <summary>
        /// Level2 requests for symbols of type 냐넊 use the client's 낿 subscription; DOM requests for
        /// types 냐냿 and 냐낫 use its 낭 subscription. Everything else falls through to the base,
        /// except type 냐넊, which is never subscribed through the base.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!this.냻너.TryGetValue(parameters.SymbolId, out var symbol)) return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level2:
                    if (symbol.SymbolType == 낰.낰넍.냐넊)
                    {
                        this.apiClient.낿(symbol);
                        return;
                    }
                    break;
                
                case SubscribeQuoteType.DOM:
                    if (symbol.SymbolType == 낰.낰넍.냐냿 ||
                        symbol.SymbolType == 낰.낰넍.냐낫)
                    {
                        this.apiClient.낭(symbol);
                        return;
                    }
                    break;
            }

            if(symbol.SymbolType != 낰.낰넍.냐넊)
                base.SubscribeSymbol(parameters);
        }

        /// <summary>
        /// Mirrors SubscribeSymbol with the matching unsubscribe calls, 낒 for Level2 and 넌 for DOM,
        /// so each subscription is undone through the same route that created it.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!this.냻너.TryGetValue(parameters.SymbolId, out var symbol)) return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level2:
                    if (symbol.SymbolType == 낰.낰넍.냐넊)
                    {
                        this.apiClient.낒(symbol);
                        return;
                    }
                    break;
                
                case SubscribeQuoteType.DOM:
                    if (symbol.SymbolType == 낰.낰넍.냐냿 ||
                        symbol.SymbolType == 낰.낰넍.냐낫)
                    {
                        this.apiClient.넌(symbol);
                        return;
                    }
                    break;
            }

            if (symbol.SymbolType != 낰.낰넍.냐넊)
            base.UnSubscribeSymbol(parameters);
        }

        #endregion

        #region PushMessage

        /// <summary>
        /// A candle becomes a Mark using its close as the price and its volume, stamped with the
        /// candle time.
        /// </summary>
        private void PushMark(
            TSymbol symbol,
            HuobiKline kline)
        {
            this.PushMessage(new Mark(
                symbol.UniqueSymbolId,
                kline.Time,
                kline.Close,
                kline.Volume));
        }

        /// <summary>
        /// A candle becomes a Last tick using its close; the size argument is always 0.
        /// </summary>
        private void PushLast(
            TSymbol symbol,
            HuobiKline kline)
        {
            this.PushMessage(new Last(
                symbol.UniqueSymbolId,
                kline.Close,
                0,
                kline.Time));
        }

        /// <summary>
        /// Pushes every order-book level as a separate quote message, asks first and then bids, all
        /// with the book's timestamp. The first and second elements of each level are passed to 낿
        /// along with the side.
        /// </summary>
        private void PushLevel2(
            TSymbol symbol,
            HuobiOrderBook depth)
        {
            var time = depth.Time;
            var asks = depth.Asks;
            var bids = depth.Bids;

            foreach (var ask in asks)
                this.PushMessage(this.낿(
                            QuotePriceType.Ask,
                            symbol,
                            ask[0],
                            ask[1],
                            time));

            foreach (var bid in bids)
                this.PushMessage(this.낿(
                            QuotePriceType.Bid,
                            symbol,
                            bid[0],
                            bid[1],
                            time));
        }

        /// <summary>
        /// Builds one DOMQuote holding all levels; ToList evaluates the queries immediately, so the
        /// snapshot is fixed before it is pushed.
        /// </summary>
        private void PushDom(
            TSymbol symbol,
            HuobiOrderBook depth)
        {
            var time = depth.Time;
            var asks = from ask in depth.Asks
                    select this.낿(QuotePriceType.Ask, symbol, ask[0], ask[1], time);

            var bids = from bid in depth.Bids
                    select this.낿(QuotePriceType.Bid, symbol, bid[0], bid[1], time);

            var domQuote = new DOMQuote(symbol.UniqueSymbolId, time)
            {
                Asks = asks.ToList(),
                Bids = bids.ToList()
            };

            this.PushMessage(domQuote);
        }

        /// <summary>
        /// Errors reported by the client are shown as refuse deal tickets.
        /// </summary>
        private void OnError(string message)
            => this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));

        /// <summary>
        /// Turns an order push into platform messages and keeps ordersById in step. Submitted and
        /// partially matched orders stay cached; fully matched and cancelled orders are removed and
        /// get a close message. Statuses not listed in the switch push nothing and leave the cache
        /// unchanged. Messages always go out in the order open order, history, close.
        /// </summary>
        private void OnOrderUpdate(TOrder update)
        {
            if (!this.냻난.TryGetValue(update.ContractCode, out var symbol))
                return;

            MessageOrderHistory orderHistory = null;
            MessageOpenOrder order = null;
            MessageCloseOrder closeOrder = null;

            switch (update.Status)
            {
                case API.HoubiGlobalDirevativeOrderStatus.HaveSubmitted:
                {
                    order = this.CreateOpenOrder(symbol, update);
                    // The containment check must come before the cache write below: a re-submitted
                    // id already in the cache is recorded as Modified, and writing first would
                    // mark every submission Modified.
                    orderHistory = this.CreateOrderHistory(order, this.ordersById.ContainsKey(order.OrderId));
                    this.ordersById[order.OrderId] = update;
                    break;
                }

                case API.HoubiGlobalDirevativeOrderStatus.PartiallyMatched:
                case API.HoubiGlobalDirevativeOrderStatus.FullyMatched:
                {
                    // Each fill in the update is pushed as a trade before the order history entry.
                    if (update.Trades != null)
                    {
                        foreach (var trade in update.Trades)
                        {
                            this.PushMessage(this.CreateTrade(symbol, update, trade));
                        }
                    }

                    orderHistory = this.CreateOrderHistory(this.CreateOpenOrder(symbol, update));

                    if (update.Status == API.HoubiGlobalDirevativeOrderStatus.FullyMatched)
                    {
                        closeOrder = new MessageCloseOrder
                        {
                            OrderId = update.OrderId
                        };
                        this.ordersById.Remove(closeOrder.OrderId);
                    }
                    else
                    {
                        order = this.CreateOpenOrder(symbol, update);
                        this.ordersById[order.OrderId] = update;
                    }

                    break;
                }

                // Both cancelled statuses, with or without partial fills, close the order and drop
                // it from the cache.
                case API.HoubiGlobalDirevativeOrderStatus.CancelledWithPartiallyMatched:
                case API.HoubiGlobalDirevativeOrderStatus.Cancelled:
                {
                    closeOrder = new MessageCloseOrder
                    {
                        OrderId = update.OrderId
                    };
                    orderHistory = this.CreateOrderHistory(this.CreateOpenOrder(symbol, update));
                    this.ordersById.Remove(closeOrder.OrderId);
                    break;
                }
            }

            if (order != null) this.PushMessage(order);
            if (orderHistory != null) this.PushMessage(orderHistory);
            if (closeOrder != null) this.PushMessage(closeOrder);
        }

        /// <summary>
        /// Handles trigger-order pushes by event type. A Trigger event caches the order and pushes
        /// it as open with a history entry. Cancel, ElimiStoporder and OrderentrustFailed push
        /// history and a close message and remove the order. Other events are ignored.
        /// </summary>
        private void OnTriggerOrderUpdate(
            API.HoubiGlobalDirevativeTriggerEventType eventType,
            TTriggerOrder update)
        {
            if (!this.냻난.TryGetValue(update.ContractCode, out var symbol))
                return;

            MessageOrderHistory orderHistory = null;
            MessageOpenOrder order = null;
            MessageCloseOrder closeOrder = null;

            switch (eventType)
            {
                case API.HoubiGlobalDirevativeTriggerEventType.Trigger:
                {
                    order        = this.CreateTriggerOpenOrder(symbol, update, eventType);
                    orderHistory = this.CreateOrderHistory(order);
                    this.triggerOrdersById[order.OrderId] = update;
                    break;
                }

                case API.HoubiGlobalDirevativeTriggerEventType.Cancel:
                case API.HoubiGlobalDirevativeTriggerEventType.ElimiStoporder:
                case API.HoubiGlobalDirevativeTriggerEventType.OrderentrustFailed:
                {
                    if (eventType != API.HoubiGlobalDirevativeTriggerEventType.Success)
                        orderHistory = this.CreateOrderHistory(this.CreateTriggerOpenOrder(symbol, update, eventType));

                    closeOrder = new MessageCloseOrder
                    {
                        OrderId = update.OrderId
                    };
                    this.triggerOrdersById.Remove(closeOrder.OrderId);

                    break;
                }
            }

            if (order != null) this.PushMessage(order);
            if (orderHistory != null) this.PushMessage(orderHistory);
            if (closeOrder != null) this.PushMessage(closeOrder);
        }

        /// <summary>
        /// An active position is cached on every update, but it is pushed only when it is new or
        /// when the previous cached value's 낿 check against the new one returns true. An inactive
        /// position pushes a close message only if it was cached, and then republishes every cached
        /// margin balance; the active path returns before the balances are sent.
        /// </summary>
        private void OnPositionUpdate(TPosition position)
        {
            if (!this.냻난.TryGetValue(position.ContractCode, out var symbol))
                return;

            if (position.IsActive)
            {
                if (!this.positionsById.TryGetValue(position.Id, out var last) ||
                     last.낿(position))
                    this.PushMessage(this.CreateOpenPosition(symbol, position));

                this.positionsById[position.Id] = position;
                return;
            }

            if (this.positionsById.ContainsKey(position.Id))
            {
                this.PushMessage(new MessageClosePosition { PositionId = position.Id });
                this.positionsById.Remove(position.Id);
            }

            foreach (var mergin in this.marginsByCurrency.Values)
                this.PushMessage(this.CreateBalance(mergin));
        }

        /// <summary>
        /// Caches the margin, runs the hook with notify true, then pushes the refreshed balance.
        /// </summary>
        private void OnMarginUpdate(TMargin margin)
        {
            this.marginsByCurrency[margin.Currency] = margin;

            this.OnMarginReceived(margin, true);

            this.PushMessage(this.CreateBalance(margin));
        }

        #endregion
        #region Custom logic for each vendor

        /// <summary>
        /// Fetches mark prices with a 10-second timeout and passes each one to 냻넎.ProcessPrice as a
        /// base/quote pair. Prices whose Symbol is not a key in symbolsByContract are skipped, and
        /// an error is logged without processing any prices.
        /// </summary>
        protected override void 낭()
        {
            var token      = new CancellationTokenSource(TimeSpan.FromSeconds(10));
            var markPrices = this.apiClient.낒(token.Token, out var error);

            if (!String.IsNullOrEmpty(error))
            {
                Core.Instance.Loggers.Log(error, LoggingLevel.Error, strings.GetMarkPrices);
                return;
            }

            foreach (var markPrice in markPrices)
            {
                if (this.symbolsByContract.TryGetValue(markPrice.Symbol, out var symbol))
                {
                    this.냻넎.ProcessPrice(symbol.BaseCurrency, symbol.QuoteCurrency, markPrice.Price);
                }
            }
        }

        /// <summary>
        /// Handles a leverage choice from the symbol info selector. The text has its "x" removed
        /// and is parsed, so "20x" gives 20; unparsable text or an unchanged leverage sends
        /// nothing. The request has a 60-second timeout, and on success the leverage the server
        /// returned, not the one chosen, is applied through SetLeverage.
        /// </summary>
        protected void OnLeverageChanged(SettingItem settingItem, TSymbol symbol)
        {
            var successParsedLever = int.TryParse(settingItem.Value?.ToString().Replace("x", string.Empty), out var lever);
            if (!successParsedLever)
                return;

            if (symbol.LeverageRate == lever) 
                return;

            var token  = new CancellationTokenSource(TimeSpan.FromSeconds(60));
            var result = this.apiClient.낿(symbol, lever, token.Token, out var errorMessage);
            if (!String.IsNullOrEmpty(errorMessage))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                return;
            }

            this.SetLeverage(symbol, result.LeverRate);
        }

        /// <summary>
        /// The base symbol-loading entry point always registers the symbols.
        /// </summary>
        protected override ConnectionResult 낿(CancellationToken token) => LoadSymbols(token, true);

        /// <summary>
        /// Builds a symbol for every contract and indexes it by HuobiSymbolId. It also registers it
        /// in 냻너 under UniqueSymbolId only when registerSymbols is true. A request error fails
        /// before any symbol is created.
        /// </summary>
        protected virtual ConnectionResult LoadSymbols(CancellationToken token, bool registerSymbols)
        {
            var contracts = this.apiClient.낒(token, out var errorMessage);

            if (!String.IsNullOrEmpty(errorMessage)) return ConnectionResult.CreateFail(errorMessage, null);

            foreach (var contract in contracts)
            {
                var symbol = this.CreateSymbolFromContract(contract);
                this.symbolsByContract[symbol.HuobiSymbolId] = symbol;

                if (registerSymbols)
                    this.냻너[symbol.UniqueSymbolId] = symbol;
            }

            return ConnectionResult.CreateSuccess(string.Empty, null);
        }

        /// <summary>
        /// Fills the fixed trading rules of a symbol: a single tick rule using the symbol's
        /// PriceTick, lot size, minimum lot and lot step of 1, and Last history. Symbols of type 냐넊
        /// get no additional info. Others get contract status and contract size, plus settlement
        /// time when known and leverage when the client is authenticated.
        /// </summary>
        protected void FillSymbolMessage(TSymbol symbol, MessageSymbol message)
        {
            message.VariableTickList = new List<VariableTick>
            {
                new VariableTick(symbol.PriceTick, 1, null),
            };
            message.ProductAssetId = symbol.BaseCurrency;
            message.QuotingCurrencyAssetID = symbol.QuoteCurrency;

            message.Description = $"{message.ProductAssetId}{strings.SymbolSeparator}{message.QuotingCurrencyAssetID}";
            message.Name = symbol.SymbolName;
            message.ExchangeId = strings.VendorName;

            message.LotSize = 1;
            message.MinLot = 1;
            message.DeltaCalculationType = DeltaCalculationType.NotUsed;
            message.LotStep = 1;
            message.HistoryType = HistoryType.Last;
            message.NotionalValueStep = message.LotStep;

            message.AllowCalculateRealtimeChange = false;
            message.AllowCalculateRealtimeTicks = false;
            message.AllowCalculateRealtimeVolume = false;

            message.AllowAbbreviatePriceByTickSize = true;

            if (symbol.SymbolType != 낰.낰넍.냐넊)
            {
                message.SymbolAdditionalInfo = new List<AdditionalInfoItem>
                {
                    new AdditionalInfoItem
                    {
                        GroupInfo = strings.CommonGroupName,
                        Id = strings.ContractStatus,
                        NameKey = loc._(strings.ContractStatus, null, HuiobiVendorName),
                        ToolTipKey = loc._(strings.ContractStatus, null, HuiobiVendorName),
                        DataType = ComparingType.String,
                        Value = symbol.ContractStatus.GetDescription(),
                        SortIndex = 100
                    },
                    new AdditionalInfoItem
                    {
                        GroupInfo = strings.CommonGroupName,
                        Id = strings.ContractSize,
                        NameKey = loc._(strings.ContractSize, null, HuiobiVendorName),
                        ToolTipKey = loc._(strings.ContractSize, null, HuiobiVendorName),
                        DataType = ComparingType.String,
                        FormatingType = AdditionalInfoItemFormatingType.CurrencyAvailableForTrading,
                        CustomAssetID = symbol.IsInverseContract ? symbol.QuoteCurrency : symbol.BaseCurrency,
                        Value = symbol.ContractSize,
                        SortIndex = 100
                    }
                };

                // Settlement time is inserted at the front, ahead of status and size.
                if (symbol.SettlementTime.HasValue)
                {
                    message.SymbolAdditionalInfo.Insert(0, new AdditionalInfoItem
                    {
                        GroupInfo = strings.CommonGroupName,
                        Id = strings.LastSettlementTime,
                        NameKey = loc._(strings.LastSettlementTime, null, HuiobiVendorName),
                        ToolTipKey = loc._(strings.LastSettlementTime, null, HuiobiVendorName),
                        DataType = ComparingType.DateTime,
                        Value = symbol.SettlementTimeUTC,
                        SortIndex = 100
                    });
                }

                if (this.apiClient.IsAuthenticated)
                {
                    this.AddLeverageInfo(symbol, message);
                }
            }
        }

        /// <summary>
        /// Adds an editable leverage entry whose selector lists every AvailableLeverageRates value
        /// with the X suffix. The ValueChanged lambda captures this symbol, so a choice calls
        /// OnLeverageChanged for the symbol the message was built for.
        /// </summary>
        protected virtual void AddLeverageInfo(TSymbol symbol, MessageSymbol message)
        {
            message.SymbolAdditionalInfo.Add(
                new AdditionalInfoItem
                {
                    GroupInfo  = strings.CommonGroupName,
                    Id         = strings.OrderAdditionalInfoLeverageRate,
                    NameKey    = loc._(strings.OrderAdditionalInfoLeverageRate, null, HuiobiVendorName),
                    ToolTipKey = loc._(strings.OrderAdditionalInfoLeverageRate, null, HuiobiVendorName),
                    DataType = ComparingType.String,
                    Value = symbol.LeverageRate + strings.X,
                    SortIndex = 100,
                    EditingInfo = new EditingInfo
                    {
                        SettingItem = new SettingItemSelector(
                            strings.OrderAdditionalInfoLeverageRate,
                            $"{symbol.LeverageRate}{strings.X}",
                            symbol.AvailableLeverageRates.Select(i => $"{i}{strings.X}").ToList(),
                            0),
                        ValueChanged = (i) => this.OnLeverageChanged(i, symbol)
                    }
                });
        }

        /// <summary>
        /// If 냻난 already has an entry under the contract's Symbol, its Symbol and ContractCode are
        /// reused; otherwise both come from the contract. PriceTick is always set to 1E-10, and
        /// only these three fields are set here.
        /// </summary>
        protected TSymbol CreateSymbolFromContract(낰.낰널 contract)
        {
            var result = CreateSymbol();
            if (this.냻난.TryGetValue(contract.Symbol, out var symbol))
            {
                result.Symbol = symbol.Symbol;
                result.ContractCode = symbol.ContractCode;
            }
            else
            {
                result.Symbol = contract.Symbol;
                result.ContractCode = contract.냐남;
            }
            result.PriceTick = 1E-10;
            return result;
        }

        /// <summary>
        /// The asset's Id and Name both come from GetAssetId, and the minimum change is fixed at
        /// 1E-8.
        /// </summary>
        protected virtual MessageAsset CreateAsset(string currency)
            => new MessageAsset {
                    Id = GetAssetId(currency),
                    Name = GetAssetId(currency),
                    MinimumChange = 1E-8
                };

        /// <summary>
        /// Override point mapping a currency to an asset id; the base implementation ignores its
        /// argument.
        /// </summary>
        protected virtual string GetAssetId(string currency) => string.Empty;
        #endregion

        #endregion

        #region Messages Builders

        /// <summary>
        /// Maps available, total and frozen margin to the balance fields for the futures account,
        /// then FillTotals adds the USD and BTC totals.
        /// </summary>
        private MessageCryptoAssetBalances CreateBalance(TMargin margin)
        {
            var balance = new MessageCryptoAssetBalances
            {
                AssetId          = GetAssetId(margin.Currency),
                AvailableBalance = margin.MarginAvailable,
                TotalBalance     = margin.MarginBalance,
                ReservedBalance  = margin.MarginFrozen,
                AccountId = strings.FutureAccountID
            };

            this.FillTotals(margin, balance);
            return balance;
        }

        /// <summary>
        /// Builds an open-order message from a cached or pushed order. Post-only orders get a
        /// visible post-only flag; every other price type gets a hidden item holding the converted
        /// price type as an int. Orders with Close offset also get a reduce-only flag.
        /// </summary>
        protected MessageOpenOrder CreateOpenOrder(TSymbol symbol, TOrder order)
        {
            // Whether the order is partially matched is passed to the order-type conversion along
            // with the price type.
            var isPartialFilled = order.Status == API.HoubiGlobalDirevativeOrderStatus.PartiallyMatched;
            var message = new MessageOpenOrder(symbol.UniqueSymbolId)
            {
                AccountId            = strings.FutureAccountID,
                Price                = order.Price,
                OrderId              = order.OrderId,
                Side                 = 낰.HuobiConverter.낿(order.Side),
                TotalQuantity        = order.Volume,
                OrderTypeId          = 낰.HuobiConverter.낿(order.OrderPriceType, isPartialFilled),
                Status               = 낰.HuobiConverter.낿(order.Status),
                TimeInForce          = 낰.HuobiConverter.낿(order.OrderPriceType),
                AverageFillPrice     = order.TradeAvgPrice ?? 0,
                Comment              = order.ClientOrderId,
                LastUpdateTime       = order.UpdateTime ?? order.CreateTime,
                OriginalStatus       = order.Status.GetEnumMember(),
                AdditionalInfoItems  = new List<AdditionalInfoItem>()
            };

            if (order.OrderPriceType == API.HoubiGlobalDirevativeOrderPriceType.PostOnly)
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id      = strings.OrderParameterPostTitle,
                    NameKey = loc.key(strings.OrderParameterPostOnlyName),
                    Value   = true
                });
            }
            else
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                                              {
                                                  Id       = strings.OrderParameterOrderPriceTypeTitle,
                                                  NameKey  = loc.key(strings.OrderParameterOrderPriceTypeName),
                                                  Value    = (int)낰.HuobiConverter.낒(order.OrderPriceType),
                                                  Visible  = false
                                              });
            }
            if (order.Offset == API.HoubiGlobalDirevativeOrderOffset.Close)
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = strings.OrderParameterReduceTitle,
                    NameKey = loc.key(strings.OrderParameterReducerOnlyName),
                    Value = true
                });
            }

            return message;
        }

        /// <summary>
        /// Builds an open-order message for a trigger order. The status comes from the event type
        /// when one is given and from the order's own status otherwise. The last update time falls
        /// back from UpdateTime to CanceledTime to CreateTime.
        /// </summary>
        protected MessageOpenOrder CreateTriggerOpenOrder(
            TSymbol            symbol,
            TTriggerOrder         order,
            API.HoubiGlobalDirevativeTriggerEventType? eventType = null)
        {
            var messageOpenOrder = new MessageOpenOrder(symbol.UniqueSymbolId)
            {
                AccountId         = strings.FutureAccountID,
                Price             = order.Price,
                OrderId           = order.OrderId,
                Side              = 낰.HuobiConverter.낿(order.Side),
                TotalQuantity     = order.Volume,
                OrderTypeId       = OrderType.Trigger,
                TimeInForce       = 낰.HuobiConverter.낿(order.OrderPriceType),
                LastUpdateTime    = order.UpdateTime ?? order.CanceledTime ?? order.CreateTime,
                TriggerPrice      = order.TriggerPrice,
                AdditionalInfoItems = new List<AdditionalInfoItem>()
            };

            if (eventType != null)
            {
                messageOpenOrder.Status         = 낰.HuobiConverter.낿(eventType.Value);
                messageOpenOrder.OriginalStatus = eventType.Value.GetEnumMember();
            }
            else
            {
                messageOpenOrder.Status         = 낰.HuobiConverter.낿(order.Status);
                messageOpenOrder.OriginalStatus = order.Status.GetEnumMember();
            }

            if (order.Offset == API.HoubiGlobalDirevativeOrderOffset.Close)
            {
                messageOpenOrder.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id      = strings.OrderParameterReduceTitle,
                    NameKey = loc.key(strings.OrderParameterReducerOnlyName),
                    Value   = true
                });
            }

            // The hidden price-type item is added for every trigger order, whatever its price
            // type.
            messageOpenOrder.AdditionalInfoItems.Add(new AdditionalInfoItem
                                                     {
                                                         Id      = strings.OrderParameterOrderPriceTypeTitle,
                                                         NameKey = loc.key(strings.OrderParameterOrderPriceTypeName),
                                                         Value   = (int)낰.HuobiConverter.낒(order.OrderPriceType),
                                                         Visible = false
                                                     });

            return messageOpenOrder;
        }

        /// <summary>
        /// C# overload resolution sends one-argument calls to the overload below, so only callers
        /// that pass isModified explicitly reach this one.
        /// </summary>
        protected virtual MessageOrderHistory CreateOrderHistory(MessageOpenOrder order, bool isModified = false) =>
                 new MessageOrderHistory(order) {Status = isModified ? OrderStatus.Modified : order.Status};

        protected virtual MessageOrderHistory CreateOrderHistory(MessageOpenOrder order) =>
                 new MessageOrderHistory(order) ;

        /// <summary>
        /// Trades from an order push carry the order's side, id and client order id as the comment.
        /// </summary>
        protected virtual MessageTrade CreateTrade(
            TSymbol symbol,
            TOrder order,
            낰.낰냹 trade)
            => this.BuildTrade(symbol,
                        order.Side,
                        order.OrderId,
                        trade,
                        order.ClientOrderId);

        /// <summary>
        /// Trades from execution history carry their own side and order id and no comment.
        /// </summary>
        protected virtual MessageTrade CreateTrade(
            TSymbol symbol,
            낣냮 trade)
            => this.BuildTrade(symbol,
                        trade.Side,
                        trade.OrderId,
                        trade,
                        null);

        /// <summary>
        /// Shared trade builder; the fee asset id goes through GetAssetId like every other asset id
        /// in this class.
        /// </summary>
        private MessageTrade BuildTrade(
            TSymbol symbol,
            API.HoubiGlobalSide side,
            string orderId,
            낰.낰냹 trade,
            string comment = null)
        {
            return new MessageTrade
            {
                AccountId = strings.FutureAccountID,
                Price     = trade.Price,
                OrderId   = orderId,
                Side      = 낰.HuobiConverter.낿(side),
                SymbolId  = symbol.UniqueSymbolId,
                Quantity  = trade.Volume,
                DateTime  = trade.CreateTime,
                TradeId   = trade.TradeId,
                Comment = comment,
                Fee       = new PnLItem
                {
                    AssetID = GetAssetId(trade.FeeAsset),
                    Value = trade.Fee
                }
            };
        }

        protected virtual MessageOpenPosition CreateOpenPosition(TSymbol symbol, TPosition position)
            => new MessageOpenPosition(symbol.UniqueSymbolId)
            {
                AccountId    = strings.FutureAccountID,
                OpenPrice    = position.Price,
                PositionId = position.Id,
                Quantity     = position.Volume,
                Side         = 낰.HuobiConverter.낿(position.Side)
            };

        /// <summary>
        /// Returns the cached available margin for a currency; an uncached currency gives false
        /// with NaN.
        /// </summary>
        public virtual bool 낒(
            string currency,
            out double available)
        {
            if (this.marginsByCurrency.TryGetValue(currency, out var margin))
            {
                available = margin.MarginAvailable;
                return true;
            }

            available = double.NaN;
            return false;
        }

        #region Additional Methods

        /// <summary>
        /// Hook run at connect before margins are loaded; empty in the base.
        /// </summary>
        protected virtual void PrepareAccount(CancellationToken token) { }

        /// <summary>
        /// Hook run after a margin is cached; notify is false during connect and true for pushed
        /// updates.
        /// </summary>
        protected virtual void OnMarginReceived(
            TMargin margin,
            bool notify = true)
        { }

        /// <summary>
        /// Does nothing when the leverage is unchanged. Otherwise it stores the new value and, if
        /// notify is set, pushes an info ticket such as "Leverage &lt;symbol&gt;: 20x" and a
        /// rebuilt symbol message, so the selector shows the new rate.
        /// </summary>
        protected virtual void SetLeverage(
            TSymbol symbol,
            int leverage,
            bool notify = true)
        {
            if (symbol.LeverageRate == leverage) return;

            symbol.LeverageRate = leverage;
            if (notify)
            {
                var header = loc._(strings.LeverageChanging, null, HuiobiVendorName);
                var value = $"{loc._(strings.Leverage, null, HuiobiVendorName)} {symbol.SymbolName}: {leverage}x";
                var message = MessageDealTicket.CreateInfoDealTicket(header, value);
                PushMessage(message);

                // The cast selects the base class's 낿 overload that builds the symbol message.
                var symbolMessage = ((MarketVendorBase<TSymbol>)this).낿(symbol);
                this.PushMessage(symbolMessage);
            }
        }

        /// <summary>
        /// Converts the total balance to USD through a currency-to-USD cross rate, falling back to
        /// USDT, and then to BTC by dividing by the BTC-to-USD or BTC-to-USDT rate. Example: total
        /// 2 with cross 30000 gives 60000 USD; with BTC at 60000 that is 1 BTC. Without a currency
        /// cross both totals stay 0; without a BTC cross only the BTC total stays 0.
        /// </summary>
        protected virtual void FillTotals(TMargin margin, MessageCryptoAssetBalances balance)
        {
            var usdValue = 0m;
            var btcValue = 0m;

            if (this.냻넎.TryGetCrossRate(margin.Currency, Currencies.USD, out var cross) ||
                this.냻넎.TryGetCrossRate(margin.Currency, Currencies.USDT, out cross))
            {
                usdValue = (decimal)balance.TotalBalance * (decimal)cross;
            }

            if (this.냻넎.TryGetCrossRate(Currencies.BTC, Currencies.USD, out cross) ||
                this.냻넎.TryGetCrossRate(Currencies.BTC, Currencies.USDT, out cross))
            {
                btcValue = (decimal)(usdValue / (decimal)cross);
            }

            balance.TotalInBTC = (double)btcValue;
            balance.TotalInUSD = (double)usdValue;
        }

        /// <summary>
        /// The vendor is passed as both constructor arguments of the calculator.
        /// </summary>
        internal override IBalanceCalculator 낿(Symbol symbol, Account account)
        {
            return new ContractBalanceCalculator(this, this);
        }

        /// <summary>
        /// Runs one request per symbol within the server's rate limits. The first symbol is
        /// requested alone and blocks, so its response supplies the limit values. The rest run in
        /// parallel batches; after each batch the method sleeps until the latest reset time seen.
        /// The first error or a cancellation stops further batches. symbols must be non-empty,
        /// because the first Dequeue throws InvalidOperationException on an empty queue.
        /// </summary>
        protected 낰.낰낯<IList<TItem>> RequestForSymbols<TItem>(IList<TSymbol> symbols, Func<TSymbol, Task<낰.낰낯<TItem[]>>> request, CancellationToken[] tokens)
        {
            var result     = new 낰.낰낯<IList<TItem>>
            {
                Items = new List<TItem>()
            };
            var symbolsQueue = new Queue<TSymbol>();

            foreach (var symbol in symbols)
                symbolsQueue.Enqueue(symbol);


            var firstResult = request(symbolsQueue.Dequeue()).Result;
            result.Error = firstResult.Error;
            if (!String.IsNullOrEmpty(result.Error))
                return result;

            if (firstResult.Items != null)
                result.Items.AddRange(firstResult.Items);

            var requestsInfo = firstResult.Limits;
            // Without limit information, or with MaxLimit zero or less, only the first symbol's
            // items are returned and the remaining symbols are never requested.
            if (requestsInfo == null || requestsInfo.MaxLimit <= 0)
                return result;

            var available = requestsInfo.Available;
            var maxlimit  = requestsInfo.MaxLimit;
            var timeReset = requestsInfo.TimeReset;

            while (symbolsQueue.Count > 0)
            {
                var tasks = new List<Task>();

                if (tokens.Any(t => t.IsCancellationRequested)) return result;

                // The first batch is sized by Available from the first response and later batches
                // by MaxLimit. Example: 10 symbols with Available 3 and MaxLimit 5 gives 1 + 3 + 5
                // + 1. If Available is 0, that round sends nothing, only waits for the reset.
                var count = Math.Min(symbolsQueue.Count, available);

                for (var i = 0; i < count; i++)
                {
                    var task = request(symbolsQueue.Dequeue())
                        .ContinueWith(taskResult =>
                        {
                            var limitResult = taskResult.Result;

                            // A continuation that sees cancellation drops its items without
                            // recording anything.
                            if (tokens.Any(t => t.IsCancellationRequested)) return;

                            // Continuations run concurrently, so the shared result, its item list
                            // and timeReset are updated only under this lock.
                            lock (result)
                            {
                                // The reset time only moves forward, so the pause after the batch
                                // waits for the latest reset any response reported.
                                if (limitResult.Limits != null && limitResult.Limits.TimeReset > timeReset)
                                    timeReset = limitResult.Limits.TimeReset;

                                if (!String.IsNullOrEmpty(limitResult.Error))
                                {
                                    // With several failing requests in one batch, the last error
                                    // recorded wins; items from that response are not added.
                                    result.Error = limitResult.Error;
                                    return;
                                }

                                if (limitResult.Items != null)
                                    result.Items.AddRange(limitResult.Items);
                            }
                        });

                    tasks.Add(task);
                }

                Task.WaitAll(tasks.ToArray());
                if (tokens.Any(t => t.IsCancellationRequested)) return result;

                if (result.Error != null)
                    return result;

                if (timeReset != DateTime.MinValue)
                {
                    var currTime  = Core.Instance.TimeUtils.DateTimeUtcNow;
                    var sleepTime = timeReset - currTime;

                    // Sleeping only for a positive gap means a reset time already in the past
                    // starts the next batch immediately.
                    if (sleepTime > TimeSpan.Zero)
                        Thread.Sleep(sleepTime);
                }

                available = maxlimit;
            }

            return result;
        }

        #endregion

        #endregion
    }
}
