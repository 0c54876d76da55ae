/*
 * Connects a Crypto.com websocket client to the platform's vendor model. OnConnected registers
 * handlers that turn trades, tickers, order-book updates and best quotes into platform messages
 * sent through PushMessage, and Disconnect removes them. Order updates go through megOrderUpdates,
 * which keeps the shared pendingOrders dictionary in step with each order's status and sends open,
 * close and history messages. Derived classes supply the allowed history periods and instrument
 * lookup, and can override the trade, history, asset and order conversion hooks.
 */
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer;
using System.Collections.Generic;
using CryptoComVendor.API.Models;
using CryptoComVendor.API.Contracts;
using CryptoComVendor.API.Contracts.Rest;
using CryptoComVendor.API.Enums;
using System.Linq;
using System.Threading;
using CryptoComVendor.API.Clients.Rest;
using System;
using TradingPlatform.BusinessLayer.Utils;
using CryptoComVendor.API;


namespace CryptoComVendor
{
    abstract class CryptoComVendor : Vendor
    {
        protected abstract Period[] AllowedPeriods { get; }

        private readonly CryptoComWebSocket webSocketClient;

        /// <summary>
        /// Open orders keyed by exchange order id. megOrderUpdates adds, replaces and removes
        /// entries, and GetPendingOrders returns a new list of the values.
        /// </summary>
        protected readonly IDictionary<string, MessageOpenOrder> pendingOrders;

        internal abstract bool IsSymbolAvailable(string instrument);
        internal abstract CryptoComInstrument GetInstrument(string instrument);

        internal bool IsConnected => webSocketClient.IsConnected;

        public CryptoComVendor(CryptoComWebSocket CryptoComWebSocket)
        {
            this.webSocketClient = CryptoComWebSocket;

            pendingOrders = new Dictionary<string, MessageOpenOrder>();
        }

        public override void OnConnected(CancellationToken token)
        {
            // Handlers are attached before base.OnConnected runs. Disconnect detaches these same
            // four method groups, so a handler added here must also be removed there.
            webSocketClient.SubscribeToTrades(megTrades);
            webSocketClient.SubscribeToTicker(megTicker);
            webSocketClient.SubscribeToOrderBook(megOrderBook);
            webSocketClient.SubscribeToQuotes(megQuote);

            base.OnConnected(token);
        }

        public override PingResult Ping()
        {
            return new PingResult
            {
                State = webSocketClient.IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
                RoundTripTime = webSocketClient.RoundTripTime
            };
        }

        public override void Disconnect()
        {
            webSocketClient.UnsubscribeFromTrades(megTrades);
            webSocketClient.UnsubscribeFromTicker(megTicker);
            webSocketClient.UnsubscribeFromOrderBook(megOrderBook);
            webSocketClient.UnsubscribeFromQuotes(megQuote);

            base.Disconnect();
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return new HistoryMetadata()
            {
                AllowedAggregations = [a.o.낔()],
                AllowedPeriodsHistoryAggregationTime = AllowedPeriods,
                AllowedHistoryTypesHistoryAggregationTime = [HistoryType.Last]
            };
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => [.. pendingOrders.Values];

        public virtual IList<MessageTrade> GetTrades(TradesHistoryRequestParameters request, float startPart, float endPart)
            => [];

        /// <summary>
        /// Passes 0 and 100 as the part bounds to the virtual overload, whose default returns an
        /// empty list unless a derived class overrides it.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => GetTrades(parameters, 0, 100);

        public virtual IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters request, float startPart, float endPart)
            => base.GetOrdersHistory(request);

        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => GetOrdersHistory(parameters, 0, 100);

        private void megTrades(CryptoComInstrument instrument, CryptoComTradeInfo tradeInfo)
        {
            // Any side other than Buy is reported with the Sell aggressor flag.
            PushMessage(new Last(instrument.Id, tradeInfo.Price, tradeInfo.Quantity, tradeInfo.Time)
            {
                AggressorFlag = tradeInfo.Side == CryptoComTradeSide.Buy ? AggressorFlag.Buy : AggressorFlag.Sell,
                TradeId = tradeInfo.Id
            });
        }
        
