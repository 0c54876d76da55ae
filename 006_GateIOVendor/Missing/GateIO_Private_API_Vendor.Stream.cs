namespace GateIOVendor
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using global::GateIOVendor.API;
    using global::GateIOVendor.API.Messages;
    using global::GateIOVendor.API.REST.Models;
    using global::GateIOVendor.API.Websocket;
    using global::GateIOVendor.API.Websocket.Models;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using static GateIO_Public_API_Client;

    /// <summary>
    /// The keyed vendor's account stream, positions, trade and order history. After Connect it subscribes, signed, the
    /// private channels the part's private client names (spot orders, user trades and balances on the spot stream;
    /// futures orders, user trades, positions and balances on each settle's stream, scoped to the user id) for the loaded
    /// pairs and contracts, and turns their pushes into the core's order, trade, position and balance messages: an order's
    /// fill or the exchange's cancel reaches the core as an updated open order, then a close with its order-history entry.
    /// </summary>
    internal partial class GateIO_Private_API_Vendor
    {
        private string futuresUserId;

        /// <summary>Futures channels are scoped to the user: the futures account's "user", else the pass phrase.</summary>
        private string UserId => this.futuresUserId ?? this.PrivateSettings.PassPhrase;

        private void SubscribeAccountChannels()
        {
            string key = this.PrivateSettings.ApiKey, secret = this.PrivateSettings.ApiSecretKey;
            if (this.streams.TryGetValue("spot", out var spot) && !this.SpotPairs.IsEmpty)
            {
                var pairs = this.SpotPairs.Keys.ToArray();
                spot.SubscribeSigned(GateIOWebsocketChannels.SpotOrders, key, secret, pairs);
                spot.SubscribeSigned(GateIOWebsocketChannels.SpotUserTrades, key, secret, pairs);
                spot.SubscribeSigned(GateIOWebsocketChannels.SpotBalances, key, secret);
            }

            foreach (var settle in this.Settles)
            {
                var names = this.Contracts.Values.Where(c => c.Settle == settle).Select(c => c.Contract.Name).ToArray();
                if (!this.streams.TryGetValue(settle, out var stream) || names.Length == 0 || string.IsNullOrEmpty(this.UserId))
                    continue;
                var payload = new[] { this.UserId }.Concat(names).ToArray();
                foreach (var channel in new[] { GateIOWebsocketChannels.FuturesOrders, GateIOWebsocketChannels.FuturesUserTrades, GateIOWebsocketChannels.FuturesPositions })
                    stream.SubscribeSigned(channel, key, secret, payload);
                // The balance channel gets the user id only.
                stream.SubscribeSigned(GateIOWebsocketChannels.FuturesBalances, key, secret, this.UserId);
            }
        }

        protected override void OnStreamMessage(string market, JObject message)
        {
            var items = message["result"] is JArray array ? array.OfType<JObject>() : Enumerable.Empty<JObject>();
            switch ((string)message["channel"])
            {
                case GateIOWebsocketChannels.SpotOrders:
                    foreach (var o in items.Select(i => i.ToObject<GateIOSpotOrderStreamPayloadData>()))
                        this.OnOrder(this.CreateSpotOrder(o), o.Event == GateIOSpotOrderWebSocketResponseEvent.finish, o.FinishAs.ToString());
                    break;
                case GateIOWebsocketChannels.FuturesOrders:
                    foreach (var o in items.Select(i => i.ToObject<GateIOFuturesOrder>()))
                        this.OnOrder(this.CreateFuturesOrder(o, market), o.Status == GateIOFuturesOrderStatus.finished, o.FinishAs.ToString());
                    break;
                case GateIOWebsocketChannels.SpotUserTrades:
                    foreach (var t in items)
                        this.PushMessage(this.CreateSpotTrade(t));
                    break;
                case GateIOWebsocketChannels.FuturesUserTrades:
                    foreach (var t in items.Select(i => i.ToObject<GateIOFuturesTrade>()))
                        this.PushMessage(this.CreateFuturesTrade(t, market));
                    break;
                case GateIOWebsocketChannels.FuturesPositions:
                    foreach (var p in items.Select(i => i.ToObject<GateIOFuturesPosition>()))
                    {
                        var position = this.CreatePosition(p, market);
                        this.PushMessage(position.Quantity == 0 ? new MessageClosePosition { PositionId = position.PositionId } : position);
                    }

                    break;
                case GateIOWebsocketChannels.SpotBalances:
                    // The spot push's fields (total, available, freeze) are the part's GateIOFuturesAssetChannelData.
                    foreach (var b in items.Select(i => i.ToObject<GateIOFuturesAssetChannelData>()))
                        this.OnBalance(this.SpotBalance(b.Asset, b.Available, b.Freeze));
                    break;
                case GateIOWebsocketChannels.FuturesBalances:
                    // The futures push's fields (balance, change, currency) are the part's GateIOSpotUserBalanceWS.
                    foreach (var b in items.Select(i => i.ToObject<GateIOSpotUserBalanceWS>()))
                    {
                        // The push holds the new balance only: the reserved part and the unrealised profit stay as last known.
                        string account = this.FuturesAccountId(market), asset = b.Asset;
                        MessageCryptoAssetBalances last;
                        lock (this.balances)
                            last = this.balances.FirstOrDefault(x => x.AccountId == account && x.AssetId == asset);
                        double total = b.Balance, reserved = last?.ReservedBalance ?? 0;
                        this.OnBalance(new MessageCryptoAssetBalances { AccountId = account, AssetId = asset, TotalBalance = total, AvailableBalance = total - reserved, ReservedBalance = reserved, Equity = total + (last == null ? 0 : last.Equity - last.TotalBalance) });
                    }

                    break;
                default:
                    base.OnStreamMessage(market, message);
                    break;
            }
        }

        /// <summary>
        /// A pushed order: while it rests it is (re)sent as open (filled quantity and status as the exchange has them);
        /// once finished it leaves the pending orders and its history entry says how it ended.
        /// </summary>
        private void OnOrder(MessageOpenOrder order, bool finished, string finishAs)
        {
            if (!finished)
            {
                this.openOrders[order.OrderId] = order;
                this.PushMessage(order);
                return;
            }

            this.openOrders.TryRemove(order.OrderId, out _);
            this.PushMessage(new MessageCloseOrder { OrderId = order.OrderId });
            this.PushMessage(History(order, finishAs));
        }

        private static MessageOrderHistory History(MessageOpenOrder order, string finishAs) => new(order) { Status = finishAs == "filled" ? OrderStatus.Filled : OrderStatus.Cancelled };

        private void OnBalance(MessageCryptoAssetBalances balance)
        {
            lock (this.balances)
            {
                this.balances.RemoveAll(b => b.AccountId == balance.AccountId && b.AssetId == balance.AssetId);
                this.balances.Add(balance);
            }

            this.PushMessage(balance);
        }

        private string OrderTypeOf(string orderId) => orderId != null && this.openOrders.TryGetValue(orderId, out var o) ? o.OrderTypeId : null;

        private MessageTrade CreateSpotTrade(JObject t) => this.CreateSpotTrade(t.ToObject<GateIOSpotPersonalTrade>());

        /// <summary>A spot fill, the part's GateIOSpotPersonalTrade (its time in milliseconds).</summary>
        private MessageTrade CreateSpotTrade(GateIOSpotPersonalTrade t) => new(t.SymbolName)
        {
            TradeId = t.Id,
            AccountId = this.AccountId,
            OrderId = t.OrderId,
            OrderTypeId = this.OrderTypeOf(t.OrderId),
            Side = t.Side == GateIOSide.sell ? Side.Sell : Side.Buy,
            Price = t.Price,
            Quantity = t.Amount,
            DateTime = DateTimeOffset.FromUnixTimeMilliseconds((long)D(t.CreateTimeMS)).UtcDateTime,
            Fee = new PnLItem { AssetID = t.FeeCurrency, Value = t.Fee ?? 0 }
        };

        /// <summary>A futures fill, the part's GateIOFuturesTrade: signed size in contracts (negative sells), fee in the settle
        /// currency, its time in seconds (create_time).</summary>
        private MessageTrade CreateFuturesTrade(GateIOFuturesTrade t, string settle)
        {
            string symbolId = ContractId(t.Contract, settle);
            return new MessageTrade(symbolId)
            {
                TradeId = t.Id,
                AccountId = this.FuturesAccountId(settle),
                OrderId = t.OrderId,
                PositionId = symbolId,
                OrderTypeId = this.OrderTypeOf(t.OrderId),
                Side = t.Amount < 0 ? Side.Sell : Side.Buy,
                Price = t.Price,
                Quantity = Math.Abs(t.Amount),
                DateTime = t.Time,
                Fee = new PnLItem { AssetID = settle.ToUpperInvariant(), Value = t.Fee ?? 0 }
            };
        }

        /// <summary>A contract's position (one per contract), the part's GateIOFuturesPosition: signed size in contracts,
        /// entry and liquidation price.</summary>
        private MessageOpenPosition CreatePosition(GateIOFuturesPosition p, string settle)
        {
            string symbolId = ContractId(p.Contract, settle);
            return new MessageOpenPosition(symbolId)
            {
                PositionId = symbolId,
                AccountId = this.FuturesAccountId(settle),
                Side = p.Side,
                Quantity = Math.Abs(p.Size),
                OpenPrice = p.EntryPrice,
                LiquidationPrice = p.LiqPrice,
                OpenTime = p.OpenTime
            };
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var result = new List<MessageOpenPosition>();
            foreach (var settle in this.Settles)
            {
                var rows = this.Client.Get($"/futures/{settle}/positions", null, token, out _);
                foreach (var p in (rows ?? new JArray()).OfType<JObject>().Select(p => p.ToObject<GateIOFuturesPosition>()).Where(p => p.Size != 0))
                    result.Add(this.CreatePosition(p, settle));
            }

            return result;
        }

        /// <summary>
        /// The account's fills between From and To: spot /spot/my_trades, futures /futures/{settle}/my_trades_timerange
        /// (from/to in seconds, 100 a page, newest first; a full page asks again up to its oldest fill). A futures fill's
        /// time is whole seconds, so fills of one second keep the exchange's order (rising ids).
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var token = parameters.CancellationToken;
            var trades = new Dictionary<string, MessageTrade>();
            if (this.Settings.Products.UseSpot)
                this.LoadPages("/spot/my_trades", null, parameters.From, parameters.To, token, this.CreateSpotTrade, t => t.SymbolId + "|" + t.TradeId, t => t.DateTime, trades);
            foreach (var settle in this.Settles)
                this.LoadPages($"/futures/{settle}/my_trades_timerange", null, parameters.From, parameters.To, token, t => this.CreateFuturesTrade(t.ToObject<GateIOFuturesTrade>(), settle), t => t.SymbolId + "|" + t.TradeId, t => t.DateTime, trades);
            return trades.Values.Where(t => parameters.SymbolIds == null || parameters.SymbolIds.Length == 0 || parameters.SymbolIds.Contains(t.SymbolId)).OrderBy(t => t.DateTime).ThenBy(t => t.TradeId.Length).ThenBy(t => t.TradeId, StringComparer.Ordinal).ToList();
        }

        /// <summary>
        /// The account's finished orders between From and To, each as it ended (filled or cancelled): spot
        /// /spot/orders?status=finished, futures /futures/{settle}/orders_timerange, paged as the trades are.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var token = parameters.CancellationToken;
            var orders = new Dictionary<string, MessageOrderHistory>();
            if (this.Settings.Products.UseSpot)
                this.LoadPages("/spot/orders", "status=finished&", parameters.From, parameters.To, token, o => History(this.CreateSpotOrder(o), (string)o["finish_as"]), h => h.OrderId, h => h.LastUpdateTime, orders);
            foreach (var settle in this.Settles)
                this.LoadPages($"/futures/{settle}/orders_timerange", null, parameters.From, parameters.To, token, o => { var f = o.ToObject<GateIOFuturesOrder>(); return History(this.CreateFuturesOrder(f, settle), f.FinishAs.ToString()); }, h => h.OrderId, h => h.LastUpdateTime, orders);
            return orders.Values.Where(h => parameters.SymbolIds == null || parameters.SymbolIds.Length == 0 || parameters.SymbolIds.Contains(h.SymbolId)).OrderBy(h => h.LastUpdateTime).ToList();
        }

        private void LoadPages<T>(string path, string query, DateTime fromTime, DateTime toTime, CancellationToken token, Func<JObject, T> create, Func<T, string> key, Func<T, DateTime> time, Dictionary<string, T> items)
        {
            const int limit = 100;
            long from = new DateTimeOffset(fromTime.ToUniversalTime()).ToUnixTimeSeconds();
            long to = new DateTimeOffset((toTime == default ? DateTime.UtcNow : toTime).ToUniversalTime()).ToUnixTimeSeconds();
            while (!token.IsCancellationRequested)
            {
                var page = (this.Client.Get(path, $"{query}from={from}&to={to}&limit={limit}", token, out _) ?? new JArray()).OfType<JObject>().Select(create).ToList();
                int added = page.Count(t => items.TryAdd(key(t), t));
                if (page.Count < limit || added == 0)
                    break;
                to = new DateTimeOffset(page.Min(time)).ToUnixTimeSeconds();
            }
        }
    }
}
