/*
 * Connects the platform to an exchange client and turns the client's account, order, trade and
 * position data into platform messages. Connect loads the starting state: the first account, the
 * current orders into 낦낞, and the open positions into openPositions. OnConnected then subscribes
 * handlers that keep that state current, and starts a timer that refreshes cross rates every five
 * seconds. The cross rates feed the TotalInBTC figure on balance messages. Disconnect stops the
 * timer and removes the same handlers. Available balances are cached per currency, and subscribers
 * registered through the lock-free add and remove methods are told whenever a cached value
 * changes.
 */
using System;
using System.Threading;
using System.Linq;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using 냶;
using 넌;

namespace 냶
{
    using Core = TradingPlatform.BusinessLayer.Core;

    class CryptoComTradingVendor : CryptoComTradingVendorBase, IBalancesProvider
    {
        /// <summary>
        /// Holds the most recent balance, set at connect and replaced by every account push. It can
        /// be null, and the balance methods check for that before use.
        /// </summary>
        private ExchangeAccountBalance account;

        /// <summary>
        /// Last Available amount seen for each FormattedCurrency. It decides whether balanceChanged
        /// fires and answers the public balance lookup.
        /// </summary>
        private readonly IDictionary<string, double> lastAvailableBalances;
        private readonly CryptoComExchangeClient client;
        /// <summary>
        /// Built with only a callback, so it does not fire until OnConnected calls Change on it.
        /// </summary>
        private readonly Timer refreshTimer;
        private readonly CrossRateCache crossRateCache;
        /// <summary>
        /// Keyed by position Id. It holds only positions whose IsOpenPosition was true when last
        /// seen, and basket updates never touch it.
        /// </summary>
        private readonly System.Collections.Generic.IDictionary<string, 넌.ExchangePosition> openPositions;
        /// <summary>
        /// Multicast list of balance-change subscribers. It is only changed through the
        /// compare-and-swap loops further down.
        /// </summary>
        private Action balanceChanged;

        public CryptoComTradingVendor(CryptoComExchangeClient client)
            : base(client)
        {
            this.client = client;
            refreshTimer = new Timer(OnTimerTick);
            crossRateCache = new CrossRateCache();
            lastAvailableBalances = new Dictionary<string, double>();
            openPositions = new System.Collections.Generic.Dictionary<string, 넌.ExchangePosition>();
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // The base connection runs first. If it does not succeed, its result is returned as is
            // and the client is not queried.
            var result = base.Connect(connectRequestParameters);

            if (result.State != ConnectionState.Success)
            {
                return result;
            }

            var token = connectRequestParameters.CancellationToken;
            // Each of the three loads reports failure through a non-empty error string. The first
            // failure aborts Connect with that text, leaving later steps undone and any state
            // already loaded in place.
            var accounts = client.낒(token, out var error);

            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error);
            }

            // An empty account list counts as a connect failure, so the code below can rely on
            // account being set once Connect succeeds.
            if (accounts.Length == 0)
            {
                return ConnectionResult.CreateFail(a.o.낒낕());
            }

            account = accounts.FirstOrDefault();