        private void megTicker(CryptoComInstrument instrument, CryptoComTickerInfo tickerInfo, bool using_bid_ask)
        {
            DayBar dayBar = new(instrument.Id, tickerInfo.Time);

            // Last, ask and bid are filled only when the caller asks for them. Each nullable field
            // is copied only when present, so missing values keep the DayBar defaults.
            if (using_bid_ask)
            {
                if (tickerInfo.LastPrice != null)
                    dayBar.Last = (double)tickerInfo.LastPrice;
                if (tickerInfo.AskPrice != null)
                    dayBar.Ask = (double)tickerInfo.AskPrice;
                if (tickerInfo.BidPrice != null)
                    dayBar.Bid = (double)tickerInfo.BidPrice;
            }

            if (tickerInfo.High24 != null)
                dayBar.High = (double)tickerInfo.High24;
            if (tickerInfo.Low24 != null)
                dayBar.Low = (double)tickerInfo.Low24;
            if (tickerInfo.Volume24 != null)
                dayBar.Volume = tickerInfo.Volume24 ?? 0;

            // The change values come from a virtual hook, so derived vendors can compute them
            // differently.
            if (tickerInfo.Change24 != null)
            {
                UpdateDayBarChange(dayBar, tickerInfo);
            }

            if (tickerInfo.OpenInterest != null)
                dayBar.OpenInterest = (double)tickerInfo.OpenInterest;

            PushMessage(dayBar);
        }

        private void megOrderBook(CryptoComInstrument instrument, CryptoComOrderBookUpdate orderBook)
        {
            // One timestamp is taken and shared by the snapshot and every level, so all levels of
            // one update carry the same time.
            DateTime updatetime = Core.Instance.TimeUtils.DateTimeUtcNow;

            DOMQuote obItem = new DOMQuote(instrument.Id, updatetime)
            {
                Asks = orderBook.Asks.Select(x => CreateLevel2Quote(instrument, x, QuotePriceType.Ask, ref updatetime)).ToList(),
                Bids = orderBook.Bids.Select(x => CreateLevel2Quote(instrument, x, QuotePriceType.Bid, ref updatetime)).ToList(),
            };

            PushMessage(obItem);
        }

        private void megQuote(CryptoComInstrument instrument, CryptoComOrderBookItem bid, CryptoComOrderBookItem ask)
        {
            // The quote is stamped with local UTC time rather than a time from the exchange.
            PushMessage(new Quote(instrument.Id, bid.Price, bid.Quantity, ask.Price, ask.Quantity, Core.Instance.TimeUtils.DateTimeUtcNow));
        }

        protected void megOrderUpdates(CryptoComOrder cryptoOrder)
        {
            MessageOpenOrder openOrder = null;
            MessageOrderHistory orderHistory = null;

            // Statuses not listed below send nothing and leave pendingOrders unchanged.
            switch (cryptoOrder.Status)
            {
                case CryptoComOrderStatus.Pending:
                case CryptoComOrderStatus.New:
                // An Active order with no fills is handled like a new order. An Active order with
                // fills falls through to the next group.
                case CryptoComOrderStatus.Active when !cryptoOrder.IsPartialFilled:
                    openOrder = CreateOpenOrder(cryptoOrder);
                    orderHistory = new MessageOrderHistory(openOrder);

                    pendingOrders[cryptoOrder.Id] = openOrder;
                    break;

                case CryptoComOrderStatus.Active:
                case CryptoComOrderStatus.Filled:
                    {
                        // A partial fill refreshes the stored open order. Otherwise the order is
                        // complete, so it is removed and a close message is sent.
                        if (cryptoOrder.IsPartialFilled)
                        {
                            openOrder = CreateOpenOrder(cryptoOrder);

                            pendingOrders[cryptoOrder.Id] = openOrder;
                        }
                        else
                        {
                            pendingOrders.Remove(cryptoOrder.Id);

                            PushMessage(new MessageCloseOrder() { OrderId = cryptoOrder.Id });
                        }

                        // History is built from a second conversion even when openOrder was set,
                        // so the open and history messages are separate objects.
                        orderHistory = new MessageOrderHistory(CreateOpenOrder(cryptoOrder));
                        break;
                    }

                case CryptoComOrderStatus.Cancelled:
                case CryptoComOrderStatus.Expired:
                case CryptoComOrderStatus.Rejected:
                    {
                        orderHistory = new MessageOrderHistory(CreateOpenOrder(cryptoOrder));

                        pendingOrders.Remove(cryptoOrder.Id);

                        PushMessage(new MessageCloseOrder() { OrderId = cryptoOrder.Id });
                        break;
                    }
            }

            // For finished orders the close message was already sent inside the switch, so it goes
            // out before the history entry.
            if (openOrder != null)
                PushMessage(openOrder);

            if (orderHistory != null)
                PushMessage(orderHistory);
        }

