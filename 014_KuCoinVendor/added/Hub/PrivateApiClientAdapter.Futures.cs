namespace KuCoinVendor.Hub
{
    using System;
    using SpotOrder = global::KuCoinVendor.Spot.SpotOrder;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Threading;
    using global::KuCoinVendor.Api;
    using global::KuCoinVendor.API.DerivativeExchange;
    using ConnectionInfo = global::KuCoinVendor.Api.Models.ConnectionInfo;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;
    using PositionData = global::냬.PositionData;
    using PositionChangeEvent = global::납.PositionChangeEvent;

    /// <summary>
    /// Futures trading of a keyed connection with the futures switch on (KuCoinDerivativeClientSettings): signed
    /// requests to the futures environment place (POST /api/v1/orders, size in contracts, leverage) and cancel
    /// (DELETE /api/v1/orders/{id}) orders and list the working orders and the positions (the part's PositionData);
    /// the futures private feed (its own bullet-private token) carries the order changes of PrivateTopics.TradeOrders
    /// (handled as the spot ones), the position changes of PrivateTopics.Position (PositionChangeEvent): one with
    /// a quantity replaces the position, one without (a mark-price change) updates its PnL figures, and the wallet
    /// changes of PrivateTopics.Wallet (WSWallet) to the futures balances: one DerivativeBalance per margin currency of
    /// the contracts (the quote, the base of an inverse one) from /api/v1/account-overview, on the wallet account under
    /// its own asset (currency + the wallet topic), apart from the spot balance of the same currency.
    /// </summary>
    internal partial class PrivateApiClientAdapter
    {
        private KuCoinDerivativeClientSettings derivative;
        private KuCoinRestClient futuresRest;
        private KuCoinStream futuresStream;
        private readonly ConcurrentDictionary<string, PositionData> positions = new();
        private readonly ConcurrentDictionary<string, DerivativeBalance> futuresBalances = new();

        private void InitFutures(IClientSettings[] settings)
        {
            this.derivative = settings.OfType<KuCoinDerivativeClientSettings>().FirstOrDefault();
            if (this.derivative != null)
                this.futuresRest = new KuCoinRestClient(this.derivative.Environment, this.derivative.Credentials);
        }

        private ConnectionResult ConnectFutures(ConnectionResult result, CancellationToken token)
        {
            if (this.futuresRest == null || result.State != ConnectionState.Connected)
                return result;

            var loaded = this.futuresRest.Get<PositionData[]>("/api/v1/positions", token, out var error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            foreach (var p in (loaded ?? []).Where(p => p.IsOpen))
                this.positions[p.PositionId] = p;

            var page = this.futuresRest.Get<납.Page<SpotOrder>>("/api/v1/orders?status=active", token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            foreach (var order in page?.Items ?? [])
                this.openOrders[order.OrderId] = this.CreateOpenOrder(order);

            var crossRates = new CrossRateCache();
            foreach (var currency in this.Contracts.Values.Select(c => c.IsInverse ? c.BaseCurrency : c.QuoteCurrency).Distinct())
            {
                var overview = this.futuresRest.Get<WSWalletBalance>("/api/v1/account-overview?currency=" + currency, token, out error);
                if (!string.IsNullOrEmpty(error))
                    return ConnectionResult.CreateFail(error);
                (this.futuresBalances[currency] = new DerivativeBalance(currency + PrivateTopics.Wallet, currency, crossRates)).Update(overview);
            }

            var info = this.futuresRest.Post<ConnectionInfo>("/api/v1/bullet-private", null, token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            try
            {
                this.futuresStream = new KuCoinStream(this.OnPrivateMessage);
                this.futuresStream.Connect(info, token);
                this.futuresStream.Subscribe(PrivateTopics.TradeOrders, true);
                this.futuresStream.Subscribe(PrivateTopics.Wallet, true);
                // The position topic takes the contracts, comma-separated, after its colon.
                if (!this.Contracts.IsEmpty)
                    this.futuresStream.Subscribe(PrivateTopics.Position + ":" + string.Join(",", this.Contracts.Keys), true);
            }
            catch (Exception ex)
            {
                return ConnectionResult.CreateFail(ex.Message);
            }

            return result;
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
            => this.positions.Values.Select(this.CreatePosition).ToList();

        private MessageOpenPosition CreatePosition(PositionData p) => new(p.Symbol)
        {
            PositionId = p.PositionId,
            AccountId = this.AccountId,
            Side = p.Side == 냬.PositionSide.넊낮 ? Side.Buy : Side.Sell,
            Quantity = Math.Abs(p.CurrentQty ?? 0),
            OpenPrice = p.AvgEntryPrice ?? double.NaN,
            OpenTime = p.OpenTime,
            LiquidationPrice = p.LiquidationPrice ?? double.NaN
        };

        private MessageCryptoAssetBalances CreateBalances(DerivativeBalance b) => new()
        {
            AccountId = this.AccountId,
            AssetId = b.Id,
            TotalBalance = b.TotalBalance ?? 0,
            AvailableBalance = b.AvailableBalance ?? 0,
            ReservedBalance = (b.TotalBalance - b.AvailableBalance) ?? 0,
            Equity = b.AccountEquity ?? 0
        };

        public override IList<MessageAsset> GetAssets(CancellationToken token)
            => base.GetAssets(token).Concat(this.futuresBalances.Values.Select(b => new MessageAsset { Id = b.Id, Name = b.Currency, MinimumChange = 1e-8 })).ToList();

        private TradingOperationResult PlaceFuturesOrder(PlaceOrderRequestParameters parameters)
        {
            if (this.futuresRest == null)
                return TradingOperationResult.CreateError(parameters.RequestId, Strings.WrongTradingDataTypeCombination);
            bool market = parameters.OrderTypeId == OrderType.Market;
            var body = new Dictionary<string, object>
            {
                ["clientOid"] = Guid.NewGuid().ToString("N"),
                ["side"] = parameters.Side == Side.Sell ? "sell" : "buy",
                ["symbol"] = parameters.SymbolId,
                ["type"] = market ? "market" : "limit",
                ["leverage"] = "1",
                ["size"] = (long)Math.Round(parameters.Quantity)
            };
            if (!market)
                body["price"] = parameters.Price.ToString(CultureInfo.InvariantCulture);

            var placed = this.futuresRest.Post<납.PlaceOrderResponse>("/api/v1/orders", body, parameters.CancellationToken, out var error);
            return this.Placed(parameters, placed, error, (string)body["side"], (string)body["type"], market, (long)body["size"]);
        }

        private TradingOperationResult CancelFuturesOrder(CancelOrderRequestParameters parameters)
        {
            var cancelled = this.futuresRest.Delete<납.CancelOrderResponse>("/api/v1/orders/" + parameters.OrderId, parameters.CancellationToken, out var error);
            if (!string.IsNullOrEmpty(error))
                return TradingOperationResult.CreateError(parameters.RequestId, error);

            foreach (var id in cancelled?.OrderIds ?? [])
            {
                this.openOrders.TryRemove(id, out _);
                this.PushMessage(new MessageCloseOrder { OrderId = id });
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
        }

        private void OnFuturesMessage(JObject message)
        {
            var topic = (string)message["topic"];
            if (topic == PrivateTopics.Wallet)
            {
                var wallet = message["data"]?.ToObject<WSWallet>();
                if (wallet?.Currency == null || !this.futuresBalances.TryGetValue(wallet.Currency, out var balance))
                    return;
                if ((string)message["subject"] == EventSubjects.OrderMarginChange)
                    balance.Update((냬.IOrderMarginChange)wallet);
                else if ((string)message["subject"] == EventSubjects.AvailableBalanceChange)
                    balance.Update((냬.IAvailableBalanceChange)wallet);
                else
                    return;
                this.PushMessage(this.CreateBalances(balance));
                return;
            }

            if (topic == null || !topic.StartsWith(PrivateTopics.Position + ":") || (string)message["subject"] != EventSubjects.PositionChange)
                return;
            var change = message["data"]?.ToObject<PositionChangeEvent>();
            if (change == null)
                return;
            change.Symbol ??= topic[(PrivateTopics.Position.Length + 1)..];

            PositionData position;
            if (change.CurrentQty.HasValue)
            {
                // A change of the position itself (quantity, entry): the event is its new state.
                position = change;
            }
            else if (this.positions.TryGetValue(change.PositionId, out position))
            {
                // A mark-price change: only the PnL figures move.
                position.Update(change);
            }
            else
            {
                return;
            }

            if (position.IsOpen && position.CurrentQty is not (null or 0))
            {
                this.positions[position.PositionId] = position;
                this.PushMessage(this.CreatePosition(position));
            }
            else if (this.positions.TryRemove(position.PositionId, out _))
            {
                this.PushMessage(new MessageClosePosition { PositionId = position.PositionId });
            }
        }
    }
}
