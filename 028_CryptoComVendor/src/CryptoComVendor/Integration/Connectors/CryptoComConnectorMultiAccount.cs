/*
 * Extends the base connector so that every currency can appear twice: once as a spot asset, and
 * once as a margin asset whose id and name carry a suffix. Connect fills the spot and margin
 * balance dictionaries and the shared open-order dictionary. OnConnected then subscribes to client
 * events that keep them current and starts a five-second timer that refreshes cross rates from
 * exchange summaries. Those cross rates supply the BTC and USD totals of each balances message.
 * Every order is tagged with a spot or margin info item, and CancelOrder reads it later to pick
 * the account.
 */
using CryptoComVendor.API;
using CryptoComVendor.API.Enums;
using CryptoComVendor.API.Requests;
using CryptoComVendor.Entity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace CryptoComVendor.Integration.Connectors
{
    using Core = TradingPlatform.BusinessLayer.Core;
    /// <summary>
    /// Connector version that shows spot and margin balances of the accounts as separate assets
    /// </summary>
    internal class CryptoComConnectorMultiAccount : CryptoComConnector, ICryptoAssetManagement
    {
        #region Fields

        /// <summary>
        /// Suffix to add to margin account id/name
        /// </summary>
        private const string MarginAccountPrefix = " margin";

        /// <summary>
        /// Id of the info item that marks a spot order
        /// </summary>
        private const string SpotOrderPrefix = "spot_order";

        /// <summary>
        /// Id of the info item that marks a margin order
        /// </summary>
        private const string MarginOrderPrefix = "margin_order";

        /// <summary>
        /// Client used for exchange requests and updates
        /// </summary>
        private readonly CryptoComClient _parent;

        /// <summary>
        /// Cache for crosss rates used for coversions between fiat and cryptocoins
        /// </summary>
        private readonly CrossRateCache _crossRateCache;

        /// <summary>
        /// Spot balances by currency
        /// </summary>
        private readonly IDictionary<string, ComplexBalanceItem> _balances;

        /// <summary>
        /// Margin balances by currency
        /// </summary>
        private readonly IDictionary<string, ComplexBalanceItem> _marginBalances;

        /// <summary>
        /// Timer that refreshes computed last prices for exchange symbols continiously.
        /// </summary>
        private readonly Timer _updateLastPriceTimer;
        #endregion

        #region Constructors, destructors and cloning

        /// <summary>
        /// Create connector instance
        /// </summary>
        public CryptoComConnectorMultiAccount(CryptoComClient parent, bool supportMarginTrading)
            : base(parent, supportMarginTrading)
        {
            // This Timer constructor sets an infinite due time and period, so no refresh happens
            // until OnConnected calls Change.
            this._parent = parent;
            _updateLastPriceTimer = new Timer(UpdateLastPrice);
            _crossRateCache = new CrossRateCache();
            _balances = new Dictionary<string, ComplexBalanceItem>();
            _marginBalances = new Dictionary<string, ComplexBalanceItem>();
        }

        /// <summary>
        /// Create connect result
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // The base connection must succeed first. Any other state, including cancellation, is
            // returned unchanged before any account request is made.
            var result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Success)
            {
                return result;
            }
            var token = connectRequestParameters.CancellationToken;

            // Failure is signalled by a non-empty error message rather than by the result, and it
            // aborts the connection with that message.
            var accounts = this._parent.GetAccounts(token, out string errorMessage);
            if (!string.IsNullOrEmpty(errorMessage))
            {
                return ConnectionResult.CreateFail(errorMessage);
            }
            if (accounts.Accounts == null)
            {
                return ConnectionResult.CreateFail(LocalizationKeys.ProcessErrorEmptyAccounts);
            }
            foreach (var balance in accounts.Accounts)
            {
                // Balances are keyed by currency, so if the response lists a currency twice, the
                // last entry wins.
                _balances[balance.Currency] = balance;
            }

            if (SupportMarginTrading)
            {
                var marginAccounts = this._parent.GetMarginAccounts(token, out errorMessage);
                if (!string.IsNullOrEmpty(errorMessage))
                {
                    return ConnectionResult.CreateFail(errorMessage);
                }
                if (marginAccounts.Accounts == null)
                {
                    return ConnectionResult.CreateFail(LocalizationKeys.ProcessErrorEmptyMarginAccounts);
                }
                foreach (ICryptoComAccount account in marginAccounts.Accounts)
                {
                    // Margin entries are cast to ComplexBalanceItem so they share the spot
                    // dictionary's type and the same message builders.
                    _marginBalances[account.Currency] = (ComplexBalanceItem)account;
                }
            }

            var openOrders = this._parent.GetOpenOrders(token, out errorMessage);
            if (!string.IsNullOrEmpty(errorMessage))
            {
                return ConnectionResult.CreateFail(errorMessage);
            }
            foreach (var openOrder in openOrders)
            {
                // Spot and margin open orders share _openOrders, keyed by order id. The info item
                // added in GetMessageOpenOrder is what tells them apart.
                _openOrders[openOrder.Id] = GetMessageOpenOrder(openOrder);
            }

            if (SupportMarginTrading)
            {
                var openMarginOrders = this._parent.GetOpenMarginOrders(token, out errorMessage);
                if (!string.IsNullOrEmpty(errorMessage))
                {
                    return ConnectionResult.CreateFail(errorMessage);
                }
                foreach (var openOrder in openMarginOrders)
                {
                    _openOrders[openOrder.Id] = GetMessageOpenOrder(openOrder);
                }
                // A cancellation seen after the margin requests returns a cancelled result instead
                // of the base success.
                if (token.IsCancellationRequested)
                {
                    return ConnectionResult.CreateCancelled(LocalizationKeys.CancellationIsWaitingForAnswerFromThePlatform);
                }
            }

            // One synchronous refresh fills the cross-rate cache, so balances requested right
            // after connecting already get BTC and USD totals where rates exist.
            UpdateLastPrice();
            return result;
        }
        #endregion

        #region Connection

        /// <summary>
        /// Subscribes to the client updates and starts refreshing last prices
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            // These handlers keep the balance dictionaries and the order and trade streams current
            // after the snapshot taken in Connect.
            _parent.BalanceUpdated += OnBalanceUpdated;
            _parent.UserOrderUpdated += OnUserOrderUpdated;
            _parent.UserTradeUpdated += OnUserTradeUpdated;
            if (SupportMarginTrading)
            {
                _parent.MarginBalanceUpdated += OnMarginBalanceUpdated;
                _parent.MarginUserOrderUpdated += OnMarginUserOrderUpdated;
                _parent.MarginUserTradeUpdated += OnMarginUserTradeUpdated;
            }
            // A zero due time runs the first refresh at once, then every five seconds. Timer
            // callbacks run on thread-pool threads, so they can overlap with the event handlers.
            _updateLastPriceTimer?.Change(TimeSpan.Zero, TimeSpan.FromSeconds(5));
            base.OnConnected(token);
        }

        /// <summary>
        /// Stops refreshing last prices and unsubscribes from the client updates
        /// </summary>
        public override void Disconnect()
        {
            // Infinite due time and period stop further ticks before the handlers are removed. A
            // callback that is already running may still finish.
            _updateLastPriceTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            _parent.BalanceUpdated -= OnBalanceUpdated;
            _parent.UserOrderUpdated -= OnUserOrderUpdated;
            _parent.UserTradeUpdated -= OnUserTradeUpdated;
            // Margin handlers are removed under the same flag that added them, so
            // SupportMarginTrading has to stay the same between connect and disconnect.
            if (SupportMarginTrading)
            {
                _parent.MarginBalanceUpdated -= OnMarginBalanceUpdated;
                _parent.MarginUserOrderUpdated -= OnMarginUserOrderUpdated;
                _parent.MarginUserTradeUpdated -= OnMarginUserTradeUpdated;
            }
            base.Disconnect();
        }
        #endregion

        #region Accounts and assets

        /// <summary>
        /// Spot and margin balances
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            // Spot entries come first, then margin entries with suffixed asset ids. A currency
            // held in both accounts yields two messages.
            var result = new List<MessageCryptoAssetBalances>();
            foreach (var balance in _balances.Values)
            {
                result.Add(GetCryptoAssetBalances(balance));
            }
            foreach (var marginBalance in _marginBalances.Values)
            {
                result.Add(GetCryptoAssetMarginBalances(marginBalance));
            }
            return result;
        }

        /// <summary>
        /// Assets of the base connector extended by the balance currencies and their margin variants
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // ToDictionary throws ArgumentException if the base returns two assets with the same
            // id. Spot currencies are then added only when no asset with that id exists yet.
            var assets = base.GetAssets(token).ToDictionary(asset => asset.Id, asset => asset);
            foreach (var balance in _balances.Values)
            {
                if (!assets.ContainsKey(balance.Currency))
                {
                    var asset = CreateMessageAsset(balance.Currency);
                    assets[asset.Id] = asset;
                }
            }
            foreach (var marginBalance in _marginBalances.Values)
            {
                // The margin asset id is the currency plus the suffix, for example BTC becomes
                // "BTC margin", so it is distinct from the spot id.
                var marginAsset = CreateMarginMessageAsset(marginBalance.Currency);
                if (!assets.ContainsKey(marginAsset.Id))
                {
                    assets[marginAsset.Id] = marginAsset;
                }
            }
            return assets.Values.ToList();
        }

        /// <summary>
        /// Rules of the base connector with the connector's own rule
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // The list returned by the base is modified in place, with the multi-account flag
            // appended.
            var rules = base.GetRules(token);
            rules.Add(new MessageRule { Name = CryptoComConstants.MultiAccountRuleName, Value = true });
            return rules;
        }
        #endregion

        #region Trading

        /// <summary>
        /// Places market, limit, stop and stop-limit orders
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // The result starts as a generic failure, which is returned unchanged for an unknown
            // symbol or an unsupported order type.
            var result = TradingOperationResult.CreateError(parameters.RequestId, LocalizationKeys.OperationFailed);
            if (!_symbols.TryGetValue(parameters.SymbolId, out CryptoSymbolInfo symbolInfo))
            {
                return result;
            }

            var side = CryptoComConverter.Convert(parameters.Side);
            CryptoComPlaceOrderRequest request;
            string orderTypeId = parameters.OrderTypeId;
            if (orderTypeId == OrderType.Market)
            {
                request = CryptoComPlaceOrderRequest.Create(symbolInfo, side, parameters.Quantity);
            }
            else if (orderTypeId == OrderType.Limit)
            {
                // Post-only is read only for limit orders. Market and stop requests are built
                // without it.
                bool postOnly = parameters.AdditionalParameters.GetVisibleValue<bool>(CryptoComConstants.PostOnlyParameter);
                request = CryptoComPlaceOrderRequest.Create(symbolInfo, side, parameters.Price, parameters.Quantity, CryptoComConverter.Convert(parameters.TimeInForce), postOnly);
            }
            else if (orderTypeId == OrderType.Stop)
            {
                // The trigger direction comes from the current last price. With last at 100, a
                // trigger of 105 gives true and 95 gives false; a trigger equal to last counts as
                // not above.
                bool isTriggerAbove = parameters.TriggerPrice > parameters.Symbol.Last;
                request = CryptoComPlaceOrderRequest.Create(symbolInfo, side, parameters.TriggerPrice, parameters.Quantity, isTriggerAbove);
            }
            else if (orderTypeId == OrderType.StopLimit)
            {
                bool isTriggerAbove = parameters.TriggerPrice > parameters.Symbol.Last;
                request = CryptoComPlaceOrderRequest.Create(symbolInfo, side, parameters.Price, parameters.TriggerPrice, parameters.Quantity, isTriggerAbove);
            }
            else
            {
                return result;
            }

            // Each request gets a freshly generated client order id before it is sent.
            request.ClientOrderId = GenerateClientOrderId();
            // The order goes to the margin account only when all three hold: the connector
            // supports margin, the symbol allows it, and the chosen trade mode is Margin.
            // Otherwise it is a spot order.
            request.IsMarginTradingRequest = SupportMarginTrading
                && symbolInfo.MarginTradingEnabled
                && parameters.AdditionalParameters.GetVisibleValue<CryptoComTradeMode>(CryptoComConstants.TradeModeParameter) == CryptoComTradeMode.Margin;

            var response = _parent.PlaceOrder(request, parameters.CancellationToken);
            if (!response.IsSuccess)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, response.Message);
            }
            else
            {
                // On success the result carries the exchange order id from the response.
                result = TradingOperationResult.CreateSuccess(parameters.RequestId, response.OrderId);
            }
            return result;
        }

        /// <summary>
        /// Cancels a spot or margin order
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, LocalizationKeys.OperationFailed);
            if (!_symbols.TryGetValue(parameters.Order.Symbol.Id, out CryptoSymbolInfo symbolInfo))
            {
                return result;
            }
            // The order must be in _openOrders, because only its stored info item shows whether it
            // was placed on margin.
            if (!_openOrders.TryGetValue(parameters.OrderId, out MessageOpenOrder openOrder))
            {
                return result;
            }

            // An order with no info items, or no margin item, is cancelled as a spot order.
            var request = new CryptoComCancelOrderRequest(symbolInfo, parameters.OrderId, false)
            {
                IsMarginTradingRequest = openOrder.AdditionalInfoItems?.Any(item => item.Id == MarginOrderPrefix) ?? false
            };
            var response = _parent.CancelOrder(request, parameters.CancellationToken);
            if (!response.IsSuccess)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, response.Message);
            }
            else
            {
                result = TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
            }
            return result;
        }
        #endregion

        #region History

        /// <summary>
        /// Loads spot and margin trades day by day and reports the progress between the given bounds
        /// </summary>
        public override IList<MessageTrade> LoadTradesHistory(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            // The range is split into 24-hour intervals, and each one is requested separately,
            // spot first and then margin.
            var intervals = new Interval<DateTime>(parameters.From, parameters.To).Split(TimeSpan.FromHours(24), false).ToList();
            var trades = new List<MessageTrade>();
            for (int i = 0; i < intervals.Count; i++)
            {
                var interval = intervals[i];

                var userTrades = _parent.GetUserTrades(interval.From, interval.To, parameters.CancellationToken, out string errorMessage);
                // Cancellation is checked before the error, so a cancelled load returns the trades
                // gathered so far without a refuse ticket.
                if (parameters.CancellationToken.IsCancellationRequested)
                {
                    break;
                }
                if (!string.IsNullOrEmpty(errorMessage))
                {
                    // An error pushes a refuse ticket and stops the loop, but trades from earlier
                    // intervals are still returned.
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                    break;
                }
                foreach (var trade in userTrades)
                {
                    trades.Add(GetMessageTrade(trade));
                }

                if (SupportMarginTrading)
                {
                    var marginTrades = _parent.GetMarginTrades(interval.From, interval.To, parameters.CancellationToken, out errorMessage);
                    if (parameters.CancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                        break;
                    }
                    foreach (var marginTrade in marginTrades)
                    {
                        trades.Add(GetMessageTrade(marginTrade));
                    }
                }

                // Progress maps onto the caller's band. With progressFrom 0.2, progressTo 0.6 and
                // 2 of 4 intervals done, percent is 2*100/4 = 50, so 0.2 + 0.4*50/100 = 0.4 is
                // reported.
                int percent = (i + 1) * 100 / intervals.Count;
                parameters.Progress?.Report(progressFrom + (progressTo - progressFrom) * percent / 100f);
            }
            return trades;
        }

        /// <summary>
        /// Loads spot and margin orders day by day and reports the progress between the given bounds
        /// </summary>
        public override IList<MessageOrderHistory> LoadOrdersHistory(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            // This uses the same day-by-day scheme as LoadTradesHistory. Each order passes through
            // GetMessageOpenOrder, so history entries carry the spot or margin marker.
            var intervals = new Interval<DateTime>(parameters.From, parameters.To).Split(TimeSpan.FromHours(24), false).ToList();
            var orders = new List<MessageOrderHistory>();
            for (int i = 0; i < intervals.Count; i++)
            {
                var interval = intervals[i];

                // Spot orders of the interval. The margin request below is made only when margin
                // trading is supported.
                var userOrders = _parent.GetOrdersHistory(interval.From, interval.To, parameters.CancellationToken, out string errorMessage);
                if (parameters.CancellationToken.IsCancellationRequested)
                {
                    break;
                }
                if (!string.IsNullOrEmpty(errorMessage))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                    break;
                }
                foreach (var order in userOrders)
                {
                    orders.Add(new MessageOrderHistory(GetMessageOpenOrder(order)));
                }

                if (SupportMarginTrading)
                {
                    var marginOrders = _parent.GetMarginOrdersHistory(interval.From, interval.To, parameters.CancellationToken, out errorMessage);
                    if (parameters.CancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                        break;
                    }
                    foreach (var marginOrder in marginOrders)
                    {
                        orders.Add(new MessageOrderHistory(GetMessageOpenOrder(marginOrder)));
                    }
                }

                // The integer percent truncates: with 3 intervals, the first step reports 33
                // percent of the band.
                int percent = (i + 1) * 100 / intervals.Count;
                parameters.Progress?.Report(progressFrom + (progressTo - progressFrom) * percent / 100f);
            }
            return orders;
        }
        #endregion

        #region Procedures

        /// <summary>
        /// Called when margin balance is updated
        /// </summary>
        /// <param name="balance">Balance that was updated</param>
        private void OnMarginBalanceUpdated(ComplexBalanceItem balance)
        {
            // The stored entry is replaced before the message is built, so TryGetCryptoBalance and
            // later GetCryptoAssetBalances calls see the new values.
            _marginBalances[balance.Currency] = balance;
            PushMessage(GetCryptoAssetMarginBalances(balance));
            // Asset-management listeners are told only after the message has been pushed.
            BalancesUpdated?.Invoke();
        }

        /// <summary>
        /// Called when balance is updated
        /// </summary>
        /// <param name="balance">Balance that was updated</param>
        private void OnBalanceUpdated(ComplexBalanceItem balance)
        {
            // This is the spot counterpart of the margin handler. It updates the dictionary first,
            // then pushes the message and raises BalancesUpdated.
            _balances[balance.Currency] = balance;
            PushMessage(GetCryptoAssetBalances(balance));
            BalancesUpdated?.Invoke();
        }

        /// <summary>
        /// Called when trade history is updated
        /// </summary>
        /// <param name="trade">Trade that was updated</param>
        private void OnUserTradeUpdated(UserTradeItem trade)
        {
            // Spot trades keep their fee in the plain fee currency.
            PushMessage(GetMessageTrade(trade));
        }

        /// <summary>
        /// Called when order history is updated
        /// </summary>
        /// <param name="order">Order that was updated</param>
        private void OnUserOrderUpdated(UserOrderItem order)
        {
            ((IOrderUpdatesHandler)this).HandleOrderUpdate(order);
        }

        /// <summary>
        /// Called when margin trade history (aka MarginTransfer) is updated
        /// </summary>
        /// <param name="trade">Trade that was updated</param>
        private void OnMarginUserTradeUpdated(CryptoComMarginTransfer trade)
        {
            // Margin transfers are pushed as trades whose fee is booked to the margin asset.
            PushMessage(GetMessageTrade(trade));
        }

        /// <summary>
        /// Called when margin order history is updated
        /// </summary>
        /// <param name="order">Order that was updated</param>
        private void OnMarginUserOrderUpdated(MarginUserOrderItem order)
        {
            ((IOrderUpdatesHandler)this).HandleOrderUpdate(order);
        }

        /// <summary>
        /// Callback for the timer that's used to update the last price. 
        /// </summary>
        private void UpdateLastPrice(object state)
        {
            // The timer state argument is ignored, and each tick runs the same refresh as Connect.
            UpdateLastPrice();
        }

        /// <summary>
        /// Balances message of a spot balance
        /// </summary>
        private MessageCryptoAssetBalances GetCryptoAssetBalances(ComplexBalanceItem balance)
        {
            // Spot balances keep the plain currency as their asset id.
            return CreateCryptoAssetBalances(balance);
        }

        /// <summary>
        /// Balances message of a margin balance, using the margin asset id
        /// </summary>
        private MessageCryptoAssetBalances GetCryptoAssetMarginBalances(ComplexBalanceItem balance)
        {
            var message = CreateCryptoAssetBalances(balance);
            // Only the asset id changes. Amounts and BTC or USD totals still come from the plain
            // currency's cross rates.
            message.AssetId = GetMarginName(balance.Currency);
            return message;
        }

        /// <summary>
        /// Creates balances message with totals in BTC and USD where cross rates are known
        /// </summary>
        private MessageCryptoAssetBalances CreateCryptoAssetBalances(ComplexBalanceItem balance)
        {
            var message = new MessageCryptoAssetBalances
            {
                AccountId = CryptoComConstants.AccountId,
                AssetId = balance.Currency,
                AvailableBalance = balance.Available,
                TotalBalance = balance.Balance,
                ReservedBalance = balance.ReservedBalance
            };
            // TotalInBTC stays unset when no BTC rate is cached, for example before any summary
            // refresh has succeeded.
            if (_crossRateCache.TryGetCrossRate(balance.Currency, CryptoComConstants.BtcCurrency, out double rate))
            {
                // For example, a total of 2 with a cached rate of 0.05 gives 0.1 in BTC.
                message.TotalInBTC = message.TotalBalance * rate;
            }
            // USD is tried first and USDT is the fallback, so a currency quoted only against USDT
            // still gets a USD total.
            if (_crossRateCache.TryGetCrossRate(balance.Currency, CryptoComConstants.UsdCurrency, out rate)
                || _crossRateCache.TryGetCrossRate(balance.Currency, CryptoComConstants.UsdtCurrency, out rate))
            {
                message.TotalInUSD = message.TotalBalance * rate;
            }
            return message;
        }

        /// <summary>
        /// Asset message for the margin variant of a currency
        /// </summary>
        private MessageAsset CreateMarginMessageAsset(string currency)
        {
            var asset = CreateMessageAsset(currency);
            // Id and name are both the suffixed name, and they must match the asset id used in the
            // margin balance messages.
            asset.Id = GetMarginName(currency);
            asset.Name = GetMarginName(currency);
            return asset;
        }

        /// <summary>
        /// Open order message marked as spot or margin order
        /// </summary>
        protected override MessageOpenOrder GetMessageOpenOrder(OrderItemBase order)
        {
            var message = base.GetMessageOpenOrder(order);
            // The base may return no list, so one is created before the kind marker is added.
            if (message.AdditionalInfoItems == null)
            {
                message.AdditionalInfoItems = new List<AdditionalInfoItem>();
            }
            // Margin orders are recognised by their runtime type, and every other order is tagged
            // as spot. CancelOrder checks the margin item's Id.
            if (order is MarginUserOrderItem)
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = MarginOrderPrefix,
                    NameKey = loc._(LocalizationKeys.MarginOrder, null, LocalizationKeys.OrderKindContext),
                    Value = true,
                    DataType = default(ComparingType)
                });
            }
            else
            {
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = SpotOrderPrefix,
                    NameKey = loc._(LocalizationKeys.SpotOrder, null, LocalizationKeys.OrderKindContext),
                    Value = true,
                    DataType = default(ComparingType)
                });
            }
            return message;
        }

        /// <summary>
        /// Trade message of a spot trade with its fee
        /// </summary>
        private MessageTrade GetMessageTrade(UserTradeItem trade)
        {
            var message = base.GetMessageTrade(trade);
            // Spot trade fees are attributed to the plain fee currency.
            message.Fee = new PnLItem { Value = trade.Fee, AssetID = trade.FeeCurrency };
            return message;
        }

        /// <summary>
        /// Trade message of a margin trade with its fee in the margin asset
        /// </summary>
        private MessageTrade GetMessageTrade(CryptoComMarginTransfer trade)
        {
            var message = base.GetMessageTrade(trade);
            // Margin trade fees are attributed to the margin asset of the fee currency.
            message.Fee = new PnLItem { Value = trade.Fee, AssetID = GetMarginName(trade.FeeCurrency) };
            return message;
        }

        /// <summary>
        /// Margin id/name of a currency
        /// </summary>
        private string GetMarginName(string currency)
        {
            // The suffix starts with a space, so for example "USDT" becomes "USDT margin".
            return currency + MarginAccountPrefix;
        }

        /// <summary>
        /// Updates last price infformation for the symbols.
        /// </summary>
        private void UpdateLastPrice()
        {
            try
            {
                // The token is cancelled after three seconds, which bounds each summaries request.
                // The error message is discarded.
                var response = _parent.GetSummaries(new CancellationTokenSource(3000).Token, out string _);
                foreach (var item in response)
                {
                    // Summaries for symbols not in _symbols are skipped. Each known symbol updates
                    // the rate between its base and quote currency.
                    if (_symbols.TryGetValue(item.SymbolId, out CryptoSymbolInfo symbolInfo))
                    {
                        _crossRateCache.ProcessPrice(symbolInfo.BaseCurrency, symbolInfo.FormattedQuoteCurrencyName, item.LastPrice.Value);
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed so that none escapes the timer callback,
                // since an unhandled exception on a thread-pool thread would end the process.
                Core.Instance.Loggers.Log(ex, "Client:UpdateLastPrice", LoggingLevel.System, "Update last price failed.");
            }
        }
        #endregion

        #region ICryptoAssetManagement logic

        /// <summary>
        /// Raised when balances have updated
        /// </summary>
        public event Action BalancesUpdated;

        /// <summary>
        /// Try to get the available crypto balance for the assetId.
        /// </summary>
        public bool TryGetCryptoBalance(string assetId, out double balance)
        {
            // Spot balances are checked first, so a currency found in both dictionaries returns
            // its spot amount. Lookups use the plain currency as the key.
            if (_balances.TryGetValue(assetId, out ComplexBalanceItem spotBalance) || _marginBalances.TryGetValue(assetId, out spotBalance))
            {
                balance = spotBalance.Available;
                return true;
            }
            // When the asset is unknown, NaN is returned along with false.
            balance = double.NaN;
            return false;
        }
        #endregion
    }
}
