/*
 * Connects a Gate.io streaming client to the platform's Vendor model. At connect time it caches
 * balances and open orders, then forwards ticker, trade and depth streams as platform quote
 * messages and turns place, modify and cancel requests into client calls. Every subscription and
 * trading request first needs the symbol to be present in subscribedSymbols. Depth updates are
 * buffered per symbol and applied only in sequence after an order book snapshot, with syncObj
 * keeping snapshot requests and update handling apart. Order stream events keep pendingOrders
 * current and become open, close and history messages.
 */
using GateIOVendor.API.REST.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace GateIOVendor
{
    class GateIOVendor : Vendor
    {
        /// <summary>
        /// Client used for every account, order, snapshot and stream call in this class.
        /// </summary>
        private readonly GateIOStreamingClient api;
        /// <summary>
        /// Keyed by symbol id. Subscribe, unsubscribe, place, modify and cancel look the symbol up
        /// here first and do nothing, or return an error, when it is missing.
        /// </summary>
        protected readonly IDictionary<string, GateIOInstrumentContainer> subscribedSymbols;
        /// <summary>
        /// Open orders keyed by exchange order id. They are filled in Connect and changed only by
        /// OnOrderUpdate, and ModifyOrder needs the order to be here.
        /// </summary>
        private readonly IDictionary<string, GateIOSpotOrder> pendingOrders;
        /// <summary>
        /// Balances keyed by asset name, filled only in Connect.
        /// </summary>
        private readonly IDictionary<string, GateIOBalance> accounts;
        protected readonly HashSet<string> allInstruments;
        /// <summary>
        /// Per-symbol buffer of depth updates that OnDepthUpdate has neither applied nor discarded
        /// yet.
        /// </summary>
        protected readonly IDictionary<string, List<GateIORestUpdate>> restUpdates;
        /// <summary>
        /// Lock held by OnDepthUpdate and by the Level2 branch of SubscribeSymbol, so a snapshot
        /// and the update sequence for a symbol never interleave.
        /// </summary>
        public readonly object syncObj;
        /// <summary>
        /// For each symbol, the id of the last depth update already reflected in the pushed book. A
        /// snapshot sets it to the snapshot id and each applied update advances it. A missing entry
        /// reads as 0.
        /// </summary>
        private readonly IDictionary<string, long> lastSynchronizedUpdateIds;

        public GateIOVendor(GateIOStreamingClient s)
        {
            this.api = s;
            this.pendingOrders = new Dictionary<string, GateIOSpotOrder>();
            this.accounts = new Dictionary<string, GateIOBalance>();
            this.api = s;
            this.syncObj = new object();
            // Handlers for all four streams are attached at construction. Only the order handler
            // is later detached and reattached, in Disconnect and OnConnected.
            this.api.OnDepthOrderBookUpdate((StreamingListener<GateIORestUpdate>)this.OnDepthUpdate);
            this.api.OnTickerUpdate((StreamingListener<GateIOTicker>)this.OnTickerUpdate);
            this.api.OnTradeUpdate((StreamingListener<GateIOTrade>)this.OnTradeUpdate);
            this.api.OnOrderUpdate((StreamingListener<GateIOSpotOrder>)this.OnOrderUpdate);
            subscribedSymbols = (IDictionary<string, GateIOInstrumentContainer>)new Dictionary<string, GateIOInstrumentContainer>();
            allInstruments = new HashSet<string>();
            restUpdates = new Dictionary<string, List<GateIORestUpdate>>();
            lastSynchronizedUpdateIds = new Dictionary<string, long>();
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Balances load first; any non-empty error string fails the connection before open
            // orders are requested.
            IEnumerable<GateIOBalance> accounts = this.api.GetAccounts(connectRequestParameters.CancellationToken, out string error);
            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error, null);
            }

            // A later entry for the same asset replaces an earlier one.
            foreach (var account in accounts)
            {
                this.accounts[account.Asset] = account;
            }

            IEnumerable<GateIOKrakenUserOpenOrder> openOrders = api.GetOpenOrders(connectRequestParameters.CancellationToken, out error);
            if (!string.IsNullOrEmpty(error))
            {
                return ConnectionResult.CreateFail(error, null);
            }

            // Each open-order group holds several orders, which are flattened into pendingOrders
            // by order id, replacing any cached copy.
            foreach (GateIOKrakenUserOpenOrder openOrder in openOrders)
            {
                foreach (GateIOSpotOrder order in openOrder.Orders)
                {
                    this.pendingOrders[order.Id] = order;
                }
            }


            return ConnectionResult.CreateSuccess(Resources.SuccessfullConnectMessage(), null);
        }
        public override void Disconnect()
        {
            bool flag1 = api != null;
            if (flag1)
            {
                // Only the order listener is detached here; the depth, ticker and trade handlers
                // stay registered.
                api.UnregisterListeners(new Action<GateIOSpotOrder>(this.OnOrderUpdate));
            }
            base.Disconnect();
        }
        public override void OnConnected(CancellationToken token)
        {
            // Unregistering first keeps the handler from being attached twice, because the
            // constructor already attached it and OnConnected can run again after a reconnect.
            api.UnregisterListeners(new Action<GateIOSpotOrder>(this.OnOrderUpdate));
            api.OnOrderUpdate(new Action<GateIOSpotOrder>(this.OnOrderUpdate));
            base.OnConnected(token);
        }
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Ids missing from subscribedSymbols are ignored without error. The found container is
            // what the client subscribes with.
            bool flag1 = !this.subscribedSymbols.TryGetValue(parameters.SymbolId, out var condition);
            if (!flag1)
            {
                switch (parameters.SubscribeType)
                {
                    case SubscribeQuoteType.Quote:
                        this.api.SubscribeTickerUpdate(condition);
                        break;
                    case SubscribeQuoteType.Level2:
                        // The depth stream is subscribed before the snapshot is taken, so updates
                        // that arrive around it end up in the per-symbol buffer. Holding syncObj
                        // stops OnDepthUpdate from processing while the snapshot resets the
                        // symbol's last synchronized id.
                        this.api.SubscribeDepthOrderBookUpdate(condition);
                        lock (this.syncObj)
                        {
                            this.RequestOrderBookSnapshot(condition);
                        }
                        break;
                    case SubscribeQuoteType.Last:
                        this.api.SubscribeTradeUpdate(condition);
                        break;
                }
            }
        }
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Mirrors SubscribeSymbol. A Level2 unsubscription leaves the symbol's depth buffer
            // and last synchronized id as they are.
            bool flag1 = !this.subscribedSymbols.TryGetValue(parameters.SymbolId, out var condition);
            if (!flag1)
            {
                switch (parameters.SubscribeType)
                {
                    case SubscribeQuoteType.Quote:
                        this.api.UnSubscribeTickerUpdate(condition);
                        break;
                    case SubscribeQuoteType.Level2:
                        this.api.UnSubscribeDepthOrderBookUpdate(condition);
                        break;
                    case SubscribeQuoteType.Last:
                        this.api.UnSubscribeTradeUpdate(condition);
                        break;
                }
            }
        }
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // The base rules are kept and the vendor's own rules are appended after them.
            IList<MessageRule> rules = base.GetRules(token);
            var instruments = this.subscribedSymbols.Values;
            // Adds one order-book rule per known symbol, in addition to the general order-book
            // rule added below.
            foreach (GateIOInstrumentContainer instrument in instruments)
            {
                rules.Add(new MessageRule()
                {
                    Name = Resources.SupportOrderBookRuleName(),
                    SymbolId = instrument.GateIOInstrumentId,
                    Value = true
                });
            }
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportOrderBookRuleName(),
                Value = true
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportHistoryRuleName(),
                Value = false
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportQuotesRuleName(),
                Value = false
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportTimeAndSalesRuleName(),
                Value = false
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportTicksRuleName(),
                Value = false
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportPendingOrdersRuleName(),
                Value = true
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportModifyOrder(),
                Value = true
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportCancelOrder(),
                Value = true
            });
            // SupportModifyOrder is added three times: once without an order type, and once each
            // for the market and limit order types.
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportModifyOrder(),
                OrderTypeId = Resources.OrderTypeMarket(),
                Value = true
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportModifyOrder(),
                OrderTypeId = Resources.OrderTypeLimit(),
                Value = true
            });
            rules.Add(new MessageRule()
            {
                Name = Resources.SupportSettingpOrderTypeDuringOrder(),
                Value = true
            });
            return rules;
        }
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // Built from the balance cache filled at Connect; no request is made here.
            return this.accounts.Values.Select(new Func<GateIOBalance, MessageAccount>(this.SelectAccount)).ToList<MessageAccount>();
        }
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            // Reflects pendingOrders as maintained by Connect and OnOrderUpdate.
            return this.pendingOrders.Values.Select(new Func<GateIOSpotOrder, MessageOpenOrder>(this.SelectOpenOrder)).ToList<MessageOpenOrder>();
        }
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // This generic failure is what comes back when the symbol is unknown.
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, Resources.TradingOperationFailedMessage());
            bool flag = !this.subscribedSymbols.TryGetValue(parameters.SymbolId, out var condition);
            TradingOperationResult tradingOperationResult;
            if (flag)
            {
                tradingOperationResult = result;
            }
            else
            {
                // The request always targets the spot account. The price is passed as given
                // whatever the order type, and the last argument is null.
                GateIOSpotOrderRequest request = new GateIOSpotOrderRequest(parameters.SymbolId, GateAPIExtensions.ConvertOrderType(parameters), GateIOAccountType.spot, GateAPIExtensions.ConvertSide(parameters.Side), parameters.Quantity, new double?(parameters.Price), GateAPIExtensions.ConvertTimeInForce(parameters.TimeInForce), null);
                string error;
                GateIOSpotOrder gateOrder = api.CreateOrder(request,parameters.CancellationToken,out error);
                // Success needs both a returned order and an empty error, and the result carries
                // the exchange order id. Otherwise the client's error text is returned.
                bool flag1 = gateOrder != null && string.IsNullOrEmpty(error);
                TradingOperationResult tradingOperationResult1;
                if (flag1)
                {
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, gateOrder.Id);
                    tradingOperationResult1 = result;
                }
                else
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, error);
                    tradingOperationResult1 = result;
                }
                tradingOperationResult = tradingOperationResult1;
            }
            return tradingOperationResult;
        }
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, Resources.TradingOperationFailedMessage());
            bool flag = !this.subscribedSymbols.TryGetValue(parameters.SymbolId, out GateIOInstrumentContainer condition);
            TradingOperationResult tradingOperationResult;
            if (flag)
            {
                tradingOperationResult = result;
            }
            else
            {
                // The order must already be cached in pendingOrders; an unknown order id returns
                // the generic failure.
                bool flag1 = !this.pendingOrders.TryGetValue(parameters.OrderId, out GateIOSpotOrder gateOrder);
                if (flag1)
                {
                    tradingOperationResult = result;
                }
                else
                {
                    GateIOModifySpotOrderRequest request = new GateIOModifySpotOrderRequest()
                    {
                        SymbolName = parameters.SymbolId
                    };

                    // Only changed fields are put in the request. For example, with a cached
                    // amount of 2 at price 100, a modification to 2 at 101 sends only Price = 101.
                    if (parameters.Quantity != gateOrder.Amount)
                    {
                        request.Amount = parameters.Quantity;
                    }

                    // The cached price is nullable, so a null cached price counts as different and
                    // the new price is always sent.
                    if (parameters.Price != gateOrder.Price)
                    {
                        request.Price = parameters.Price;
                    }

                    string error;
                    // pendingOrders is not touched here; its cached copy changes only when
                    // OnOrderUpdate receives the order.
                    GateIOSpotOrder newOrder = this.api.ModifyOrder(request, parameters.OrderId, parameters.CancellationToken, out error);
                    bool flag2 = newOrder != null && string.IsNullOrEmpty(error);
                    TradingOperationResult tradingOperationResult1;
                    if (flag2)
                    {
                        result = TradingOperationResult.CreateSuccess(parameters.RequestId, newOrder.Id);
                        tradingOperationResult1 = result;
                    }
                    else
                    {
                        result = TradingOperationResult.CreateError(parameters.RequestId, error);
                        tradingOperationResult1 = result;
                    }
                    tradingOperationResult = tradingOperationResult1;
                }
            }
            return tradingOperationResult;
        }
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            TradingOperationResult result = TradingOperationResult.CreateError(parameters.RequestId, Resources.TradingOperationFailedMessage());
            // The symbol id is read from parameters.Order rather than from a SymbolId field on the
            // request.
            bool flag = !this.subscribedSymbols.TryGetValue(parameters.Order.Symbol.Id, out GateIOInstrumentContainer condition);
            TradingOperationResult tradingOperationResult;
            if (flag)
            {
                tradingOperationResult = result;
            }
            else
            {
                string error = null;
                // Cancellation passes the symbol container together with the order id. Success
                // again needs a returned order and an empty error.
                GateIOSpotOrder gateIOSpotOrder = this.api.CancelPendingOrder(condition, parameters.OrderId, parameters.CancellationToken, out error);
                bool flag2 = gateIOSpotOrder != null && string.IsNullOrEmpty(error);
                TradingOperationResult tradingOperationResult1;
                if (flag2)
                {
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, gateIOSpotOrder.Id);
                    tradingOperationResult1 = result;
                }
                else
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, error);
                    tradingOperationResult1 = result;
                }
                tradingOperationResult = tradingOperationResult1;
            }
            return tradingOperationResult;
        }
        private void OnDepthUpdate(GateIOInstrumentContainer alertSymbol, GateIORestUpdate value)
        {
            lock (this.syncObj)
            {
                // Each symbol keeps its own sequence id and buffer.
                this.lastSynchronizedUpdateIds.TryGetValue(alertSymbol.GateIOInstrumentId, out long lastSynchronizedUpdateId);
                // The buffer for a symbol is created on its first depth update.
                if (!this.restUpdates.TryGetValue(alertSymbol.GateIOInstrumentId, out var restUpdates))
                {
                    this.restUpdates[alertSymbol.GateIOInstrumentId] = restUpdates = new List<GateIORestUpdate>();
                }
                // An update ending before the last synchronized id carries nothing new and is
                // dropped without buffering. One ending exactly at that id is buffered and then
                // removed by RemoveAll below.
                if(value.LastUpdateId < lastSynchronizedUpdateId)
                {
                    return;
                }
                restUpdates.Add(value);
                // Buffered updates are scanned in arrival order. An update is applied when its id
                // range contains the next expected id, lastSynchronizedUpdateId + 1.
                foreach(var update in restUpdates)
                {
                    // Example: if the last synchronized id is 100, an update covering 98–104 is
                    // applied because 98 <= 101 <= 104. An update covering 105–110 is not applied.
                    if(update.FirstUpdateId <= (lastSynchronizedUpdateId + 1) &&
                        update.LastUpdateId >= (lastSynchronizedUpdateId + 1))
                    {
                        foreach(var price in update.Asks)
                        {
                            // A positive ask size first closes any bid level at the same price,
                            // then opens or updates the ask level at that price.
                            if(price.Size > 0)
                            {
                                this.PushMessage(new Level2Quote(QuotePriceType.Bid, alertSymbol.GateIOInstrumentId, price.Price.ToString(), price.Price, price.Size, update.Time) { Closed = true });
                                this.PushMessage(new Level2Quote(QuotePriceType.Ask, alertSymbol.GateIOInstrumentId, price.Price.ToString(), price.Price, price.Size, update.Time) { Closed = false });
                            }
                            else
                            {
                                // A zero size removes the ask level at that price.
                                this.PushMessage(new Level2Quote(QuotePriceType.Ask, alertSymbol.GateIOInstrumentId, price.Price.ToString(), price.Price, price.Size, update.Time) { Closed = true });
                            }
                            Core.Instance.Loggers.Log(Resources.AskUpdateMsg() + price.Price + Resources.AskUpdateSize() + price.Size, LoggingLevel.Trading, null);

                        }

                        // Bids
                        foreach (var price in update.Bids)
                        {
                            //! Level2Quote
                            if (price.Size > 0)
                            {
                                // Bids mirror the asks: a positive size closes any ask at that
                                // price and sets the bid, and a zero size closes the bid level.
                                this.PushMessage(new Level2Quote(QuotePriceType.Ask, alertSymbol.GateIOInstrumentId, price.Price.ToString(), price.Price, price.Size, update.Time) { Closed = true });
                                this.PushMessage(new Level2Quote(QuotePriceType.Bid, alertSymbol.GateIOInstrumentId, price.Price.ToString(), price.Price, price.Size, update.Time) { Closed = false });
                            }
                            else
                            {
                                this.PushMessage(new Level2Quote(QuotePriceType.Bid, alertSymbol.GateIOInstrumentId, price.Price.ToString(), price.Price, price.Size, update.Time) { Closed = true });
                            }
                            Core.Instance.Loggers.Log(Resources.BidUpdateMsg() + price.Price + Resources.AskUpdateSize() + price.Size, LoggingLevel.Trading, null);
                        }
                        // The local variable moves forward too, so later buffered updates in the
                        // same loop chain on. From 100, updates 101–105 and then 106–110 are both
                        // applied in one pass, ending at 110.
                        this.lastSynchronizedUpdateIds[alertSymbol.GateIOInstrumentId] = lastSynchronizedUpdateId = update.LastUpdateId;
                    }
                }

                // Drops every buffered update whose last id is at or below the new synchronized
                // id, which covers both the updates just applied and stale ones.
                restUpdates.RemoveAll(s => this.IsOutdatedUpdate(s, lastSynchronizedUpdateId));
                // If the oldest remaining update starts past the next expected id, there is a gap.
                // For example, with the last id at 100 and the buffer starting at 105, a fresh
                // snapshot is requested while the lock is still held.
                if(restUpdates.Count > 0 && restUpdates.First().FirstUpdateId > lastSynchronizedUpdateId + 1)
                {
                    this.RequestOrderBookSnapshot(alertSymbol);
                }    
            }
        }
        private void OnTickerUpdate(GateIOInstrumentContainer alertSymbol, GateIOTicker value)
        {
            // Maps the best bid and ask with their amounts and the ticker time into one Quote.
            Quote quote = new Quote(alertSymbol.GateIOInstrumentId, value.Bid, value.BidAmount, value.Ask, value.AskAmount, value.Time);
            this.PushMessage(quote);
        }
        private void OnDayBarUpdate(GateIOInstrumentContainer alertSymbol, GateIOKrakenSpotTicker value)
        {
            DayBar dayBar = new DayBar(alertSymbol.GateIOInstrumentId, value.Time);
            // Bid and ask come from the ticker only for spot instruments. The other fields are set
            // for every instrument type.
            bool flag1 = alertSymbol.InstrumentType == GateIOInstrumentType.spot;
            if (flag1)
            {
                dayBar.Ask = value.LowestAsk;
                dayBar.Bid = value.HighestBid;
            }
            dayBar.Last = value.Last;
            dayBar.Volume = value.BaseVolume;
            dayBar.High = value.High24h;
            dayBar.Low = value.Low_24h;
            dayBar.ChangePercentage = value.ChangePercentage;
            dayBar.QuoteAssetVolume = value.QuoteVolume;
            this.PushMessage(dayBar);
        }
        private void OnTradeUpdate(GateIOInstrumentContainer alertSymbol, GateIOTrade value)
        {
            Last last = new Last(alertSymbol.GateIOInstrumentId, value.Price, value.Size, value.Time);
            this.PushMessage(last);
        }
        private void OnOrderUpdate(GateIOSpotOrder update)
        {
            MessageOrderHistory messageOrderHistory = null;
            MessageOpenOrder openOrder = null;
            MessageCloseOrder closeOrder = null;
            // Only the open, cancelled and closed statuses produce messages; any other status
            // pushes nothing and leaves the cache unchanged.
            switch (update.Status)
            {
                case GateIOSpotOrderStatus.open:
                    openOrder = this.ConvertOpenOrder(update);
                    // The history status becomes PartiallyFilled when the order id is already
                    // cached. The first open event for an id keeps the converted status, and every
                    // later open event for it reports PartiallyFilled.
                    messageOrderHistory = this.ConvertOrderHistory(openOrder, update, this.pendingOrders.ContainsKey(openOrder.OrderId));
                    // The cached copy is replaced after the check above, so the check sees the
                    // state from before this event.
                    this.pendingOrders[openOrder.OrderId] = update;
                    break;

                case GateIOSpotOrderStatus.cancelled:
                    closeOrder = new MessageCloseOrder()
                    {
                        OrderId = update.Id
                    };
                    // Cancelled and closed orders get a close message and a history entry with
                    // their converted status, and are then dropped from pendingOrders.
                    messageOrderHistory = this.ConvertOrderHistory(this.ConvertOpenOrder(update), update, false);
                    this.pendingOrders.Remove(closeOrder.OrderId);
                    break;

                case GateIOSpotOrderStatus.closed:
                    messageOrderHistory = this.ConvertOrderHistory(this.ConvertOpenOrder(update), update, false);
                    closeOrder = new MessageCloseOrder()
                    {
                        OrderId = update.Id
                    };
                    this.pendingOrders.Remove(closeOrder.OrderId);
                    break;
            }
            // Messages are pushed in a fixed order: the open order first, then the close, then the
            // history entry.
            if (openOrder != null)
            {
                this.PushMessage(openOrder);
            }

            if (closeOrder != null)
            {
                PushMessage(closeOrder);
            }

            if(messageOrderHistory != null)
            {
                this.PushMessage(messageOrderHistory);
            }
        }
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            List<MessageOrderHistory> orderHistory = new List<MessageOrderHistory>();
            DateTime from = parameters.From;
            DateTime to = parameters.To;
            CancellationToken cancellation = parameters.CancellationToken;
            IProgress<float> progress = parameters.Progress;
            return orderHistory;
        }
        protected virtual MessageSymbol ConvertSymbol(GateIOInstrumentContainer container)
        {
            // The instrument id serves as symbol id, name and description. Realtime change, tick
            // and volume calculation are all turned off.
            MessageSymbol messageSymbol = new MessageSymbol(container.GateIOInstrumentId)
            {
                Name = container.GateIOInstrumentId,
                Description = container.GateIOInstrumentId,
                HistoryType = HistoryType.Last,
                LotSize = container.OrderSizeMin,
                QuotingType = SymbolQuotingType.LotSize,
                VariableTickList = new List<VariableTick>()
                {
                    new VariableTick(1.0, 1.0, new int?())
                },
                ExchangeId = Resources.VendorName(),
                SymbolType = SymbolType.Crypto,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = true,
                SymbolAdditionalInfo = (IList<AdditionalInfoItem>)new List<AdditionalInfoItem>()
            };
            // The minimum order size serves as lot size, minimum lot and lot step. For example, a
            // minimum of 0.001 lets quantities go 0.001, 0.002, and so on, up to OrderSizeMax.
            messageSymbol.MaxLot = container.OrderSizeMax;
            messageSymbol.MinLot = container.OrderSizeMin;
            messageSymbol.LotStep = container.OrderSizeMin;
            messageSymbol.Root = container.Root;
            return (MessageSymbol)messageSymbol;
        }
        private MessageAccount ConvertAccount(GateIOBalance account)
        {
            // One account per asset: the asset is both the account id and the asset id, and the
            // balance is the available amount.
            MessageCryptoAccount messageAccount = new MessageCryptoAccount()
            {
                AccountName = Resources.AccountName() + account.Asset + Resources.AccountNameEnd(),
                AccountId = account.Asset,
                Balance = account.AvailableAmount,
                AssetId = account.Asset,

                AccountAdditionalInfo = new List<AdditionalInfoItem>()
                {
                    new AdditionalInfoItem()
                    {
                        // The locked amount is shown as an extra info item next to the available
                        // balance.
                        GroupInfo = Resources.ExchangeInfo(),
                        SortIndex = 100,
                        Id = Resources.LockedAmount(),
                        NameKey = loc.key(Resources.LockedAmountToolTip()),
                        ToolTipKey = loc.key(Resources.LockedAmountToolTip()),
                        DataType = ComparingType.Double,
                        Value = account.LockedAmount,
                        Hidden = false
                    }
                }
            };

            return (MessageAccount)messageAccount;
        }
        private MessageOpenOrder ConvertOpenOrder(GateIOSpotOrder order)
        {
            // Missing price, filled amount and average fill price become 0. AccountId comes from a
            // fixed resource value, not from the order.
            return new MessageOpenOrder(order.SymbolName)
            {
                Price = order.Price.GetValueOrDefault(),
                TotalQuantity = order.Amount,
                AccountId = Resources.AccountAccountgId(),
                Side = GateAPIExtensions.ConvertSide(order.Side),
                OrderId = order.Id,
                OrderTypeId = GateAPIExtensions.ConvertOrderType(order),
                TimeInForce = GateAPIExtensions.ConvertTimeInForce(order.TimeInForce),
                LastUpdateTime = order.UpdateTime,
                Status = GateAPIExtensions.ConvertOrderStatus(order.Status),
                OriginalStatus = order.Status.GetEnumMember(),
                FilledQuantity = order.FilledAmount.GetValueOrDefault(),
                AverageFillPrice = order.AvgDealPrice.GetValueOrDefault()
            };
        }
        private MessageOpenPosition ConvertOpenPosition(GateIOSpotOrder order)
        {
            // Quantity is the absolute amount, and the open price is the average deal price, or 0
            // when it is absent.
            return new MessageOpenPosition(order.SymbolName)
            {
                PositionId = order.Id,
                AccountId = Resources.AccountAccountgId(),
                Side = GateAPIExtensions.ConvertSide(order.Side),
                Quantity = Math.Abs(order.Amount),
                OpenPrice = order.AvgDealPrice.GetValueOrDefault(),
                OpenTime = order.CreateTime
            };
        }
        private MessageOrderHistory ConvertOrderHistory(MessageOpenOrder old, GateIOSpotOrder order, bool flag = false)
        {
            // The history entry copies the converted open order.
            MessageOrderHistory messageOrderHistory = new MessageOrderHistory(old);
            // Only the status can differ from the copy: PartiallyFilled when the flag is set,
            // otherwise the open order's own status.
            messageOrderHistory.Status = flag ? OrderStatus.PartiallyFilled : old.Status;
            return messageOrderHistory;
        }
        private void RequestOrderBookSnapshot(GateIOInstrumentContainer instrument)
        {
            // Both callers hold syncObj while this runs, so OnDepthUpdate for the same symbol
            // cannot run between the snapshot and the id reset.
            var orderBookSnapshot = this.api.GetOrderBookSnapshot(instrument);
            // Every snapshot level is stamped with the current UTC time, not with an exchange
            // time.
            var depthQuote = new TradingPlatform.BusinessLayer.DOMQuote(instrument.GateIOInstrumentId, DateTime.UtcNow);
            foreach(var ask in orderBookSnapshot.Asks)
            {
                depthQuote.Asks.Add(new Level2Quote(QuotePriceType.Ask, instrument.GateIOInstrumentId, ask.Price.ToString(), ask.Price, ask.Size, DateTime.UtcNow));
            }
            foreach (var bid in orderBookSnapshot.Bids)
            {
                depthQuote.Bids.Add(new Level2Quote(QuotePriceType.Bid, instrument.GateIOInstrumentId, bid.Price.ToString(), bid.Price, bid.Size, DateTime.UtcNow));
            }                
            this.PushMessage(depthQuote);
            // After this, buffered updates are matched against snapshot id + 1, and older ones are
            // discarded by the next OnDepthUpdate.
            this.lastSynchronizedUpdateIds[instrument.GateIOInstrumentId] = orderBookSnapshot.Id;
        }
        /// <summary>
        /// Adapter that lets LINQ Select build account messages from balances.
        /// </summary>
        private MessageAccount SelectAccount(GateIOBalance s)
        {
            return this.ConvertAccount(s);
        }
        /// <summary>
        /// Adapter that lets LINQ Select build open-order messages from cached orders.
        /// </summary>
        private MessageOpenOrder SelectOpenOrder(GateIOSpotOrder s)
        {
            return this.ConvertOpenOrder(s);           
        }
        private bool IsOutdatedUpdate(GateIORestUpdate s, long lastSynchronizedUpdateId)
        {
            // True when the update ends at or before the last synchronized id. For example, with
            // the last id at 110, an update covering 106–110 is outdated because 110 < 111.
            return s.LastUpdateId < lastSynchronizedUpdateId + 1;
        }
    }
}
