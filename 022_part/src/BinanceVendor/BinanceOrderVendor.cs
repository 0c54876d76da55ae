/*
 * Adds futures-specific order, position, leverage and margin handling on top of the Binance
 * trading vendor base. Connect loads open positions, leverage info, position mode, multi-asset
 * margin state, asset indices and per-symbol configuration into Context.Cache, failing the
 * connection on the first error or cancellation. OnConnected then starts three repeaters that keep
 * account info, positions and symbol configuration current. Stream events such as listen-key
 * expiry, margin calls, account config updates, executions and account updates are written into
 * the same cache and passed on as platform messages built by Factory. Callbacks wired through the
 * Factory setter send leverage, margin-type, hedge-mode and margin-mode changes to the exchange
 * and update the cache only after a successful response.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using StreamConnectionManager;
using StreamConnectionManager.Models;
using BinanceAPI;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using BinanceVendor.Common;
using static BinanceVendor.Common.ResponseHelper;

namespace BinanceVendor
{
    internal class BinanceOrderVendor : 낗.BinanceTradingVendorBase
    {
        /// <summary>
        /// Holds ids of executions whose order type is Strings.Text.CONDITIONAL() and whose status
        /// is Strings.Text.FILLED(). OnExecution adds to it, and CreateStopOrdersIfNeeded polls it
        /// before sending stop-loss or take-profit orders for a market order.
        /// </summary>
        private readonly HashSet<string> cancelledOrders;
        /// <summary>
        /// Guards position updates. OnAccountUpdate takes it while it merges stream positions, and
        /// OnPositionTaskChanged takes it while it compares liquidation prices, so neither reads a
        /// position the other is half-way through changing.
        /// </summary>
        private readonly object positionLocker;
        /// <summary>
        /// Set in Connect from ApiClient. Connect fails when the cast gives null, so members that
        /// run after a successful connect call it without a null check.
        /// </summary>
        private IBinanceFuturesTradingClient ApiClient_trd;
        /// <summary>
        /// Null when ApiClient lacks the multi-asset interface. Connect and OnHealthTimerTick check
        /// it before use.
        /// </summary>
        private IBinanceMultiAssetClient ApiClient_mrg;
        /// <summary>
        /// Null when ApiClient lacks the symbol-configuration interface. Connect skips the
        /// configuration load in that case, and OnSymbolConfigurationChanged(string, token) calls
        /// it through ?. so nothing is requested.
        /// </summary>
        private IBinanceSymbolConfigurationClient ApiClient_cfg;

        public override BinanceFactory Factory
        {
            get => base.Factory;
            // Hooks this vendor's handlers into the factory and account worker before the value is
            // stored. Because it is an init accessor, this wiring happens once, when the object is
            // built.
            init
            {
                // Only a BinanceOrderFactory carries the leverage and margin-type callbacks. Any
                // other factory is stored without them, and those settings then never reach the
                // exchange from here.
                if (value is BinanceOrderFactory orderFactory)
                {
                    orderFactory.OnLeverageChangedCallback = OnLeverageChanged;
                    orderFactory.OnMarginTypeChangedCallback = OnMarginTypeChanged;
                }

                // The null-conditional lets a null factory through without throwing. In that case
                // neither hedge-mode nor margin-mode callbacks are set.
                if (value?.AccountWorker is BinanceAccountWorker accountWorker)
                {
                    accountWorker.OnHedgeModeChangedCallback = OnHedgeModeChanged;
                    accountWorker.OnMarginModeChangedCallback = OnMarginModeChanged;
                }

                base.Factory = value;
            }
        }

        /// <summary>
        /// Receives a symbol info message every time cached leverage, margin type or symbol
        /// configuration changes for a known symbol.
        /// </summary>
        public ISymbolVendor SymbolVendor { get; init; }
        /// <summary>
        /// Supplies the PnL, margin and settlement-asset arithmetic used by CalculatePnL,
        /// GetMarginInfo and GetOrderMargin.
        /// </summary>
        public BinanceAccountCalculator AccountCalculator { get; init; }

        public BinanceOrderVendor(StreamConnectionManagerConfig manager)
            : base(manager)
        {
            cancelledOrders = new HashSet<string>();
            positionLocker = new object();
        }

        /// <summary>
        /// Builds the cache in a fixed order, and each fetch checks its error and then the
        /// cancellation token before going on. Any single failure returns a failed or cancelled
        /// result, and the cache keeps whatever the earlier steps already stored.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            // If the base connection did not reach Connected, none of the futures data is loaded.
            var result = base.Connect(parameters);
            if (result.State != ConnectionState.Connected)
                return result;

            var token = parameters.CancellationToken;
            var progress = parameters.ConnectingProgress;

            // ApiClient_trd is required, while the multi-asset and configuration clients below are
            // optional and may stay null.
            ApiClient_trd = ApiClient as IBinanceFuturesTradingClient;
            if (ApiClient_trd == null)
                return ConnectionResult.CreateFail(Strings.Text.TheClientDoesntImplementIBinanceFuturesTradingClient(), null);

            ApiClient_mrg = ApiClient as IBinanceMultiAssetClient;
            ApiClient_cfg = ApiClient as IBinanceSymbolConfigurationClient;
            progress.Report(Strings.Text.GettingOpenedPositions());
            var openedPositions = GetSync(ApiClient_trd.GetPositionsAsync(token: token), out var error);
            if (error != null)
                return ConnectionResult.CreateFail(error.ToString(), null);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.Text.Cancelled());

            // Passing false stores each position and its leverage and margin type without pushing
            // symbol info messages during connect.
            foreach (var position in openedPositions)
                OnPositionChanged(position, false);

            progress.Report(Strings.Text.GettingLeverageInfo());
            var leverageInfo = GetSync(ApiClient_trd.GetLeverageInfoAsync(token: token), out error);
            if (error != null)
                return ConnectionResult.CreateFail(error.ToString(), null);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.Text.Cancelled());

            // One entry is stored per symbol, and a later item with the same symbol overwrites an
            // earlier one.
            foreach (var info in leverageInfo)
                Context.Cache.LeverageInfo[info.Symbol] = info;

            // OneWay is the default. On testnet the position-mode query is skipped, so the netting
            // type stays OneWay there.
            Context.Cache.NettingType = NettingType.OneWay;
            if (!Context.Settings.IsTestnet)
            {
                progress.Report(Strings.Text.GettingPositionMode());
                var positionMode = GetSync(ApiClient_trd.GetPositionModeAsync(token: token), out error);
                if (error != null)
                    return ConnectionResult.CreateFail(error.ToString(), null);
                if (token.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(Strings.Text.Cancelled());

                // IsDualSidePosition true maps to Hedge, and false maps to OneWay.
                Context.Cache.NettingType = positionMode.IsDualSidePosition ? NettingType.Hedge : NettingType.OneWay;
                // Multi-asset margin and asset indices are fetched only when the feed name equals
                // Strings.Text.BinanceCoinF() and the client implements the multi-asset interface.
                if (Context.Settings.FeedName == Strings.Text.BinanceCoinF() && ApiClient_mrg != null)
                {
                    progress.Report(Strings.Text.GettingMultiAssetsMargin());
                    var multiAssetsMarginResult = GetSync(ApiClient_mrg.GetMultiAssetsModeAsync(token: token), out error);
                    if (error != null)
                        return ConnectionResult.CreateFail(error.ToString(), null);
                    if (token.IsCancellationRequested)
                        return ConnectionResult.CreateCancelled(Strings.Text.Cancelled());

                    Context.Cache.MarginMode = multiAssetsMarginResult.IsMultiAssetsMargin ? Strings.Text.MultiAssets() : Strings.Text.SingleAsset();
                    progress.Report(Strings.Text.GettingAssetIndices());
                    var assetIndices = GetSync(ApiClient_mrg.GetAssetIndicesAsync(token: token), out error);
                    if (error != null)
                        return ConnectionResult.CreateFail(error.ToString(), null);
                    if (token.IsCancellationRequested)
                        return ConnectionResult.CreateCancelled(Strings.Text.Cancelled());

                    // ToDictionary throws if two asset indices share the same Symbol.
                    Context.Cache.AssetIndices = assetIndices.ToDictionary(ai => ai.Symbol, ai => ai);
                }

                if (ApiClient_cfg != null)
                {
                    progress.Report(Strings.Text.GettingSymbolsConfiguration());
                    var symbolsConfiguration = GetSync(ApiClient_cfg.GetSymbolsConfigurationAsync(token: token), out error);
                    if (error != null)
                        return ConnectionResult.CreateFail(error.ToString(), null);
                    if (token.IsCancellationRequested)
                        return ConnectionResult.CreateCancelled(Strings.Text.Cancelled());
                    
                    // A null configuration leaves the cache as it was. A non-null one replaces it
                    // fully: the cache is cleared first, so symbols missing from the response drop
                    // out.
                    if (symbolsConfiguration != null)
                    {
                        Context.Cache.SymbolsConfiguration.Clear();
                        // Each call also writes the symbol's leverage into CurrentLeverage. The
                        // changed flag it returns is ignored here, because no symbol info is
                        // pushed during connect.
                        foreach (var symbol in symbolsConfiguration)
                            OnSymbolConfigurationChanged(symbol);
                    }
                }
            }

            return ConnectionResult.CreateSuccess(Strings.Text.Cancelled(), null);
        }

        /// <summary>
        /// Starts the refresh loops before the base runs its own connected logic: account info and
        /// asset indices every 10 seconds, positions every 10 seconds, and symbol configuration
        /// every minute.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            ActionRepeater.BeginRepeat(OnHealthTimerTick, TimeSpan.FromSeconds(10));
            ActionRepeater.BeginRepeat(OnPositionChanged, TimeSpan.FromSeconds(10));
            ActionRepeater.BeginRepeat(OnSymbolConfigurationChanged, TimeSpan.FromMinutes(1));

            base.OnConnected(token);
        }

        /// <summary>
        /// Adds this vendor's rules to the base list. The untyped rules are general switches, and
        /// the per-order-type rules after them turn expiration changes and closing orders on only
        /// for Market. Limit, StopLimit, MarketIfTouched, TakeProfitAndStop and TrailingStop get
        /// false.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var messages = base.GetRules(token);
            messages.Add(new MessageRule { Name = Strings.Text.ChangeExpirationTypes(), Value = true });
            messages.Add(new MessageRule { Name = Strings.Text.ClosingOrders(), Value = false });
            messages.Add(new MessageRule { Name = Strings.Text.CancelMultipleOrders(), Value = true });
            messages.Add(new MessageRule { Name = Strings.Text.CancelOrderbyPrice(), Value = true });
            messages.Add(new MessageRule { Name = Strings.Text.ReplaceOrder(), Value = true });

            AddOrderTypeRule(Strings.Text.ChangeExpirationTypesForOrderType(), Strings.Text.Market(), true, ref messages);
            AddOrderTypeRule(Strings.Text.ClosingOrdersForOrderType(), Strings.Text.Market(), true, ref messages);
            AddOrderTypeRule(Strings.Text.ChangeExpirationTypesForOrderType(), Strings.Text.Limit(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ClosingOrdersForOrderType(), Strings.Text.Limit(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ChangeExpirationTypesForOrderType(), Strings.Text.StopLimit(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ClosingOrdersForOrderType(), Strings.Text.StopLimit(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ChangeExpirationTypesForOrderType(), Strings.Text.MarketIfTouched(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ClosingOrdersForOrderType(), Strings.Text.MarketIfTouched(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ChangeExpirationTypesForOrderType(), Strings.Text.TakeProfitAndStop(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ClosingOrdersForOrderType(), Strings.Text.TakeProfitAndStop(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ChangeExpirationTypesForOrderType(), Strings.Text.TrailingStop(), false, ref messages);
            AddOrderTypeRule(Strings.Text.ClosingOrdersForOrderType(), Strings.Text.TrailingStop(), false, ref messages);

            return messages;
        }

        /// <summary>
        /// Reads Context.Cache.OpenedPositions rather than the full Positions cache, so closed
        /// entries do not come back from this call.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var positions = new List<MessageOpenPosition>();
            foreach (var position in Context.Cache.OpenedPositions)
            {
                var message = Factory.CreateOpenPositionMessage(position);
                positions.Add(message);
            }
            return positions;
        }

        /// <summary>
        /// Chooses one of three ways to compute PnL. With no PositionId it prices a hypothetical
        /// trade from the given prices. With a PositionId and CalculatePnlLocally it recomputes the
        /// value from the cache. Otherwise it takes the exchange-reported UnrealizedProfit. Unknown
        /// symbols, a missing mark price, or a missing cached position fall back to the base
        /// result.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!Context.Cache.Symbols.TryGetValue(parameters.Symbol.Id, out var symbol))
                return base.CalculatePnL(parameters);

            // pnlPerc starts as NaN so that it stays NaN whenever margin cannot be found or comes
            // out as zero, instead of dividing by zero.
            double pnl, pnlPerc = double.NaN, margin;
            PnLItem pnlItem;

            if (string.IsNullOrEmpty(parameters.PositionId))
            {
                pnl = AccountCalculator.CalculatePnL(parameters.Side, parameters.Quantity, symbol.ContractSize, parameters.OpenPrice, parameters.ClosePrice);
                // Under ROI the percentage is PnL divided by margin at the cached leverage. For a
                // symbol with no cached leverage, margin is 0 and the percentage stays NaN.
                if (Context.Settings.PnlCalculationFormula == PnlCalculationFormula.ROI)
                {
                    if (Context.Cache.CurrentLeverage.TryGetValue(parameters.Symbol.Id, out var leverage))
                        margin = AccountCalculator.CalculateMargin(parameters.Quantity, symbol.ContractSize, parameters.OpenPrice, leverage);
                    else
                        margin = 0.0;

                    if (margin != 0.0)
                        pnlPerc = pnl / margin;
                }
                else
                {
                    // Price-ratio percentage: a buy opened at 100 and closed at 110 gives 110/100
                    // - 1 = 0.1, and a sell opened at 100 and closed at 80 gives 100/80 - 1 =
                    // 0.25.
                    pnlPerc = (parameters.Side == Side.Buy
                        ? parameters.ClosePrice / parameters.OpenPrice
                        : parameters.OpenPrice / parameters.ClosePrice) - 1;
                }
            }
            else if (Context.Settings.CalculatePnlLocally)
            {
                var closePrice = parameters.ClosePrice;
                // With MarkPrice selected, the cached premium-index mark price replaces the
                // caller's close price in both the PnL and the percentage below.
                if (Context.Settings.PnlCalculationPrice == PnlCalculationPrice.MarkPrice)
                {
                    if (!Context.Cache.PremiumIndices.TryGetValue(parameters.Symbol.Id, out var premiumIndex))
                        return base.CalculatePnL(parameters);

                    closePrice = (double)premiumIndex.MarkPrice;
                }

                pnl = AccountCalculator.CalculatePnL(parameters.Side, parameters.Quantity, symbol.ContractSize, parameters.OpenPrice, closePrice);
                if (Context.Settings.PnlCalculationFormula == PnlCalculationFormula.ROI)
                {
                    if (Context.Cache.CurrentLeverage.TryGetValue(parameters.Symbol.Id, out var leverage))
                        margin = AccountCalculator.CalculateMargin(parameters.Quantity, symbol.ContractSize, parameters.OpenPrice, leverage);
                    else
                        margin = 0.0;

                    if (margin != 0.0)
                        pnlPerc = pnl / margin;
                }
                else
                {
                    // The non-ROI percentage for an existing position uses the cached entry price
                    // instead of the caller's open price. Without a cached position or entry
                    // price, the base result is used.
                    if (!Context.Cache.Positions.TryGetValue(parameters.PositionId, out var position) || !position.EntryPrice.HasValue)
                        return base.CalculatePnL(parameters);

                    // The sign of Amount picks the direction. With entry 50 and close 55, a
                    // positive amount gives 55/50 - 1 = 0.1, and a negative amount gives 50/55 - 1
                    // ≈ -0.091.
                    pnlPerc = (position.Amount > 0.0 ? closePrice / position.EntryPrice.Value : position.EntryPrice.Value / closePrice) - 1;
                }
            }
            else
            {
                // Uses the exchange's own unrealized profit. Margin is rebuilt from the cached
                // amount, entry price and leverage, and if any of those is missing the percentage
                // stays NaN.
                if (!Context.Cache.Positions.TryGetValue(parameters.PositionId, out var position) || !position.UnrealizedProfit.HasValue)
                    return base.CalculatePnL(parameters);

                pnl = position.UnrealizedProfit.Value;
                if (position.Amount != null && position.EntryPrice != null && position.Leverage != null)
                    margin = AccountCalculator.CalculateMargin(position.Amount.Value, symbol.ContractSize, position.EntryPrice.Value, position.Leverage.Value);
                else
                    margin = 0.0;

                if (margin != 0.0)
                    pnlPerc = pnl / margin;
            }

            pnlItem = new PnLItem
            {
                AssetID = AccountCalculator.GetSettlementAssetId(symbol),
                Value = pnl,
                ValuePercent = pnlPerc,
            };
            // A hypothetical trade is reported as NetPnL and an existing position as GrossPnL,
            // with the same item in each case.
            return string.IsNullOrEmpty(parameters.PositionId)
                ? new PnL { NetPnL = pnlItem }
                : new PnL { GrossPnL = pnlItem };
        }

        /// <summary>
        /// Places the order through the base first and then handles the stop-loss and take-profit
        /// orders. Because that step can wait up to 30 seconds, this call can take that long to
        /// return when SL/TP are attached.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters request)
        {
            var result = base.PlaceOrder(request);
            CreateStopOrdersIfNeeded(request, result.OrderId);
            return result;
        }

        private void CreateStopOrdersIfNeeded(OrderRequestParameters request, string orderId)
        {
            // Protective orders are sent only for a market order that got an id and carries at
            // least one of stop-loss or take-profit. Every other request returns at once.
            if (string.IsNullOrEmpty(orderId) || request.OrderTypeId != Strings.Text.Market() || (request.StopLoss == null && request.TakeProfit == null))
                return;

            // The two sources are linked, so the wait ends on a 30-second timeout or when the
            // caller cancels.
            var timeSource = new CancellationTokenSource(TimeSpan.FromSeconds(30));
            var linkedSource = CancellationTokenSource.CreateLinkedTokenSource(timeSource.Token, request.CancellationToken);
            var cancellationToken = linkedSource.Token;
            // Polls every 100 ms until OnExecution records this order id. A 30-second timeout
            // gives roughly 300 checks before giving up.
            while (!cancellationToken.IsCancellationRequested && !cancelledOrders.Contains(orderId))
                Thread.Sleep(100);
            // On timeout or caller cancellation, no protective order is sent.
            if (cancellationToken.IsCancellationRequested)
                return;

            // A buy takes the cached ask and a sell the cached bid. With no Level1 entry the price
            // stays 0 and is passed on as is.
            decimal price = default;
            if (Context.Cache.Level1.TryGetValue(request.SymbolId, out var level1))
                price = request.Side == Side.Buy ? level1.Ask : level1.Bid;
            // Protective orders close the position, so they go on the side opposite the parent
            // order.
            var side = request.Side == Side.Buy ? Side.Sell : Side.Buy;
            if (request.StopLoss != null)
            {
                // This overwrites the holder's quantity on the caller's request object with the
                // parent order's quantity.
                request.StopLoss.Quantity = request.Quantity;
                CreateStopOrder(request.SymbolId, side, request.StopLoss, price, cancellationToken);
            }
            if (request.TakeProfit != null)
            {
                request.TakeProfit.Quantity = request.Quantity;
                CreateStopOrder(request.SymbolId, side, request.TakeProfit, price, cancellationToken);
            }
        }

        /// <summary>
        /// Picks the order type string from holder.Type: SL maps to Strings.Text.STOP_MARKET(), and
        /// anything else maps to Strings.Text.TAKE_PROFIT_MARKET(). The request is sent without
        /// waiting, and its outcome is handled in a continuation.
        /// </summary>
        private void CreateStopOrder(string symbol, Side side, SlTpHolder holder, decimal price, CancellationToken token)
        {
            var queryParams = Factory.CreateQueryParams(symbol, side, holder.Type == CloseOrderType.SL ? Strings.Text.STOP_MARKET() : Strings.Text.TAKE_PROFIT_MARKET(), price, holder);
            var task = ApiClient.NewOrderAsync(queryParams, token: token);
            // Because the continuation is registered with the same token, it does not run if that
            // token is cancelled first, and then no refusal or order message is pushed.
            task.ContinueWith(t =>
            {
                var response = GetSync(t, out var error);
                // An error becomes a refusal ticket that names the symbol. A response, if any, is
                // pushed as a new order.
                if (error != null)
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket($"{error}{Strings.Text.SymbolPrefix()}{symbol}{Strings.Text.SymbolSuffix()}"));
                if (response != null)
                    PushOrder(response, Strings.Text.New(), false);
            }, token);
        }

        /// <summary>
        /// Without batch support on the client, the base implementation handles the whole request.
        /// </summary>
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            if (ApiClient is not IBinancePlaceMultipleOrdersClient orderManagementClient)
                return base.PlaceMultiOrder(parameters);

            // Sends orders in groups of five: 12 orders go as batches of 5, 5 and 2. A failed
            // batch pushes a refusal, and the loop still goes on to the next batch.
            for (var i = 0; i < parameters.OrderParameters.Length; i += 5)
            {
                var batch = parameters.OrderParameters.Skip(i).Take(5).ToArray();
                var queryParamsBatch = batch.Select(CreateQueryParams).ToArray();
                var orders = GetSync(orderManagementClient.PlaceMultipleOrdersAsync(queryParamsBatch, token: parameters.CancellationToken), out var error);
                if (error != null)
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
                if (orders != null)
                {
                    // Responses are matched to requests by position, so orders[j] is treated as
                    // the answer to batch[j].
                    for (var j = 0; j < orders.Length; j++)
                    {
                        var order = orders[j];
                        // An order with a non-empty Message counts as refused, and its ticket
                        // names the symbol. Accepted orders go on to the SL/TP step, which can
                        // wait up to 30 seconds for each order in turn.
                        if (!string.IsNullOrEmpty(order.Message))
                            PushMessage(MessageDealTicket.CreateRefuseDealTicket(BinanceError.Format(order) + Strings.Text.SymbolPrefix() + batch[j].Symbol?.Name + Strings.Text.SymbolSuffix()));
                        else
                            CreateStopOrdersIfNeeded(batch[j], order.OrderId.ToString());
                    }
                }
            }

            // Reports success for the request in every case once batching ran. Per-order and
            // per-batch failures are reported only through refusal tickets.
            return TradingOperationResult.CreateSuccess(parameters.RequestId, null);
        }

        /// <summary>
        /// Closes by placing an opposite-side market order for CloseQuantity. It goes through this
        /// class's PlaceOrder, but since no stop-loss or take-profit is set, the SL/TP step returns
        /// at once.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var position = parameters.Position;
            var openParameters = new PlaceOrderRequestParameters
            {
                Symbol = position.Symbol,
                Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
                OrderTypeId = Strings.Text.Market(),
                Quantity = parameters.CloseQuantity,
            };
            // Reads the parameter collection, sets key 100 to ReduceOnly, and assigns the
            // collection back to the request.
            var additionalParameters = openParameters.AdditionalParameters;
            additionalParameters.AddOrUpdate(100, BinanceOrderParameters.ReduceOnly);
            openParameters.AdditionalParameters = additionalParameters;
            return PlaceOrder(openParameters);
        }

        /// <summary>
        /// Builds the margin panel for an order ticket. It returns null when the settlement asset
        /// is not among the connection's assets or the cached account has no balance for it, and
        /// unknown symbols go to the base.
        /// </summary>
        public override MarginInfo GetMarginInfo(OrderRequestParameters orderRequestParameters)
        {
            if (!Context.Cache.Symbols.TryGetValue(orderRequestParameters.SymbolId, out var symbol))
                return base.GetMarginInfo(orderRequestParameters);

            var settings = new List<SettingItem>();
            var settlementCurrency = AccountCalculator.GetSettlementAssetId(symbol);
            var security = orderRequestParameters.Symbol.Connection.BusinessObjects.Assets.FirstOrDefault(asset => asset.Id == settlementCurrency);
            var assetAccount = Context.Cache.AccountInfo?.Balances?.FirstOrDefault(balance => balance.Asset == settlementCurrency);
            if (assetAccount == null || security == null)
                return null;

            // A symbol with no cached leverage uses -1, which is passed to the margin estimate and
            // also shown in the Leverage label.
            if (!Context.Cache.CurrentLeverage.TryGetValue(orderRequestParameters.SymbolId, out var leverage))
                leverage = -1;
            var orderMargin = GetOrderMargin(orderRequestParameters, leverage);
            var totalUsedMarginPercent = Context.Cache.AccountInfo.MarginRatio;
            var totalUsedMargin = Context.Cache.AccountInfo.TotalMaintMargin;
            var marginBalance = assetAccount.MarginBalance;
            var unrealizedProfit = assetAccount.UnrealizedProfit;
            settings.Add(new SettingItemLabel(Strings.Text.OrderMargin(), security.FormatPriceWithCurrency(orderMargin)));
            // A NaN margin ratio is shown as the not-available text, not as a number.
            settings.Add(new SettingItemLabel(Strings.Text.TotalMarginUsedPercent(), double.IsNaN(totalUsedMarginPercent) ? Strings.Text.NotAvailable() : totalUsedMarginPercent.ToString(Strings.Text.Double2Format())));
            settings.Add(new SettingItemLabel(Strings.Text.TotalMarginUsed(), security.FormatPriceWithCurrency(totalUsedMargin)));
            // Only one of the two cross-margin rows is visible at a time, chosen by the cached
            // margin mode: margin balance for single-asset mode and total equity for multi-assets
            // mode.
            settings.Add(new SettingItemLabel(Strings.Text.CrossMarginBalance(), security.FormatPriceWithCurrency(marginBalance)) { Visible = Context.Cache.MarginMode == Strings.Text.SingleAsset() });
            settings.Add(new SettingItemLabel(Strings.Text.CrossMarginUsed(), security.FormatPriceWithCurrency(Context.Cache.AccountInfo.TotalEquity)) { Visible = Context.Cache.MarginMode == Strings.Text.MultiAssets() });
            settings.Add(new SettingItemLabel(Strings.Text.UnrealizedProfitLoss(), security.FormatPriceWithCurrency(unrealizedProfit)));
            settings.Add(new SettingItemLabel(Strings.Text.Leverage(), $"{leverage}{Strings.Text.PeriodX()}"));

            return new MarginInfo(settings.ToArray());
        }

        /// <summary>
        /// A null or empty id list goes to the base. Portfolio-margin accounts cancel one order at
        /// a time. Other accounts use batch cancels.
        /// </summary>
        private protected override void CancelOrders(string symbol, string[] ids, bool? isEmulated, CancellationToken token)
        {
            if (ids == null || ids.Length == 0)
            {
                base.CancelOrders(symbol, ids, isEmulated, token);
                return;
            }

            if (Context.ConnectionSettings.IsPortfolioMargin)
            {
                foreach (var id in ids)
                    CancelOrder(symbol, id, token);
                return;
            }

            const int maxIDsParam = 10;
            for (var i = 0; i < ids.Length; i += maxIDsParam)
            {
                // Takes chunks of at most 10 ids: 23 ids become ids 0–9, 10–19 and 20–22.
                // long.Parse throws on any id that is not numeric.
                var idsChunk = ids.Skip(i).Take(Math.Min(maxIDsParam, ids.Length - i)).Select(long.Parse).ToArray();
                var result = GetSync(ApiClient_trd.CancelOrdersAsync(symbol, idsChunk, token: token), out var error);
                // Each chunk's result and error are reported separately, so a failed chunk does
                // not stop later chunks.
                OnOrdersCanceled(symbol, result, error);
            }
        }

        private void CancelOrder(string symbol, string id, CancellationToken token)
        {
            // The cached order, if any, supplies its OrderType to the cancel request. If it is not
            // cached, OrderType is sent as null.
            Context.Cache.Orders.TryGetValue(id, out var order);
            var result = GetSync(ApiClient.CancelOrderAsync(new BinanceCancelOrderQueryParams
            {
                Symbol = symbol,
                OrderId = long.Parse(id),
                OrderType = order?.OrderType,
            }, token: token), out var error);
            // Wraps the single response into the multi-order result shape so that OnOrdersCanceled
            // handles both paths. A response with an empty Symbol is passed as null.
            OnOrdersCanceled(symbol, result != null && !string.IsNullOrEmpty(result.Symbol) ? new BinanceCancelAllOrdersResult { Orders = new[] { result } } : null, error);
        }

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            // Describes three reports by id. Commission history and trade history take a symbol
            // and a time range, while account movements take only a time range.
            return new List<MessageReportType>
            {
                new MessageReportType
                {
                    Id = 1,
                    Name = Strings.Text.GetCommissionHistory(),
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemSymbol(Strings.Text.Symbol(), null),
                        new SettingItemDateTime(Strings.Text.StartTime(), default),
                        new SettingItemDateTime(Strings.Text.EndTime(), default),
                    }
                },
                new MessageReportType
                {
                    Id = 2,
                    Name = Strings.Text.GetTradeHistory(),
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemSymbol(Strings.Text.Symbol(), null),
                        new SettingItemDateTime(Strings.Text.StartTime(), default),
                        new SettingItemDateTime(Strings.Text.EndTime(), default),
                    }
                },
                new MessageReportType
                {
                    Id = 5,
                    Name = Strings.Text.GetAccountMovements(),
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemDateTime(Strings.Text.StartTime(), default),
                        new SettingItemDateTime(Strings.Text.EndTime(), default),
                    }
                },
            };
        }

        /// <summary>
        /// Handles the three futures-only stream messages here and hands every other message type
        /// to the base.
        /// </summary>
        private protected override void ProcessMessage(StreamMetadata metadata, object data)
        {
            switch (data)
            {
                case BinanceListenKeyExpired keyExpired:
                    OnListenKeyExpired(keyExpired);
                    break;
                case BinanceMarginCall marginCall:
                    OnMarginCall(marginCall);
                    break;
                case BinanceAccountConfigUpdate configUpdate:
                    OnAccountConfigUpdate(configUpdate);
                    break;
                default:
                    base.ProcessMessage(metadata, data);
                    break;
            }
        }

        /// <summary>
        /// Tells the user the listen key expired and then reconnects.
        /// </summary>
        private void OnListenKeyExpired(BinanceListenKeyExpired e)
        {
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(Strings.Text.ListenKeyExpired()));
            Reconnect();
        }

        private void OnMarginCall(BinanceMarginCall e)
        {
            // A margin call with no position list is only logged and shows no ticket.
            if (e.Positions == null)
            {
                Core.Instance.Loggers.Log($"{Strings.Text.MarginCallReceived()}{e}");
                return;
            }

            // The ticket details list the affected symbols joined by the comma text.
            var text = loc._(Strings.Text.MarginCall(), null, Strings.Text.LocalizationGroup());
            var details = $"{Strings.Text.Positions()}{string.Join(Strings.Text.Comma(), e.Positions.Select(position => position.Symbol))}";
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(text, details));
        }

        /// <summary>
        /// Handles a leverage update from the stream. It ignores updates meant for another events
        /// route, those for symbols not in the cache, and those with unchanged leverage.
        /// </summary>
        private void OnAccountConfigUpdate(BinanceAccountConfigUpdate update)
        {
            if (Context.Settings.EventsRoute != update.EventsRoute)
                return;

            var leverage = update.SymbolLeverage;
            if (leverage?.Symbol == null || !Context.Cache.Symbols.TryGetValue(leverage.Symbol, out var symbol))
                return;

            if (Context.Cache.CurrentLeverage.TryGetValue(leverage.Symbol, out var currentLeverage) && currentLeverage == leverage.Leverage)
                return;

            // The cache is updated before the messages are pushed, so the symbol info message
            // already carries the new leverage. A symbol-configuration refresh for that symbol
            // then follows.
            Context.Cache.CurrentLeverage[leverage.Symbol] = leverage.Leverage;
            SymbolVendor.PushMessage(Factory.CreateSymbolInfoMessage(symbol));
            OnLeverageChanged(leverage.Symbol, leverage.Leverage);
            OnSymbolConfigurationChanged(leverage.Symbol, Context.ConnectionCancellation);
        }

        /// <summary>
        /// Records the id before the base processes the execution, so a CreateStopOrdersIfNeeded
        /// loop waiting on this order sees it by its next poll.
        /// </summary>
        private protected override void OnExecution(BinanceExecution e)
        {
            if (e.OrderType == Strings.Text.CONDITIONAL() && e.Status == Strings.Text.FILLED())
                cancelledOrders.Add(e.OrderId.ToString());
            base.OnExecution(e);
        }

        /// <summary>
        /// Merges the positions and balances from a futures account update. Updates without futures
        /// data are ignored.
        /// </summary>
        private protected override void OnAccountUpdate(BinanceAccountUpdate e)
        {
            if (e.FuturesAccountUpdateData == null)
                return;

            lock (positionLocker)
            {
                foreach (var position in e.FuturesAccountUpdateData.Positions)
                {
                    // A position with no update time takes the event's transaction time.
                    position.UpdateTime ??= e.TransactionTime;
                    OnPositionChanged(position);
                }
            }

            // Balances are updated outside the position lock, and a single account message follows
            // for the whole update.
            foreach (var balance in e.FuturesAccountUpdateData.Balances)
                Context.Cache.AccountInfo.UpdateBalance(balance);
            PushMessage(Factory.CreateAccountMessage());
        }

        /// <summary>
        /// Parses the setting's value text into a NettingType by description. An unparsable value,
        /// or one equal to the cached type, sends nothing.
        /// </summary>
        private void OnHedgeModeChanged(SettingItem settingItem)
        {
            var nettingType = default(NettingType);
            if (!StringExtensions.TryParseDescription<NettingType>(settingItem.Value.ToString(), ref nettingType) || Context.Cache.NettingType == nettingType)
                return;

            ApiClient_trd.ChangePositionModeAsync(nettingType == NettingType.Hedge, BinanceRequestPriority.Repeater, Context.ConnectionCancellation)
                .ContinueWith(t =>
                {
                    var result = t.Result;
                    if (result == null)
                        return;

                    if (result.Error != null)
                    {
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(result.Error.ToString()));
                        return;
                    }

                    // The cached netting type changes only when the response has content. A null
                    // result or a null content leaves it unchanged, with no message.
                    if (result.Content != null)
                    {
                        Context.Cache.NettingType = nettingType;
                        PushMessage(Factory.CreateAccountMessage());
                    }
                });
        }

        /// <summary>
        /// The requested mode is compared as a string with the cached mode, and nothing is sent
        /// when they match.
        /// </summary>
        private void OnMarginModeChanged(SettingItem settingItem)
        {
            var marginMode = settingItem.Value.ToString();
            if (Context.Cache.MarginMode == marginMode)
                return;

            ApiClient_mrg.ChangeMultiAssetsModeAsync(marginMode == Strings.Text.MultiAssets(), BinanceRequestPriority.Repeater, Context.ConnectionCancellation)
                .ContinueWith(t =>
                {
                    var result = GetSync(t, out var error);
                    if (error != null)
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(Strings.Text.ChangeMultiAssetsMargin(), error.ToString()));
                    else if (result != null)
                    {
                        // Only a response code of 200 updates the cached mode and shows a success
                        // ticket. Any other code shows the whole response as a refusal.
                        if (result.Code == 200)
                        {
                            Context.Cache.MarginMode = marginMode;
                            PushMessage(Factory.CreateAccountMessage());
                            PushMessage(MessageDealTicket.CreateInfoDealTicket(Strings.Text.ChangeMultiAssetsMargin(), $"{marginMode}{Strings.Text.IsSetSuccessfully()}"));
                        }
                        else
                            PushMessage(MessageDealTicket.CreateRefuseDealTicket(Strings.Text.ChangeMultiAssetsMargin(), result.ToString()));
                    }
                });
        }

        /// <summary>
        /// settingItem.Text is the symbol and Value is the new leverage. Nothing is sent when the
        /// symbol has no cached leverage or the value equals the cached one.
        /// </summary>
        private void OnLeverageChanged(SettingItem settingItem)
        {
            if (!Context.Cache.CurrentLeverage.TryGetValue(settingItem.Text, out var currentLeverage) || currentLeverage == (int)settingItem.Value)
                return;

            ApiClient_trd.ChangeLeverageAsync(settingItem.Text, (int)settingItem.Value, BinanceRequestPriority.Repeater, Context.ConnectionCancellation)
                .ContinueWith(t =>
                {
                    var result = GetSync(t, out var error);
                    if (error != null)
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
                    else if (result != null)
                    {
                        // The cache is keyed by the symbol in the response, and the follow-up
                        // configuration refresh uses the requested symbol.
                        Context.Cache.CurrentLeverage[result.Symbol] = result.Leverage;
                        SymbolVendor.PushMessage(Factory.CreateSymbolInfoMessage(Context.Cache.Symbols[result.Symbol]));
                        OnLeverageChanged(result.Symbol, result.Leverage);
                        OnSymbolConfigurationChanged(settingItem.Text, Context.ConnectionCancellation);
                    }
                });
        }

        /// <summary>
        /// The margin-type change is sent only when ApiClient supports it and the symbol already
        /// has a cached margin type that differs from the requested one.
        /// </summary>
        private void OnMarginTypeChanged(SettingItem settingItem)
        {
            if (ApiClient as IBinanceChangeMarginTypeClient is not { } changeMarginTypeClient)
                return;

            var marginType = settingItem.GetValue<string>();
            if (Context.Cache.CurrentMarginType.TryGetValue(settingItem.Text, out var currentMarginType) && marginType != currentMarginType)
            {
                changeMarginTypeClient.ChangeMarginTypeAsync(settingItem.Text, marginType, BinanceRequestPriority.Repeater, Context.ConnectionCancellation)
                    .ContinueWith(t =>
                    {
                        var response = GetSync(t, out var error);
                        if (error != null)
                            PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.ToString()));
                        else if (response != null)
                        {
                            // A code of 200 updates the cache, pushes symbol info and shows an
                            // info ticket. Any other code shows the response message as a refusal.
                            if (response.Code == 200)
                            {
                                Context.Cache.CurrentMarginType[settingItem.Text] = marginType;
                                SymbolVendor.PushMessage(Factory.CreateSymbolInfoMessage(Context.Cache.Symbols[settingItem.Text]));
                                OnMarginTypeChanged(settingItem.Text, marginType);
                            }
                            else
                                PushMessage(MessageDealTicket.CreateRefuseDealTicket(response.Message));
                        }
                    });
            }
        }

        /// <summary>
        /// Sends the account request, and for the CoinF feed the asset-index request as well, at
        /// the same time, then waits for both or until the token is cancelled.
        /// </summary>
        private void OnHealthTimerTick(CancellationToken token)
        {
            var tasks = new List<Task>();
            var task1 = ApiClient.GetAccountInformationAsync(BinanceRequestPriority.Repeater, token);
            Task<BinanceResponse<BinanceAssetIndex[]>> task2 = null;
            tasks.Add(task1);
            if (Context.Settings.FeedName == Strings.Text.BinanceCoinF() && ApiClient_mrg != null)
            {
                task2 = ApiClient_mrg.GetAssetIndicesAsync(BinanceRequestPriority.Repeater, token);
                tasks.Add(task2);
            }

            Task.WaitAll(tasks.ToArray(), token);

            if (task2 != null)
            {
                // Errors in the asset-index response are ignored, so the previous indices stay in
                // place.
                var assetIndices = GetSync(task2, out _);
                if (assetIndices != null)
                    Context.Cache.AssetIndices = assetIndices.ToDictionary(ai => ai.Symbol, ai => ai);
            }

            var accountInfo = GetSync(task1, out var error);
            // A missing account response leaves the cached account as it was, with no message.
            if (accountInfo == null)
                return;

            Context.Cache.AccountInfo = accountInfo;
            // The margin mode is recomputed from the account info on every tick, so the cached
            // mode follows the exchange's current value.
            Context.Cache.MarginMode = accountInfo.IsMultiAssetsModeEnabled ? Strings.Text.MultiAssets() : Strings.Text.SingleAsset();
            var message = Factory.CreateAccountMessage();
            PushMessage(message);
        }

        /// <summary>
        /// The repeater's position refresh, sent at Repeater priority. Results go to
        /// OnPositionTaskChanged, which pushes messages only for changed leverage, margin type or
        /// liquidation price.
        /// </summary>
        private void OnPositionChanged(CancellationToken token)
        {
            ApiClient_trd.GetPositionsAsync(BinanceRequestPriority.Repeater, token)
                .ContinueWith(OnPositionTaskChanged, token);
        }

        /// <summary>
        /// The repeater's path: passes a null symbol to the single-symbol overload below.
        /// </summary>
        private void OnSymbolConfigurationChanged(CancellationToken token)
        {
            OnSymbolConfigurationChanged(null, token);
        }

        private void OnSymbolConfigurationChanged(string symbol, CancellationToken token)
        {
            // Nothing is requested when the client has no configuration interface. Results go to
            // OnSymbolsConfigurationChanged, which pushes symbol info only for changed symbols.
            ApiClient_cfg?.GetSymbolsConfigurationAsync(symbol, BinanceRequestPriority.MarketDepth, token)
                .ContinueWith(OnSymbolsConfigurationChanged, token);
        }

        /// <summary>
        /// Always stores the configuration. It returns true when the symbol is new to the cache,
        /// its max notional value changed, or its leverage differs from CurrentLeverage, which it
        /// also updates.
        /// </summary>
        private bool OnSymbolConfigurationChanged(BinanceSymbolConfiguration e)
        {
            var hasChanges = !Context.Cache.SymbolsConfiguration.TryGetValue(e.Symbol, out var sc) || sc.MaxNotionalValue != e.MaxNotionalValue;
            Context.Cache.SymbolsConfiguration[e.Symbol] = e;
            if (!Context.Cache.CurrentLeverage.TryGetValue(e.Symbol, out var leverage) || leverage != e.Leverage)
            {
                Context.Cache.CurrentLeverage[e.Symbol] = e.Leverage;
                hasChanges = true;
            }

            return hasChanges;
        }

        public override void OnStreamReconnected(StreamConnectionKey streamConnectionKey)
        {
            base.OnStreamReconnected(streamConnectionKey);

            // Reloads positions only for the user-data stream whose arguments contain the current
            // listen key. Other reconnected streams are handled by the base alone.
            if (streamConnectionKey.Topic != Strings.Text.USER() ||
                !streamConnectionKey.Arguments.Contains(Context.Cache.ListenKey.Value))
                return;

            OnPositionChanged();
        }

        /// <summary>
        /// A full reload: OnPositionsReloaded pushes a position message and symbol info for every
        /// position returned.
        /// </summary>
        private void OnPositionChanged()
        {
            ApiClient_trd.GetPositionsAsync(token: Context.ConnectionCancellation)
                .ContinueWith(OnPositionsReloaded);
        }

        /// <summary>
        /// Merges the position, pushing symbol info, and then sends an open or closed message built
        /// from the merged cached position, not from the partial update.
        /// </summary>
        private void OnPositionChanged(BinancePosition e)
        {
            OnPositionChanged(e, true);
            if (!Context.Cache.Positions.TryGetValue(e.GetKey(), out var position))
                return;
            
            PushMessage(position.IsOpened()
                ? Factory.CreateOpenPositionMessage(position)
                : Factory.CreateClosedPositionMessage(position));
        }

        /// <summary>
        /// Merges into the existing cached position by its key, or adds it when the key is new.
        /// Leverage and margin type, when present, overwrite the per-symbol caches.
        /// </summary>
        private void OnPositionChanged(BinancePosition position, bool withSymbol)
        {
            if (Context.Cache.Positions.TryGetValue(position.GetKey(), out var oldPosition))
                oldPosition.Update(position);
            else
                Context.Cache.Positions.Add(position.GetKey(), position);

            if (position.Leverage.HasValue)
                Context.Cache.CurrentLeverage[position.Symbol] = position.Leverage.Value;
            if (position.MarginType != null)
                Context.Cache.CurrentMarginType[position.Symbol] = position.MarginType;
            if (withSymbol && Context.Cache.Symbols.TryGetValue(position.Symbol, out var symbol))
                SymbolVendor.PushMessage(Factory.CreateSymbolInfoMessage(symbol));
        }

        /// <summary>
        /// Returns NaN when the symbol has no cached premium index. Otherwise it picks the order's
        /// expected price and passes it, together with the mark price and leverage, to
        /// AccountCalculator.
        /// </summary>
        private double GetOrderMargin(OrderRequestParameters parameters, int leverage)
        {
            if (!Context.Cache.PremiumIndices.TryGetValue(parameters.SymbolId, out var premiumIndex))
                return double.NaN;

            var markPrice = (double)premiumIndex.MarkPrice;
            double price;
            var orderType = parameters.OrderTypeId;
            // A market buy uses ask × 1.0005, so an ask of 200 gives 200.1. A market sell uses the
            // larger of bid and mark price: bid 199 with mark 199.5 gives 199.5. StopLimit uses
            // the trigger price, and every other type uses the limit price.
            if (orderType == Strings.Text.Market())
                price = parameters.Side == Side.Buy ? parameters.Symbol.Ask * 1.0005 : Math.Max(parameters.Symbol.Bid, markPrice);
            else if (orderType == Strings.Text.StopLimit())
                price = parameters.TriggerPrice;
            else
                price = parameters.Price;

            return AccountCalculator.CalculateMargin(new BinanceOrderPreview(parameters.SymbolId, parameters.Side, parameters.Quantity, markPrice, price, leverage));
        }

        /// <summary>
        /// Shows an info ticket with the symbol and its new leverage followed by the PeriodX
        /// suffix.
        /// </summary>
        private void OnLeverageChanged(string symbol, int leverage)
        {
            var warning = loc._(Strings.Text.LeverageChanged(), null, Strings.Text.LocalizationGroup());
            var message = $"{loc._(Strings.Text.LeverageSymbolLabel(), null, Strings.Text.LocalizationGroup())}{Strings.Text.SymbolSeparator()}{symbol}{Strings.Text.ValueSeparator()}{leverage}{Strings.Text.PeriodX()}";
            PushMessage(MessageDealTicket.CreateInfoDealTicket(warning, message));
        }

        /// <summary>
        /// Shows an info ticket with the symbol and its new margin mode.
        /// </summary>
        private void OnMarginTypeChanged(string symbol, string marginMode)
        {
            var warning = loc._(Strings.Text.MarginModeChanged(), null, Strings.Text.LocalizationGroup());
            var message = $"{loc._(Strings.Text.MarginModeSymbolLabel(), null, Strings.Text.LocalizationGroup())}{Strings.Text.SymbolSeparator()}{symbol}{Strings.Text.ValueSeparator()}{marginMode}";
            PushMessage(MessageDealTicket.CreateInfoDealTicket(warning, message));
        }

        private static void AddOrderTypeRule(string messageName, string orderType, object value, ref IList<MessageRule> messages)
        {
            messages.Add(new MessageRule { Name = messageName, OrderTypeId = orderType, Value = value });
        }

        /// <summary>
        /// Adapts Factory.CreateQueryParams to a one-argument method group, so PlaceMultiOrder can
        /// pass it to Select.
        /// </summary>
        private BinanceNewOrderQueryParams CreateQueryParams(PlaceOrderRequestParameters parameters)
        {
            return Factory.CreateQueryParams(parameters);
        }

        /// <summary>
        /// Handles a repeater position refresh. Leverage and margin type are compared only for
        /// symbols already in the cache, and a change in either pushes one info ticket each and at
        /// most one symbol info message.
        /// </summary>
        private void OnPositionTaskChanged(Task<BinanceResponse<BinancePosition[]>> t)
        {
            var positions = GetSync(t, out var error);
            if (positions == null)
                return;

            foreach (var position in positions)
            {
                var isLeverageChanged = false;
                if (position.Leverage != null && Context.Cache.CurrentLeverage.TryGetValue(position.Symbol, out var leverage) && leverage != position.Leverage)
                {
                    isLeverageChanged = true;
                    Context.Cache.CurrentLeverage[position.Symbol] = position.Leverage.Value;
                    OnLeverageChanged(position.Symbol, position.Leverage.Value);
                }

                if (position.MarginType != null && Context.Cache.CurrentMarginType.TryGetValue(position.Symbol, out var marginType) && marginType != position.MarginType)
                {
                    isLeverageChanged = true;
                    Context.Cache.CurrentMarginType[position.Symbol] = position.MarginType;
                    OnMarginTypeChanged(position.Symbol, position.MarginType);
                }

                if (isLeverageChanged && Context.Cache.Symbols.TryGetValue(position.Symbol, out var symbol))
                    SymbolVendor.PushMessage(Factory.CreateSymbolInfoMessage(symbol));
                // The liquidation-price check runs before the merge below, so it compares the
                // fresh position with the old cached one. A change pushes an open-position message
                // built from the fresh data.
                if (position.IsOpened())
                {
                    lock (positionLocker)
                    {
                        if (Context.Cache.Positions.TryGetValue(position.GetKey(), out var p) && p.IsOpened())
                        {
                            if (p.LiquidationPrice != position.LiquidationPrice)
                                PushMessage(Factory.CreateOpenPositionMessage(position));
                        }
                    }
                }
                // Merged with withSymbol false because symbol info was already pushed above when
                // needed.
                OnPositionChanged(position, false);
            }
        }

        /// <summary>
        /// A failed or empty response is dropped. Otherwise symbol info is pushed only for
        /// configurations that changed and whose symbol is cached.
        /// </summary>
        private void OnSymbolsConfigurationChanged(Task<BinanceResponse<BinanceSymbolConfiguration[]>> t)
        {
            var scfg = GetSync(t, out _);
            if (scfg == null)
                return;

            foreach (var item in scfg)
            {
                if (OnSymbolConfigurationChanged(item) && Context.Cache.Symbols.TryGetValue(item.Symbol, out var symbol))
                    SymbolVendor.PushMessage(Factory.CreateSymbolInfoMessage(symbol));
            }
        }

        /// <summary>
        /// Response errors are ignored. Each returned position is merged and then pushed through
        /// the message-sending overload.
        /// </summary>
        private void OnPositionsReloaded(Task<BinanceResponse<BinancePosition[]>> t)
        {
            var positions = GetSync(t, out _);
            if (positions == null)
                return;

            foreach (var position in positions)
                OnPositionChanged(position);
        }
    }
}