        protected virtual void UpdateDayBarChange(DayBar dayBar, CryptoComTickerInfo tickerInfo)
        {
            // Example: LastPrice 110 and Change24 10 give Change 10 and ChangePercentage
            // 110*100/(110-10)-100 = 10.
            dayBar.Change = tickerInfo.Change24.Value;

            if (tickerInfo.LastPrice != null)
                dayBar.ChangePercentage = (double)(tickerInfo.LastPrice * 100.0 / (tickerInfo.LastPrice - tickerInfo.Change24.Value) - 100.0);
        }

        /// <summary>
        /// A period found in AllowedPeriods is returned unchanged. Any other period snaps to one of
        /// three buckets: below HOUR1 gives MIN1, below DAY1 gives HOUR1, and anything else gives
        /// DAY1.
        /// </summary>
        protected Period GetAllowedPeriod(Period period) => AllowedPeriods.Contains(period) ? period : period < Period.HOUR1 ? Period.MIN1 : period < Period.DAY1 ? Period.HOUR1 : Period.DAY1;

        protected string GenerateClientOrderId()
        {
            // Two fixed fragments are followed by the current UTC tick count, so calls made at
            // different ticks get different ids. The result is cut to at most 36 characters.
            string id = $"{a.o.냩()}{a.o.냗()}{Core.Instance.TimeUtils.DateTimeUtcNow.Ticks}";
            return id.Length > 36 ? id[..36] : id;
        }

        protected Level2Quote CreateLevel2Quote(CryptoComInstrument instrument, CryptoComOrderBookItem item, QuotePriceType priceType, ref DateTime updateTime)
        {
            // The id joins the price with a side marker. A bid and an ask at the same price get
            // different ids, while repeated updates of one level keep the same id. updateTime is
            // only read here.
            return new Level2Quote(
                type: priceType,
                symbol: instrument.Id,
                id: $"{item.Price}{a.o.냗()}{(priceType == QuotePriceType.Ask ? a.o.낫() : a.o.냿())}",
                price: item.Price,
                size: item.Quantity,
                dateTime: updateTime);
        }

        protected virtual MessageAsset CreateAsset(string assetId) => new()
        {
            Id = assetId,
            Name = assetId,
            MinimumChange = 0.00000001
        };
        
        protected virtual MessageOpenOrder CreateOpenOrder(CryptoComOrder order)
        {
            // Exchange enums are mapped by the FromCryptoCom extensions, and a missing time in
            // force defaults to GTC.
            MessageOpenOrder openOrder = new(order.SymbolId)
            {
                AccountId = a.o.넊(),
                OrderId = order.Id,
                Side = order.Side.FromCryptoCom(),
                OrderTypeId = order.Type?.FromCryptoCom(),
                TimeInForce = order.TimeInForce?.FromCryptoCom() ?? TimeInForce.GTC,
                TriggerPrice = order.TriggerPrice,
                Status = order.FromCryptoCom(),
                OriginalStatus = order.Status.GetEnumMember(),
                LastUpdateTime = order.UpdateTimeUTC,

                AdditionalInfoItems = new List<AdditionalInfoItem>()
            };

            // Example: a filled order with CumulativeQuantity 5 gives total 5 and filled 5 at
            // AveragePrice. A partial fill with CumulativeQuantity 3 and Quantity 2 gives total 5
            // and filled 3. Otherwise the order's Price and Quantity are used and FilledQuantity
            // is left unset.
            if (order.Status == CryptoComOrderStatus.Filled)
            {
                openOrder.Price = order.AveragePrice;
                openOrder.TotalQuantity = order.CumulativeQuantity;
                openOrder.FilledQuantity = order.CumulativeQuantity;
            }
            else if (order.IsPartialFilled)
            {
                openOrder.Price = order.AveragePrice;
                openOrder.TotalQuantity = order.CumulativeQuantity + order.Quantity;
                openOrder.FilledQuantity = order.CumulativeQuantity;
            }
            else
            {
                openOrder.Price = order.Price;
                openOrder.TotalQuantity = order.Quantity;
            }

            // A post-only order carries one extra info item whose value is true.
            if (order.IsPostOnly)
            {
                openOrder.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = a.o.냃(),
                    NameKey = loc.key(a.o.냒()),
                    Value = true
                });
            }

            return openOrder;
        }
        
        /// <summary>
        /// Maps an exchange fill to a platform trade, tagged with the same account id that
        /// CreateOpenOrder uses.
        /// </summary>
        protected virtual MessageTrade CreateTrade(CryptoComTrade trade) => new()
        {
            TradeId = trade.Id,
            AccountId = a.o.넊(),
            OrderId = trade.OrderId,
            Price = trade.Price,
            Quantity = trade.Quantity,
            Side = trade.Side.FromCryptoCom(),
            SymbolId = trade.SymbolId,
            DateTime = trade.CreationTimeUTC
        };
    }
}