            var orders = client.낭(token, out error);

            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error);
            }

            foreach (var order in orders)
            {
                // Seeds the order table by order Id before any push arrives. A duplicate Id
                // overwrites the earlier entry.
                낦낞[order.Id] = 낿((ITradingOrder)order);
            }

            var positions = client.넌(token, out error);

            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error);
            }

            foreach (var position in positions)
            {
                // Only open positions are stored, but every loaded position is still passed on
                // with notify false.
                if (position.IsOpenPosition)
                {
                    openPositions[position.Id] = position;
                }

                ProcessPosition(position, false);
            }

            return result;
        }

        public override void OnConnected(CancellationToken token)
        {
            // The handlers are attached only after Connect has loaded the starting state, so the
            // first pushes update that state instead of racing the load.
            client.낿(new Action<ExchangeAccountBalance>(OnAccountUpdated));
            client.낿(new Action<ExchangeOrder>(OnOrderUpdated));
            client.낿(new Action<ExchangeTrade>(OnTradeReceived));
            client.낿(new Action<넌.ExchangePosition>(OnPositionUpdated));

            // The first tick fires at once, so cross rates are available soon after connecting.
            refreshTimer?.Change(TimeSpan.Zero, TimeSpan.FromSeconds(5));

            base.OnConnected(token);
        }

        public override void Disconnect()
        {
            // Infinite due time and period stop the timer without disposing it, so a later
            // OnConnected can start it again.
            refreshTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            if (client != null)
            {
                // Each removal builds a new delegate over the same method and instance. Delegates
                // compare equal by target and method, so these match the ones added in
                // OnConnected.
                client.낒(new Action<ExchangeAccountBalance>(OnAccountUpdated));
                client.낒(new Action<ExchangeOrder>(OnOrderUpdated));
                client.낒(new Action<ExchangeTrade>(OnTradeReceived));
                client.낒(new Action<넌.ExchangePosition>(OnPositionUpdated));
            }
            base.Disconnect();
        }

        public override System.Collections.Generic.IList<MessageRule> GetRules(CancellationToken token)
        {
            // Two rules are always enabled. An extra rule set to false is added once for each
            // symbol whose IsIndex is true.
            var rules = new List<MessageRule>
                      {
                          new MessageRule { Name = a.o.낒낢(), Value = true },
                          new MessageRule { Name = a.o.낒낚(), Value = true }
                      };
            foreach (var symbol in 냵냍.Values)
            {
                if (symbol.IsIndex)
                {
                    rules.Add(new MessageRule { Name = a.o.냚(), SymbolId = symbol.Id, Value = false });
                }
            }

            return rules;
        }

        public override System.Collections.Generic.IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var assets = base.GetAssets(token);

            // Adds the asset for the current account's currency to the base list. It relies on
            // account having been set by a successful Connect.
            assets.Add(낭(account.FormattedCurrency));

            return assets;
        }

        public override System.Collections.Generic.IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            var balances = new List<MessageCryptoAssetBalances>();

            if (account != null)
            {
                balances.Add(CreateBalanceMessage(account));
            }

            return balances;
        }

        public override System.Collections.Generic.IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            // Builds a fresh list on each call, so callers get a snapshot and not the live
            // dictionary.
            return openPositions.Values.Select(ToOpenPositionMessage).ToList();
        }

        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            // Falls back to the base calculation when the position is not tracked as open or has
            // no mark price. Both open-position pushes and the connect load fill openPositions.
            if (!openPositions.TryGetValue(parameters.PositionId, out var position) || position.MarkPrice is not { } markPrice)
            {
                return base.CalculatePnL(parameters);
            }

            // Gross PnL is |quantity| times (mark - open), with the sign flipped for sells. For
            // example, a sell of 2 opened at 100 with mark 110 gives 2 * 10 * -1 = -20, in the
            // symbol's product asset.
            var pnl = new PnL
            {
                GrossPnL = new PnLItem
                {
                    Value = Math.Abs(parameters.Quantity) * (markPrice - parameters.OpenPrice) * (parameters.Side == Side.Buy ? 1 : -1),
                    AssetID = parameters.Symbol.Product.Id
                }
            };

            return pnl;
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Starts from a generic error result, so an unknown symbol or an unsupported order
            // type both return it unchanged.
            var result = TradingOperationResult.CreateError(parameters.RequestId, a.o.낒냸());

            if (!냵냍.TryGetValue(parameters.SymbolId, out var symbol))
            {
                return result;
            }

            넌.NewOrderRequest request;
            // The order type id picks one of four request builders. Each passes a different set of
            // price, trigger and quantity values.
            string orderTypeId = parameters.OrderTypeId;

            if (orderTypeId == a.o.낙())
            {
                request = 넌.NewOrderRequest.낿(symbol, 넌.TradingConverters.낿(parameters.Side), parameters.Quantity);
            }
            else if (orderTypeId == a.o.낗())
            {
                // Post-only is read from the order's additional parameters and used only for this
                // order type.
                var postOnly = parameters.AdditionalParameters.GetVisibleValue<bool>(a.o.냺());
                request = 넌.NewOrderRequest.낿(symbol, 넌.TradingConverters.낿(parameters.Side), parameters.Price, parameters.Quantity, 넌.TradingConverters.낿(parameters.TimeInForce), postOnly);
            }
            else if (orderTypeId == a.o.냕())
            {
                // The trigger direction comes from where the trigger sits against the last price.
                // With last 100, a trigger of 105 gives true and a trigger of 95 gives false. A
                // trigger equal to last counts as not above.
                var triggerAbove = parameters.TriggerPrice > parameters.Symbol.Last;
                request = 넌.NewOrderRequest.낿(symbol, 넌.TradingConverters.낿(parameters.Side), parameters.TriggerPrice, parameters.Quantity, triggerAbove);
            }
            else if (orderTypeId == a.o.냀())
            {
                var triggerAbove = parameters.TriggerPrice > parameters.Symbol.Last;
                request = 넌.NewOrderRequest.낿(symbol, 넌.TradingConverters.낿(parameters.Side), parameters.Price, parameters.TriggerPrice, parameters.Quantity, triggerAbove);
            }
            else
            {
                return result;
            }

            // The client order id is assigned after the request is built, so every order type gets
            // one.
            request.ClientOrderId = base.낒();

            var response = client.낿(request, parameters.CancellationToken);

            if (!response.IsSuccess)
            {
                // On failure the exchange's message replaces the generic error text. On success
                // the returned order id goes back to the platform.
                result = TradingOperationResult.CreateError(parameters.RequestId, response.Message);
            }
            else
            {
                result = TradingOperationResult.CreateSuccess(parameters.RequestId, response.OrderId);
            }

            return result;
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, a.o.낒냸());

            // The exchange cancel call needs a numeric id. An id such as "abc" fails to parse and
            // returns the generic error without calling the client.
            if (!long.TryParse(parameters.OrderId, out var orderId))
            {
                return result;
            }

            var response = client.낿(new 넌.CancelOrderParameters(orderId), parameters.CancellationToken);

            if (!response.IsSuccess)
            {
                return TradingOperationResult.CreateError(parameters.RequestId, response.Message);
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, response.OrderId);
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, a.o.낒냸());

            // The close request is built only from the position's symbol, so it targets that
            // symbol's position as a whole, whatever quantity the request carries.
            if (!냵냍.TryGetValue(parameters.Position.Symbol.Id, out var symbol))
            {
                return result;
            }

            var request = 넌.ClosePositionRequest.낿(symbol);
            var response = client.낿(request, parameters.CancellationToken);

            if (!response.IsSuccess)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, response.Message);
            }
            else
            {
                return TradingOperationResult.CreateSuccess(parameters.RequestId, response.OrderId);
            }

            return result;
        }

        /// <summary>
        /// Pages backward through trade history from To toward From, up to 100 records per request,
        /// converting each trade through the override below. A fetch error is pushed as a refused
        /// deal ticket, and the trades gathered so far are still returned.
        /// </summary>
        public override System.Collections.Generic.IList<MessageTrade> 낿(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            var trades = new List<MessageTrade>();
            // From and To are turned into numeric time bounds. Those bounds drive both the
            // requests and the progress figure below.
            long from = 넌.TradingConverters.낿(parameters.From);
            long to = 넌.TradingConverters.낿(parameters.To);
            long end = to;
            const int pageSize = 100;

            while (true)
            {
                var page = client.낿(from, end, pageSize, parameters.CancellationToken, out var error);

                if (!string.IsNullOrEmpty(error))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    break;
                }

                // An empty page ends paging without a final progress report of progressTo.
                if (page.Length == 0)
                {
                    break;
                }

                foreach (var trade in page)
                {
                    trades.Add(낿((ICryptoComTrade)trade));
                }

                // A full page means more records may remain, so the next request ends at the time
                // of the last record on this page (the exchange's end is exclusive, so one ms past it:
                // records of that ms beyond the page are not lost, and the boundary record can come
                // back again). A short page is the last one, so progress is set to progressTo and
                // paging stops.
                if (page.Length == pageSize)
                {
                    end = page.Last().냵낫 + 1;
                    // Progress runs from progressFrom at the start of paging and grows as end
                    // moves back from to toward from: the distance walked is (to - end). For
                    // example, with from 0, to 1000, end 600, and a span of 0 to 1 it reports
                    // 0 + (1000 - 600) * 1 / 1000 = 0.4. If to equals from, the division is by
                    // zero.
                    float progress = progressFrom + (to - end) * (progressTo - progressFrom) / (to - from);
                    parameters.Progress?.Report(progress);
                }
                else
                {
                    parameters.Progress?.Report(progressTo);
                    break;
                }
            }

            return trades;
        }

        /// <summary>
        /// Same backward paging as the trades history, applied to orders. Each order goes through
        /// the open-order conversion and is wrapped as a history entry.
        /// </summary>
        public override System.Collections.Generic.IList<MessageOrderHistory> 낿(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            var orders = new List<MessageOrderHistory>();
            long from = 넌.TradingConverters.낿(parameters.From);
            long to = 넌.TradingConverters.낿(parameters.To);
            long end = to;
            const int pageSize = 100;

            while (true)
            {
                var page = client.낒(from, end, pageSize, parameters.CancellationToken, out var error);

                if (!string.IsNullOrEmpty(error))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    break;
                }

                if (page.Length == 0)
                {
                    break;
                }

                foreach (var order in page)
                {
                    orders.Add(new MessageOrderHistory(낿((ITradingOrder)order)));
                }

                // A full page of 100 asks for the next page ending one past the last order's 냚난. A
                // short page ends paging and reports progressTo.
                if (page.Length == pageSize)
                {
                    end = page.Last().냚난 + 1;
                    float progress = progressFrom + (to - end) * (progressTo - progressFrom) / (to - from);
                    parameters.Progress?.Report(progress);
                }
                else
                {
                    parameters.Progress?.Report(progressTo);
                    break;
                }
            }

            return orders;
        }

        /// <summary>
        /// The stored account is replaced even when the update is null. In that case no message is
        /// pushed and subscribers are not notified.
        /// </summary>
        private void OnAccountUpdated(ExchangeAccountBalance updatedAccount)
        {
            account = updatedAccount;

            if (account != null)
            {
                // The balance counts as changed when its currency has no cached value yet, or when
                // the new Available differs from the cached one. The first update for a currency
                // therefore always notifies.
                bool changed = !lastAvailableBalances.TryGetValue(updatedAccount.FormattedCurrency, out double available) || available != updatedAccount.Available;

                lastAvailableBalances[updatedAccount.FormattedCurrency] = updatedAccount.Available;

                // The balance message is pushed on every update. Subscribers are notified only
                // when Available changed.
                PushMessage(CreateBalanceMessage(account));

                if (changed)
                {
                    balanceChanged?.Invoke();
                }
            }
        }

        private void OnTradeReceived(ExchangeTrade trade)
        {
            PushMessage(낿((ICryptoComTrade)trade));
        }

        private void OnOrderUpdated(ExchangeOrder order)
        {
            ((넌.OrderKeepingMarketClient)this).낒((ITradingOrder)order);
        }

        private void OnPositionUpdated(넌.ExchangePosition position)
        {
            // Basket positions are ignored entirely: they are neither stored, nor pushed, nor
            // closed.
            if (position.IsBasket)
            {
                return;
            }

            if (position.IsOpenPosition)
            {
                // A message is pushed for a position not tracked before, or when the stored
                // position's 낿 check against the update returns false. The stored entry is
                // replaced in either case.
                if (!openPositions.TryGetValue(position.Id, out var existing) || !existing.낿(position))
                {
                    PushMessage(CreateOpenPositionMessage(position));
                }

                openPositions[position.Id] = position;
                ProcessPosition(position, true);
            }
            else if (openPositions.ContainsKey(position.Id))
            {
                openPositions.Remove(position.Id);

                PushMessage(new MessageClosePosition { PositionId = position.Id });
            }
        }

        private void OnTimerTick(object state)
        {
            RefreshCrossRates();
        }

        private MessageCryptoAssetBalances CreateBalanceMessage(ExchangeAccountBalance balanceAccount)
        {
            var message = new MessageCryptoAssetBalances
            {
                AccountId = a.o.넊(),
                AssetId = balanceAccount.FormattedCurrency,
                TotalBalance = balanceAccount.Cash,
                AvailableBalance = balanceAccount.Available,
                ReservedBalance = balanceAccount.Cash - balanceAccount.Available,
                TotalInUSD = balanceAccount.Cash,
            };

            // TotalInBTC is filled only once the cache holds a rate for this pair. Before the
            // first successful timer refresh it is left unset.
            if (crossRateCache.TryGetCrossRate(a.o.냫(), a.o.낒낸(), out double rate))
            {
                message.TotalInBTC = message.TotalBalance * rate;
            }

            return message;
        }

        protected override MessageOpenOrder 낿(ITradingOrder order)
        {
            var message = base.낿(order);

            // Only ExchangeOrder instances get the extra fields; other order types keep the base
            // message.
            if (order is ExchangeOrder exchangeOrder)
            {
                string orderTypeId = message.OrderTypeId;

                // For the first trigger type the trigger price comes from RefPrice. For the
                // second, the limit Price is also taken from the order, next to that trigger.
                if (orderTypeId == a.o.냕())
                {
                    message.TriggerPrice = exchangeOrder.RefPrice;
                }
                else if (orderTypeId == a.o.냀())
                {
                    message.TriggerPrice = exchangeOrder.RefPrice;
                    message.Price = exchangeOrder.Price;
                }
            }

            return message;
        }

        private MessageOpenPosition CreateOpenPositionMessage(넌.ExchangePosition position)
        {
            double openPrice = 0;

            // The open price stays 0 when the symbol is unknown. Otherwise the average price is
            // rounded to the precision that CoreMath reports for the symbol's tick size.
            if (냵냍.TryGetValue(position.SymbolId, out var symbol))
            {
                int precision = CoreMath.GetValuePrecision((decimal)symbol.PriceTickSize.Value);
                openPrice = Math.Round(position.AveragePrice!.Value, precision);
            }

            // The quantity is sent as an absolute value, with a null quantity treated as 0.
            // Direction is carried by Side, and a null liquidation price becomes 0.
            var message = new MessageOpenPosition(position.SymbolId)
            {
                AccountId = a.o.넊(),
                Side = 넌.TradingConverters.낿(position.Side),
                Quantity = position.Quantity == null ? 0 : Math.Abs(position.Quantity.Value),
                OpenPrice = openPrice,
                LiquidationPrice = position.LiquidationPrice ?? 0,
                PositionId = position.Id
            };

            return message;
        }

        protected override MessageTrade 낿(ICryptoComTrade trade)
        {
            var message = base.낿(trade);

            // Every trade fee is tagged with the same fixed asset id, whatever the symbol traded.
            message.Fee = new PnLItem { Value = trade.Fee, AssetID = a.o.넀() };

            return message;
        }

        private void ProcessPosition(넌.ExchangePosition position, bool notify = true)
        {
        }

        private void RefreshCrossRates()
        {
            try
            {
                // Nothing is refreshed unless the chosen symbol is loaded.
                if (!냵냍.TryGetValue(a.o.낒낶(), out var symbol))
                {
                    return;
                }

                // The ticker request is cancelled after 3000 ms, which keeps one tick from
                // blocking for long. Any exception in the refresh is logged and does not escape
                // the timer callback.
                var tickers = client.낒(symbol, new CancellationTokenSource(3000).Token, out var error);

                foreach (var ticker in tickers)
                {
                    if (냵냍.TryGetValue(ticker.SymbolId, out var tickerSymbol))
                    {
                        // Each ticker whose symbol is known adds its last price to the cache as a
                        // base-to-quote rate.
                        crossRateCache.ProcessPrice(tickerSymbol.BaseCurrency, tickerSymbol.QuoteCurrency, ticker.LastPrice.Value);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, a.o.냵(), LoggingLevel.Trading, a.o.냮());
            }
        }

        /// <summary>
        /// Adds a subscriber without a lock. The new combined delegate is swapped in only if
        /// balanceChanged still holds the value just read; otherwise the loop retries with the
        /// value another thread wrote. Combining with a null list yields just the handler.
        /// </summary>
        public void 낿(Action handler)
        {
            Action current = balanceChanged;
            Action original;

            do
            {
                original = current;
                Action combined = (Action)Delegate.Combine(original, handler);
                current = Interlocked.CompareExchange(ref balanceChanged, combined, original);
            }
            while (current != original);
        }

        /// <summary>
        /// Removes a subscriber with the same retry loop. Delegate.Remove returns the list
        /// unchanged when the handler is not in it, so removing an unknown handler has no effect.
        /// </summary>
        public void 낒(Action handler)
        {
            Action current = balanceChanged;
            Action original;

            do
            {
                original = current;
                Action removed = (Action)Delegate.Remove(original, handler);
                current = Interlocked.CompareExchange(ref balanceChanged, removed, original);
            }
            while (current != original);
        }

        /// <summary>
        /// Answers from the cache only, so it returns false for a currency no account update has
        /// reported yet.
        /// </summary>
        public bool 낿(string currency, out double available)
        {
            return lastAvailableBalances.TryGetValue(currency, out available);
        }

        /// <summary>
        /// Gives the Select in GetPositions a method group that forwards to
        /// CreateOpenPositionMessage.
        /// </summary>
        private MessageOpenPosition ToOpenPositionMessage(넌.ExchangePosition position)
        {
            return CreateOpenPositionMessage(position);
        }
    }
}
