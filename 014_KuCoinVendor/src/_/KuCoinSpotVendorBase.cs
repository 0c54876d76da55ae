/*
 * Connects a KuCoin API client to the trading platform's Vendor model and turns the client's
 * market data and order events into platform messages sent through PushMessage. OnConnected
 * attaches six handlers to the client and Disconnect detaches the same six before closing the
 * client. Two dictionaries keyed by order id hold the working orders: one is fed by 납냚 events and
 * the other by StopOrderInfo events. GetPendingOrders, CancelOrder and ModifyOrder read these
 * dictionaries, and the event handlers keep them current. Trade and order history requests are
 * split into 7-day chunks, and each chunk goes to a virtual hook that returns null unless a
 * derived class overrides it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using 냬;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace 납
{
    /// <summary>
    /// Derived classes must supply the two abstract members; the symbol lookup 낿 decides whether
    /// LoadHistory returns data or an empty list.
    /// </summary>
    abstract class KuCoinSpotVendorBase : Vendor, 냬냪, 냬넏
    {
        #region 필드

        /// <summary>
        /// The one client used for connection state, ping, history, cancels and event
        /// subscriptions; only Disconnect checks it for null.
        /// </summary>
        private readonly KuCoinApiClient _client;
        /// <summary>
        /// Working orders built from 납냚 events, keyed by order id. An open or partial-fill event
        /// adds or updates an entry, and a full fill or cancel event removes it.
        /// </summary>
        protected readonly IDictionary<string, MessageOpenOrder> 넇냬;
        /// <summary>
        /// Working orders built from StopOrderInfo events, keyed by order id. Either of the two
        /// terminal event types removes the entry.
        /// </summary>
        protected readonly IDictionary<string, MessageOpenOrder> 넇납;
        /// <summary>
        /// Maps a client order id to a comment for TryGetComment; this class only reads it and
        /// never adds entries.
        /// </summary>
        protected readonly IDictionary<string, string> 넇낷;

        #endregion 필드

        public abstract bool 냎(String value);
        public abstract bool 낿(string symbolId, out ApiSymbol symbol);

        internal bool IsConnected
        {
            get { return _client.IsConnected; }
        }
        /// <summary>
        /// The dictionaries start empty, and no handlers are attached until OnConnected runs.
        /// </summary>
        public KuCoinSpotVendorBase(KuCoinApiClient client)
        {
            _client = client;

            넇냬 = new Dictionary<string, MessageOpenOrder>();
            넇납 = new Dictionary<string, MessageOpenOrder>();
            넇낷 = new Dictionary<string, string>();
        }

        // overrides

        public override void OnConnected(System.Threading.CancellationToken token)
        {
            // The base connect runs first. After that the handlers are registered, so events can
            // begin to reach this class.
            base.OnConnected(token);

            // Disconnect removes these same six handler kinds with 낒, so a handler added here must
            // also be removed there.
            _client.낿(new 냬낢(OnError));
            _client.낿(new 냬낵(낿));
            _client.낿(new 냬났(낿));
            _client.낿(new 냬낡(낿));
            _client.낿(new 냬낲(낿));
            _client.낿(new 냬낕(낿));
        }
        public override void Disconnect()
        {
            // The handlers are removed before the client's parameterless 낿 call, and the base
            // disconnect always runs last.
            if(_client != null)
            {
                _client.낒(new 냬낢(OnError));
                _client.낒(new 냬낵(낿));
                _client.낒(new 냬났(낿));
                _client.낒(new 냬낡(낿));
                _client.낒(new 냬낲(낿));
                _client.낒(new 냬낕(낿));
                _client.낿();
            }
            
            base.Disconnect();
        }

        /// <summary>
        /// The state is only Connected or Disconnected, read from the client at call time.
        /// </summary>
        public override PingResult Ping() =>
            new PingResult() { RoundTripTime = _client.RoundTripTime, State = _client.IsConnected ? PingEnum.Connected : PingEnum.Disconnected };

        /// <summary>
        /// Returns a new list that holds the 넇냬 orders first and then the 넇납 orders. An id found in
        /// both dictionaries would appear twice.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(System.Threading.CancellationToken token)

           => 넇냬.Values.Concat(넇납.Values).ToList();

        #region 히스토리
        /// <summary>
        /// The time periods offered here are the keys of 냬냁.넊냳, the same table LoadHistory uses to
        /// map a period. Any other period therefore yields no bars.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(System.Threading.CancellationToken cancelationToken)
        {
            var n = new HistoryMetadata();
#pragma warning disable CS0618 // 형식 또는 멤버는 사용되지 않습니다.
            // The aggregation names are set through an obsolete member, so the obsolete warning is
            // switched off for this line only.
            n.AllowedAggregations = new string[] { nameof(HistoryAggregationTime), nameof(HistoryAggregationTick) };
#pragma warning restore CS0618 // 형식 또는 멤버는 사용되지 않습니다.
            n.AllowedPeriodsHistoryAggregationTime = 냬냁.넊냳.Keys.ToArray();
            n.AllowedHistoryTypesHistoryAggregationTime = new HistoryType[] { HistoryType.Last };
            n.AllowedHistoryTypesHistoryAggregationTick = new HistoryType[] { HistoryType.Last };

            return n;
        }
		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // If the symbol is unknown, the method returns an empty list and pushes no error
            // message.
            if(!낿(requestParameters.SymbolId, out var symbol)) return new List<IHistoryItem>();

            switch(requestParameters.Aggregation)
            {
                case HistoryAggregationTick _:
                        // The client reports failure through err_text. A non-empty error is pushed
                        // as a refusal ticket, but any non-null data returned with it is still
                        // converted.
                        var hist1 = _client.낿(symbol, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out string err_text);
                        if (!string.IsNullOrEmpty(err_text)) PushMessage(MessageDealTicket.CreateRefuseDealTicket(err_text));
                        if (hist1 == null) return new List<IHistoryItem>();
                        var result1 = new List<IHistoryItem>();
                        // The multiplier is read only for non-crypto symbols, so ContractMultiplier
                        // must be set for every contract symbol that reaches tick history or this throws.
                        var quotePerContract = symbol.SymbolType == SymbolType.Crypto ? default : Math.Abs(symbol.ContractMultiplier!.Value);
                        // prevTime of 0 means no tick has been accepted yet. Ticks outside the
                        // range are skipped and leave prevTime unchanged.
                        long prevTime = 0;
                        for (var i = 0; i < hist1.Length; i++)
                        {
                            var historyItem = hist1[i];
                            var time = historyItem.Time.Ticks;
                            // Both ends of the requested range are inclusive.
                            if (time >= requestParameters.FromTime.Ticks
                                && time <= requestParameters.ToTime.Ticks)
                            {
                                // Timestamps are forced to rise strictly. For example, kept ticks
                                // at 1000, 1000 and 999 become 1000, 1001 and 1002, so no two
                                // items share a time.
                                if (prevTime != 0 && time <= prevTime)
                                    time = prevTime + 1;
                                var item = new HistoryItemLast()
                                {
                                    Price = historyItem.Price!.Value,
                                    Volume = historyItem.Size!.Value,
                                    AggressorFlag = 냬냻.낿(historyItem.Side!.Value),
                                    TicksLeft = time
                                };
                                // Quote volume is price times size for crypto, size times the
                                // absolute multiplier for inverse contracts (10 × |−100| = 1000),
                                // and size times price times the multiplier for linear contracts
                                // (2 × 50 × 0.01 = 1).
                                if(symbol.SymbolType == SymbolType.Crypto)
                                    item.QuoteAssetVolume = historyItem.Price!.Value * historyItem.Size!.Value;
                                else if(symbol.IsInverse)
                                    item.QuoteAssetVolume = historyItem.Size!.Value * quotePerContract;
                                else
                                    item.QuoteAssetVolume = historyItem.Size!.Value * historyItem.Price!.Value * quotePerContract;
                                result1.Add(item);
                                prevTime = time;
                            }
                        }
                        return result1;
                case HistoryAggregationTime r:
                        // A period missing from the table returns an empty list without asking the
                        // client.
                        if(!냬냁.넊냳.TryGetValue(r.Period, out var period)) return new List<IHistoryItem>();
                        var hist2 = _client.낿(symbol, period, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out err_text);
                        if (!string.IsNullOrEmpty(err_text)) PushMessage(MessageDealTicket.CreateRefuseDealTicket(err_text));
                        if (hist2 == null) return new List<IHistoryItem>();
                        // Bars keep the exchange's bar time. Quote volume comes from Amount for
                        // crypto and is NaN for every other symbol type.
                        return hist2.Select(bar => new HistoryItemBar()
                        {
                            Close = bar.Close,
                            High = bar.High,
                            Low = bar.Low,
                            Open = bar.Open,
                            Volume = bar.Volume,
                            QuoteAssetVolume = symbol.SymbolType == SymbolType.Crypto ? bar.Amount : double.NaN,
                            TicksLeft = bar.Time.Ticks
                        }).ToList<IHistoryItem>();
            }

            // Any aggregation other than tick or time falls through to an empty list.
            return new List<IHistoryItem>();
        }
        #endregion

        /// <summary>
        /// A modify is done as a cancel followed by a new placement. If the cancel fails, its
        /// result is returned and nothing is placed.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            // This placeholder error is replaced straight away by CancelOrder's result.
            var response = TradingOperationResult.CreateError(parameters.RequestId, "Unknown error");

            // cancel + place.

            response = CancelOrder(new CancelOrderRequestParameters() { CancellationToken = parameters.CancellationToken, OrderId = parameters.OrderId });
            if (response.Status == TradingOperationResultStatus.Success)
            {
                var place_parameters = new PlaceOrderRequestParameters(parameters);
                parameters.AdditionalParameters = new List<SettingItem>();

                // clone ai.

                if (넇냬.TryGetValue(parameters.OrderId, out var ai) || 넇납.TryGetValue(parameters.OrderId, out ai))
                    낿(place_parameters, ai);

                // place.
                response = PlaceOrder(place_parameters);
            }
            return response;
        }

        /// <summary>
        /// The dictionary that holds the id picks the client call: 넇냬 orders go to 낒 and 넇납 orders
        /// go to 낿. An id in neither dictionary gets an error without contacting the exchange.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var response = TradingOperationResult.CreateError(parameters.RequestId, "Unknown error");

            CancelOrderResponse response2 = null;
            if(넇냬.ContainsKey(parameters.OrderId))
                response2 = _client.낒(parameters.OrderId, parameters.CancellationToken);
            else if(넇납.ContainsKey(parameters.OrderId))
                response2 = _client.낿(parameters.OrderId, parameters.CancellationToken);
            else
                response = TradingOperationResult.CreateError(parameters.RequestId, "Order was already closed: " + parameters.OrderId);

            if(response2 != null)
            {
                // On success the result carries the first order id the exchange returned, or null
                // if it returned none.
                if(response2.IsSuccess)
                    response = TradingOperationResult.CreateSuccess(parameters.RequestId, response2.OrderIds?.FirstOrDefault());
                else
                    response = TradingOperationResult.CreateError(parameters.RequestId, response2.ErrorMessage);
            }

            return response;
        }
       

        #region 거래내역

		/// <summary>
		/// Splits the requested span into 7-day intervals and fetches each one in turn. A null
		/// chunk stops the loop and returns what has been gathered so far. With the default hook
		/// the result is therefore always empty.
		/// </summary>
		public virtual IList<MessageTrade> 낭(TradesHistoryRequestParameters parameters, float progressFrom, float progressTo)
		{
			var ranges = TradingPlatform.BusinessLayer.DateTimeIntervalExtensions.Split(
					new Interval<DateTime>(parameters.From, parameters.To),
					TimeSpan.FromDays(7),
					false)
				.ToList();

			var trades = new List<MessageTrade>();

			for(var i = 0; i < ranges.Count; i++)
			{
				var range = ranges[i];

				var chunk = 낿(parameters, range);
				if(chunk == null) return trades;

				trades.AddRange(chunk);

				// Integer division: with 3 chunks and a 0–100 span, the reports are 33, 66 and
				// 100.
				var percent = (i + 1) * 100 / ranges.Count;
				parameters.Progress?.Report(progressFrom + ((progressTo - progressFrom) * percent) / 100);
			}
			return trades;
		}

		public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
			=> 낭(parameters, 0f, 100f);

		/// <summary>
		/// Default chunk fetcher; returning null makes the loop above stop at its first interval.
		/// </summary>
		protected virtual IList<MessageTrade> 낿(TradesHistoryRequestParameters parameters, Interval<DateTime> range)
			=> null;
		#endregion

		#region 주문 기록

		/// <summary>
		/// Works the same way as the trade history loop: 7-day chunks, early return on a null
		/// chunk, and progress scaled into the range progressFrom to progressTo.
		/// </summary>
		public virtual IList<MessageOrderHistory> 낭(OrdersHistoryRequestParameters parameters, float progressFrom, float progressTo)
        {
            var history = new List<MessageOrderHistory>();

            var ranges = TradingPlatform.BusinessLayer.DateTimeIntervalExtensions.Split(
                                new Interval<DateTime>(parameters.From, parameters.To),
                                TimeSpan.FromDays(7),
                                false)
                        .ToList();

            for (int i = 0; i < ranges.Count; i++)
            {
                Interval<DateTime> range = ranges[i];

                var ihistory = 낿(parameters, range);
                // A null chunk ends the request, and the orders collected so far are returned.
                if (ihistory == null) return history;
                
                history.AddRange(ihistory);

                var percent = (i + 1) * 100 / ranges.Count;
                parameters.Progress?.Report(progressFrom + ((progressTo - progressFrom) * percent) / 100);
            }

            return history;
        }

        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
            => 낭(parameters, 0f, 100f);

        /// <summary>
        /// Default chunk fetcher; returning null yields an empty order history.
        /// </summary>
        protected virtual IList<MessageOrderHistory> 낿(OrdersHistoryRequestParameters parameters, Interval<DateTime> range)
            => null;
        #endregion

        /// <summary>
        /// Converts a public trade into a Last message. Price, size and side must be present.
        /// Non-crypto symbols also need ContractMultiplier, and quote volume is derived the same
        /// way as in tick history.
        /// </summary>
        private void 낿(ApiSymbol symbol, 납낷 trade)
        {
            var last
            = new Last(symbol.SymbolId
            , trade.Price.Value
            , trade.Size.Value
            , trade.Time
            )
            { AggressorFlag = 냬냻.낿(trade.Side.Value)
            , TradeId = trade.TradeId
            };

            if(symbol.SymbolType == SymbolType.Crypto) last.QuoteAssetVolume = trade.Price.Value * trade.Size.Value;

            else if(symbol.IsInverse) last.QuoteAssetVolume = trade.Size.Value * Math.Abs(symbol.ContractMultiplier.Value);

            else last.QuoteAssetVolume = trade.Size.Value * trade.Price.Value * Math.Abs(symbol.ContractMultiplier.Value);

            PushMessage(last);
        }

        /// <summary>
        /// Pushes the best bid and ask with their sizes, timed by the ticker's own time.
        /// </summary>
        private void 낿(ApiSymbol symbol, 냬낞 ticker)
            => PushMessage(new Quote(symbol.SymbolId, ticker.BestBid.Value, ticker.BestBidSize.Value, ticker.BestAsk.Value, ticker.BestAskSize.Value, ticker.Time));

        /// <summary>
        /// Converts 24-hour stats into a DayBar. ChangePerc is scaled by 100, so 0.025 becomes 2.5.
        /// High, low, change and change percent must all be present.
        /// </summary>
        private void 낿(ApiSymbol symbol, 냬냅 stats, bool updateLast)
        {
            var dayBar = new DayBar(
                symbol.SymbolId, 
                stats.Time
            )
            { High = stats.High24.Value
            , Low = stats.Low24.Value
            , Change = stats.ChangePrice.Value
            , ChangePercentage = stats.ChangePerc.Value * 100
            };
            // For inverse symbols the two volume fields swap roles, so VolumeVal becomes the base
            // volume and Volume becomes the quote volume.
            if(symbol.IsInverse)
            {
                if(stats.VolumeVal != null) dayBar.Volume = stats.VolumeVal.Value;
                if(stats.Volume != null) dayBar.QuoteAssetVolume = stats.Volume.Value;
            }
            else
            {
                if(stats.Volume != null) dayBar.Volume = stats.Volume.Value;
                if(stats.VolumeVal != null) dayBar.QuoteAssetVolume = stats.VolumeVal.Value;
            }
            // The last price is written only when the caller asks for it and the stats include
            // one.
            if(updateLast)
            {
                if(stats.LastPrice != null) dayBar.Last = stats.LastPrice.Value;
            }
            PushMessage(dayBar);
        }

        /// <summary>
        /// Every client error reaches the user as a refusal deal ticket.
        /// </summary>
        private void OnError(String text)
            => PushMessage(MessageDealTicket.CreateRefuseDealTicket(text));

        /// <summary>
        /// Sends a single order book level change. Its side comes from the level itself, while the
        /// snapshot method below sets each side explicitly.
        /// </summary>
        private void 낿(ApiSymbol symbol, OrderBookLevel level)
            => PushMessage(CreateLevel2Quote(symbol, level, 냬냻.낿(level.Side)));

        private void 낿(ApiSymbol symbol, IEnumerable<OrderBookLevel> asks, IEnumerable<OrderBookLevel> bids)
        {
            // The snapshot is stamped with the platform's current UTC time rather than any
            // exchange time.
            var quote = new DOMQuote(symbol.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                Asks = asks.Select(level => CreateLevel2Quote(symbol, level, QuotePriceType.Ask)).ToList(),
                Bids = bids.Select(level => CreateLevel2Quote(symbol, level, QuotePriceType.Bid)).ToList()
            };
            
            PushMessage(quote);
        }

        /// <summary>
        /// Applies one 납냚 order event to 넇냬 and pushes the matching messages. Where set, the open
        /// order is pushed before its history entry. In the full-fill and cancel branches a close
        /// message comes first.
        /// </summary>
        protected void 낿(납냚 order)
        {
            MessageOpenOrder openOrder = null;
            MessageOrderHistory history = null;

            switch(order.Type)
            {
                case 냬냰.냃냀:

                    // The 낰 hook can supply an existing message; the default returns null, so the
                    // order is built from the event.
                    openOrder = this.낰(order.OrderId);
                    if(openOrder == null) openOrder = this.낒(order);

                    넇냬[order.OrderId] = openOrder;

                    history = new MessageOrderHistory(openOrder);
                    break;

                case 냬냰.냃냮:
                    // Events for orders that are not tracked are ignored.
                    if(!넇냬.TryGetValue(order.OrderId, out var existing)) return;

                    // Pushes the reduced part as a cancelled history entry. For example, with a
                    // total of 10 and 4 remaining, history shows 6 cancelled and the tracked order
                    // keeps a total of 4. Neither the order nor the extra history is pushed again
                    // at the end.
                    var orderHistory = new MessageOrderHistory(existing) { Status = OrderStatus.Cancelled };
                    orderHistory.TotalQuantity -= order.RemainSize!.Value;
                    orderHistory.LastUpdateTime = order.Time;
                    PushMessage(orderHistory);

                    existing.TotalQuantity = order.RemainSize!.Value;

                    넇냬[order.OrderId] = existing;
                    break;

                case 냬냰.냃냞:
                    // Each match event first pushes its own trade, built from the match price and
                    // size.
                    PushMessage(낭(order));

                    if(order.IsPartialFilled)
                    {
                        if(넇냬.TryGetValue(order.OrderId, out var partial))
                        {
                            openOrder = partial;
                            // Only an already tracked order takes the cumulative filled size here.
                            // An order built fresh from the event takes FilledSize through 낒.
                            openOrder.FilledQuantity = order.FilledSize!.Value;
                        }
                        else
                            openOrder = this.낒(order);

                        openOrder.Status = OrderStatus.PartiallyFilled;
                        openOrder.LastUpdateTime = order.Time;

                        history = new MessageOrderHistory(openOrder);

                        넇냬[order.OrderId] = openOrder;
                    }
                    else
                    {
                        if(!넇냬.TryGetValue(order.OrderId, out var filled))
                            filled = this.낒(order);

                        filled.Status = OrderStatus.Filled;
                        // A full fill sets the filled quantity to the total, not to the event's
                        // size, and then the order leaves tracking.
                        filled.FilledQuantity = filled.TotalQuantity;
                        filled.LastUpdateTime = order.Time;

                        history = new MessageOrderHistory(filled);

                        넇냬.Remove(order.OrderId);

                        PushMessage(new MessageCloseOrder() { OrderId = order.OrderId });
                    }
                    break;
                case 냬냰.냃넄:
                    // A cancel for an untracked order still builds a message, so a history entry
                    // and a close message are always pushed.
                    if(!넇냬.TryGetValue(order.OrderId, out var cancelled))
                        cancelled = this.낒(order);

                    cancelled.Status = OrderStatus.Cancelled;
                    cancelled.LastUpdateTime = order.Time;
                    
                    history = new MessageOrderHistory(cancelled);

                    넇냬.Remove(order.OrderId);
                    
                    PushMessage(new MessageCloseOrder() { OrderId = order.OrderId });
                    break;
                default:
                    break;
            }

            if (openOrder != null)
                PushMessage(openOrder);
            if (history != null)
                PushMessage(history);
        }

        /// <summary>
        /// Applies one StopOrderInfo event to 넇납, with the same push order as the regular order
        /// handler.
        /// </summary>
        protected void 낿(StopOrderInfo order)
        {
            MessageOpenOrder openOrder = null;
            MessageOrderHistory history = null;

            switch(order.Type)
            {
                case 냬넆.냃냆:

                    // The 낣 hook is asked only for ids not already tracked. A tracked id therefore
                    // gets a fresh message built from the event, which replaces the stored one.
                    if(!넇납.ContainsKey(order.OrderId)) openOrder = this.낣(order.OrderId);
                    if(openOrder == null) openOrder = this.낒(order);

                    openOrder.OriginalStatus = order.Type.GetEnumMember();
                    
                    넇납[order.OrderId] = openOrder;

                    history = new MessageOrderHistory(openOrder);
                    break;

                case 냬넆.냃날:
                case 냬넆.냃냄:

                    // Only this event type marks the order cancelled and records history. The
                    // other type removes the order and sends a close message with no history.
                    if(order.Type == 냬넆.냃냄)
                    {
                        if(!넇납.TryGetValue(order.OrderId, out var cancelled))
                            cancelled = this.낒(order);

                        cancelled.Status = OrderStatus.Cancelled;
                        cancelled.OriginalStatus = order.Type.GetEnumMember();

                        history = new MessageOrderHistory(cancelled);
                    }

                    넇납.Remove(order.OrderId);

                    PushMessage(new MessageCloseOrder() { OrderId = order.OrderId });

                    break;

                default:
                    break;
            }

            if (openOrder != null)
                PushMessage(openOrder);
            if (history != null)
                PushMessage(history);
        }

        /// <summary>
        /// Builds an open order from an order event. Price falls back to the match price and then
        /// to 0, and time in force is always GTC. The event's Remark is used as the comment when
        /// present; otherwise the comment is looked up by ClientOid.
        /// </summary>
        protected virtual MessageOpenOrder 낒(납냚 order)
        {
            var result = new MessageOpenOrder(order.Symbol)
            {
                OrderId = order.OrderId,
                OrderTypeId = 냬냻.낿(order),
                Side = 냬냻.낒(order.Side),
                Price = order.Price ?? order.MatchPrice.GetValueOrDefault(),
                FilledQuantity = order.FilledSize.GetValueOrDefault(),
                TimeInForce = TimeInForce.GTC,
                TotalQuantity = order.Size.GetValueOrDefault(),
                OriginalStatus = order.Type.GetEnumMember(),
                Status = OrderStatus.Opened,
                LastUpdateTime = order.Time,
                AccountId = 냯(order.OrderId),
            };

            if (order.Remark != null)
                result.Comment = order.Remark;
            else if (order.ClientOid != null && TryGetComment(order.ClientOid, out var s))
                result.Comment = s;

            return result;
        }

        /// <summary>
        /// Builds a trade from a match event. MatchPrice and MatchSize must be present, and the
        /// comment follows the same Remark-then-ClientOid rule.
        /// </summary>
        protected virtual MessageTrade 낭(납냚 order)
        {
            var result = new MessageTrade()
            {
                Price = order.MatchPrice!.Value,
                Quantity = order.MatchSize!.Value,
                AccountId = 냯(order.OrderId),
                OrderId = order.OrderId,
                Side = 냬냻.낒(order.Side),
                OrderTypeId = 냬냻.낿(order),
                TradeId = order.TradeId,
                SymbolId = order.Symbol,
                DateTime = order.Time,
            };

            if (order.Remark != null)
                result.Comment = order.Remark;
            else if (order.ClientOid != null && TryGetComment(order.ClientOid, out var s))
                result.Comment = s;

            return result;
        }

        /// <summary>
        /// Builds a trade from a fill record. Order type and side must be present, and a fee is
        /// attached only when the fill reports one.
        /// </summary>
        protected virtual MessageTrade 낿(Fill fill)
        {
            var result = new MessageTrade()
            {
                AccountId = 냯(fill.OrderId),
                OrderTypeId = 냬냻.낿(fill.OrderType.Value),
                Price = fill.Price.GetValueOrDefault(),
                OrderId = fill.OrderId,
                TradeId = fill.TradeId,
                Quantity = fill.Size.GetValueOrDefault(),
                Side = 냬냻.낒(fill.Side.Value),
                SymbolId = fill.Symbol,
                DateTime = fill.CreatedAt
            };

            if (fill.Fee.HasValue)
                result.Fee = new PnLItem { Value = fill.Fee.GetValueOrDefault(), AssetID = fill.FeeCurrency };

            return result;
        }

        /// <summary>
        /// Unlike the regular order builder, this sets a trigger price but no update time and no
        /// comment.
        /// </summary>
        protected virtual MessageOpenOrder 낒(StopOrderInfo order)
        {
            return new MessageOpenOrder(order.Symbol)
            {
                OrderId = order.OrderId,
                OrderTypeId = 냬냻.낿(order),
                Side = 냬냻.낒(order.Side),
                Price = order.Price.GetValueOrDefault(),
                TotalQuantity = order.Size.GetValueOrDefault(),
                TimeInForce = TimeInForce.GTC,
                TriggerPrice = order.StopPrice.GetValueOrDefault(),
                OriginalStatus = order.Type.GetEnumMember(),
                Status = OrderStatus.Opened,
                AccountId = 냯(order.OrderId)
            };
        }
		/// <summary>
		/// Returns null unless a derived class supplies a balance calculator.
		/// </summary>
		public virtual IBalanceCalculator 낒(Symbol symbol, Account account)
		{
			return null;
		}

		#region 공통

		/// <summary>
		/// The quote id joins the price text with a suffix chosen by side, so an ask and a bid at
		/// the same price get different ids. A size of 0 marks the level as closed.
		/// </summary>
		private Level2Quote CreateLevel2Quote(ApiSymbol symbol, OrderBookLevel level
		, QuotePriceType priceType
		)
            => new Level2Quote(priceType, symbol.SymbolId, $"{level.Price}{(priceType == QuotePriceType.Ask ? "5" : "3")}", level.Price.Value, level.Size.Value, Core.Instance.TimeUtils.DateTimeUtcNow) { Closed = level.Size == 0 };

        /// <summary>
        /// Fills a message from an order reply. Quantity, trigger price and price are taken from
        /// the reply only when the message holds NaN or a default value, so values already set are
        /// kept. The additional info list is rebuilt on every call.
        /// </summary>
        protected void 낿(MessageOpenOrder message, OrderReplyBase order)
        {
            message.OrderId = order.OrderId;
            message.TimeInForce = order.TimeInForce.HasValue ? 냬냻.낿(order.TimeInForce.GetValueOrDefault()) : TimeInForce.GTC;
            message.Comment = order.Remark;
            message.OrderTypeId = 냬냻.낿(order);
            message.Side = 냬냻.낒(order.Side);
            message.LastUpdateTime = order.CreatedAt;
            message.AdditionalInfoItems = new List<AdditionalInfoItem>();

            if (message.TotalQuantity.IsNanOrDefault())
                message.TotalQuantity = order.Size.GetValueOrDefault();
            if (message.TriggerPrice.IsNanOrDefault())
                message.TriggerPrice = order.StopPrice.GetValueOrDefault();
            if (message.Price.IsNanOrDefault())
                message.Price = order.Price.GetValueOrDefault();

            // A reply marked cancelled counts as cancelled even if it is also marked filled.
            if(order.IsCancelled)
                message.Status = OrderStatus.Cancelled;
            else if(order.IsFilled)
            {
                message.Status = OrderStatus.Filled;
                message.FilledQuantity = message.TotalQuantity;
            }
            else
                message.Status = OrderStatus.Opened;

            if(order.IsPostOnly)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = INFO_IS_POST_ONLY_FLAG,
                    NameKey = loc.key(og.IsPostOnly),
                    Value = order.IsPostOnly,
                });

            if(order.IsHidden)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = INFO_IS_HIDDEN_FLAG,
                    NameKey = loc.key(INFO_IS_HIDDEN_FLAG),
                    Value = order.IsHidden,
                });

            // The visible size is recorded only for iceberg orders that report one.
            if (order.IsIceberg && order.VisibleSize.HasValue)
                message.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = INFO_VISIBLE_SIZE,
                    DataType = ComparingType.Double,
                    NameKey = loc.key(og.VisibleQuantity),
                    Value = order.VisibleSize.Value,
                });
        }

        /// <summary>
        /// Copies the stored order's post-only, hidden and visible-size flags into a new placement.
        /// Any existing settings with those names are removed first, and each flag is then re-added
        /// only if the stored message has it. ToDictionary throws if two info items share an id.
        /// </summary>
        protected virtual void 낿(PlaceOrderRequestParameters parameters, MessageOpenOrder supportingMessage)
        {
            var feeSetting = parameters.AdditionalParameters.ToList();

            var settingsDictionary = supportingMessage.AdditionalInfoItems.ToDictionary(i => i.Id);
            feeSetting.RemoveAll(s => s.Name == INFO_IS_POST_ONLY_FLAG || s.Name == INFO_IS_HIDDEN_FLAG || s.Name == INFO_VISIBLE_SIZE);

            if (settingsDictionary.ContainsKey(INFO_IS_POST_ONLY_FLAG))
                냬낱.낿(feeSetting, true, 0);
            if (settingsDictionary.ContainsKey(INFO_IS_HIDDEN_FLAG))
                냬낱.낿(feeSetting, true, 0d, 0);
            if (settingsDictionary.TryGetValue(INFO_VISIBLE_SIZE, out var item))
                냬낱.낿(feeSetting, true, (double)item.Value, 0);

            parameters.AdditionalParameters = feeSetting;
        }

        /// <summary>
        /// Default lookup hooks return null, so the event handlers build orders from the event
        /// data.
        /// </summary>
        protected virtual MessageOpenOrder 낰(string orderId) => null;
        protected virtual MessageOpenOrder 낣(string orderId) => null;

        private bool TryGetComment(string clientOid, out string comment)
            => 넇낷.TryGetValue(clientOid, out comment);

        /// <summary>
        /// By default every built message has a null AccountId.
        /// </summary>
        protected virtual String 냯(String orderId) => null;

        #endregion
    }
}
