namespace KuCoinVendor.Hub
{
    using System;
    using System.Linq;
    using System.Threading;
    using global::KuCoinVendor.Api;
    using global::KuCoinVendor.Api.Models;
    using ConnectionInfo = global::KuCoinVendor.Api.Models.ConnectionInfo;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using ChangeType = global::KuCoinVendor.Internal.OrderEventType;
    using KuCoinOrderSide = global::KuCoinVendor.Internal.SideCode;
    using KuCoinOrderType = global::KuCoinVendor.Internal.OrderKind;

    /// <summary>
    /// The private spot order feed: a signed bullet-private token opens the account's own WebSocket connection, the
    /// spot order topic (Common/IVendorAPI.cs Endpoints.TradeOrders) is subscribed as a private channel, and each
    /// "orderChange" message (the part's FilledOrder) becomes the core's messages: open/update → MessageOpenOrder,
    /// match → MessageTrade and the order's filled quantity, filled/canceled → the order's last state (the core takes
    /// it off the book). So a fill or a cancel done at the exchange reaches the core.
    /// </summary>
    internal partial class PrivateApiClientAdapter
    {
        /// <summary>The part's Common/IVendorAPI.cs Endpoints.TradeOrders (that file is left out of the build).</summary>
        internal const string SpotTradeOrdersTopic = "/spotMarket/tradeOrders";

        /// <summary>The part's Common/IVendorAPI.cs Endpoints.Balance: changes of the account's balances.</summary>
        internal const string SpotBalanceTopic = "/account/balance";

        private KuCoinStream privateStream;

        /// <summary>Orders the feed saw filled or cancelled (a market order's may come before the placing answer).</summary>
        private readonly System.Collections.Concurrent.ConcurrentDictionary<string, byte> finishedOrders = new();

        private string ConnectPrivateFeed(CancellationToken token)
        {
            var info = this.privateRest.Post<ConnectionInfo>("/api/v1/bullet-private", null, token, out var error);
            if (!string.IsNullOrEmpty(error))
                return error;
            try
            {
                this.privateStream = new KuCoinStream(this.OnPrivateMessage);
                this.privateStream.Connect(info, token);
                this.privateStream.Subscribe(SpotTradeOrdersTopic, true);
                this.privateStream.Subscribe(SpotBalanceTopic, true);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }

            return null;
        }

        public override void Disconnect()
        {
            this.privateStream?.Dispose();
            this.privateStream = null;
            this.futuresStream?.Dispose();
            this.futuresStream = null;
            base.Disconnect();
        }

        private void OnPrivateMessage(JObject message)
        {
            if ((string)message["topic"] == SpotBalanceTopic && message["data"] is JObject balance)
            {
                this.OnBalance(balance);
                return;
            }

            if ((string)message["topic"] is not (SpotTradeOrdersTopic or PrivateTopics.TradeOrders) || (string)message["subject"] != EventSubjects.OrderChange)
            {
                this.OnFuturesMessage(message);
                return;
            }

            var change = message["data"]?.ToObject<FilledOrder>();
            if (change?.OrderId == null)
                return;

            var time = change.Time == default ? DateTime.UtcNow : change.Time;
            var order = this.openOrders.TryGetValue(change.OrderId, out var known) ? new MessageOpenOrder(known) : new MessageOpenOrder(change.Symbol)
            {
                OrderId = change.OrderId,
                AccountId = this.AccountId,
                Side = change.Side == KuCoinOrderSide.Sell ? Side.Sell : Side.Buy,
                OrderTypeId = change.OrderType == KuCoinOrderType.Market ? OrderType.Market : OrderType.Limit,
                Price = change.Price ?? double.NaN,
                TotalQuantity = change.Size ?? 0,
                TimeInForce = TimeInForce.GTC,
                Status = OrderStatus.Opened
            };
            if (change.Size.HasValue)
                order.TotalQuantity = change.Size.Value;
            if (change.FilledSize.HasValue)
                order.FilledQuantity = change.FilledSize.Value;
            order.LastUpdateTime = time;

            if (change.Type == ChangeType.Match)
            {
                this.PushMessage(new MessageTrade
                {
                    TradeId = change.TradeId,
                    OrderId = change.OrderId,
                    AccountId = this.AccountId,
                    SymbolId = order.SymbolId,
                    Side = order.Side,
                    OrderTypeId = order.OrderTypeId,
                    Price = change.MatchPrice ?? double.NaN,
                    Quantity = change.MatchSize ?? 0,
                    DateTime = time
                });
            }

            switch (change.Type)
            {
                case ChangeType.Filled:
                case ChangeType.Canceled:
                    order.Status = change.Type == ChangeType.Filled ? OrderStatus.Filled : OrderStatus.Cancelled;
                    this.finishedOrders[change.OrderId] = 0;
                    this.openOrders.TryRemove(change.OrderId, out _);
                    break;
                default:
                    order.Status = order.FilledQuantity > 0 ? OrderStatus.PartiallyFilled : OrderStatus.Opened;
                    this.openOrders[change.OrderId] = order;
                    break;
            }

            this.PushMessage(order);
        }

        /// <summary>
        /// A balance change names its currency, the new total/available/hold and the event (its first part is the
        /// account type: trade, main, margin); the account row is replaced and the asset's balance pushed again.
        /// </summary>
        private void OnBalance(JObject data)
        {
            var currency = (string)data["currency"];
            var kind = ((string)data["relationEvent"])?.Split('.')[0];
            if (currency == null || !Enum.TryParse<global::KuCoinVendor.Internal.AccountKind>(kind, true, out var type))
                return;
            var row = new global::KuCoinVendor.API.SpotExchange.Models.Account
            {
                Currency = currency, Type = type, Balance = (double)data["total"], Available = (double)data["available"], Holds = (double)data["hold"]
            };
            this.accounts = this.accounts.Where(a => a.Currency != currency || a.Type != type).Append(row).ToArray();
            foreach (var balances in this.GetCryptoAssetBalances(CancellationToken.None))
                if (balances.AssetId == currency)
                    this.PushMessage(balances);
        }
    }
}
