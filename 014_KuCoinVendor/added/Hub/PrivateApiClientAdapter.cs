namespace KuCoinVendor.Hub
{
    using System;
    using SpotOrder = global::KuCoinVendor.Spot.SpotOrder;
    using MarketKind = global::KuCoinVendor.Internal.MarketKind;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Threading;
    using global::KuCoinVendor.API.SpotExchange.Models;
    using Account = global::KuCoinVendor.API.SpotExchange.Models.Account;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    /// <summary>
    /// The vendor the wrapper creates for a private (Derivatives radio: keyed) connection. It runs the public spot
    /// market data of PublicApiClientAdapter on the credentials' environment and adds the signed spot account:
    /// the wallet account, balances of the trade accounts (/api/v1/accounts), open orders, placing limit and
    /// market orders (POST /api/v1/orders) and cancelling them (DELETE /api/v1/orders/{id}). With the futures switch
    /// on it also shows the futures market data and trades contracts (PrivateApiClientAdapter.Futures.cs); the
    /// private feeds (PrivateApiClientAdapter.OrderFeed.cs) bring fills and exchange-side cancels.
    /// </summary>
    internal partial class PrivateApiClientAdapter : PublicApiClientAdapter
    {
        private readonly KuCoinPrivateSpotClientSettings spot;
        private readonly KuCoinRestClient privateRest;
        private readonly ConcurrentDictionary<string, MessageOpenOrder> openOrders = new();
        private Account[] accounts = [];

        public PrivateApiClientAdapter(params IClientSettings[] settings)
            : base(settings.Select(s => s.Market == MarketKind.Spot
                ? new APIClientPublicRESTSettings(new PublicApiMarket.MarketSpot(s.Environment))
                : (IClientSettings)new KuCoinPublicDerivativeClientSettings(new PublicApiMarket.MarketDerivative(s.Environment))).ToArray())
        {
            this.spot = settings.OfType<KuCoinPrivateSpotClientSettings>().FirstOrDefault();
            if (this.spot != null)
                this.privateRest = new KuCoinRestClient(this.spot.Environment, this.spot.Credentials);
            this.InitFutures(settings);
        }

        private KuCoinAsset Asset => this.spot?.Asset ?? this.derivative?.Asset;

        private string AccountId => this.Asset.Id;

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            if (this.privateRest == null)
                return this.ConnectFutures(base.Connect(connectRequestParameters), connectRequestParameters.CancellationToken);

            var token = connectRequestParameters.CancellationToken;
            var loaded = this.privateRest.Get<Account[]>("/api/v1/accounts", token, out var error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            this.accounts = loaded ?? [];

            var result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Connected)
                return result;

            var page = this.privateRest.Get<납.Page<SpotOrder>>("/api/v1/orders?status=active", token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            foreach (var order in page?.Items ?? [])
                this.openOrders[order.OrderId] = this.CreateOpenOrder(order);

            error = this.ConnectPrivateFeed(token);
            return string.IsNullOrEmpty(error) ? this.ConnectFutures(result, token) : ConnectionResult.CreateFail(error);
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
            => this.Asset == null ? new List<MessageAccount>() : new List<MessageAccount> { new MessageCryptoAccount { AccountId = this.AccountId, AccountName = this.Asset.Name, AssetId = this.AccountId } };

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
            => this.accounts.Where(a => a.Type == AccountType.Trade || (this.spot.Margin && a.Type == AccountType.Margin))
                .GroupBy(a => a.Currency)
                .Select(g => new MessageCryptoAssetBalances
                {
                    AccountId = this.AccountId,
                    AssetId = g.Key,
                    TotalBalance = g.Sum(a => a.Balance),
                    AvailableBalance = g.Sum(a => a.Available),
                    ReservedBalance = g.Sum(a => a.Holds),
                    Equity = g.Sum(a => a.Balance)
                }).Concat(this.futuresBalances.Values.Select(this.CreateBalances)).ToList();

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
            => new List<OrderType> { new LimitOrderType(TimeInForce.GTC), new MarketOrderType(TimeInForce.GTC) };

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this.openOrders.Values.ToList();

        /// <summary>A working order of /api/v1/orders (spot or futures), the part's SpotOrder (createdAt in milliseconds).</summary>
        private MessageOpenOrder CreateOpenOrder(SpotOrder order) => new(order.Symbol)
        {
            OrderId = order.OrderId,
            AccountId = this.AccountId,
            Side = order.Side == KuCoinOrderSide.Sell ? Side.Sell : Side.Buy,
            OrderTypeId = order.OrderType == KuCoinOrderType.Market ? OrderType.Market : OrderType.Limit,
            Price = order.Price.GetValueOrDefault(),
            TotalQuantity = order.Size.GetValueOrDefault(),
            FilledQuantity = order.DealSize.GetValueOrDefault(),
            TimeInForce = TimeInForce.GTC,
            Status = order.DealSize > 0 ? OrderStatus.PartiallyFilled : OrderStatus.Opened,
            LastUpdateTime = order.CreatedAt
        };

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            if (this.Contracts.ContainsKey(parameters.SymbolId))
                return this.PlaceFuturesOrder(parameters);
            if (this.privateRest == null)
                return TradingOperationResult.CreateError(parameters.RequestId, Strings.WrongTradingDataTypeCombination);
            bool market = parameters.OrderTypeId == OrderType.Market;
            var body = new Dictionary<string, string>
            {
                ["clientOid"] = Guid.NewGuid().ToString("N"),
                ["side"] = parameters.Side == Side.Sell ? "sell" : "buy",
                ["symbol"] = parameters.SymbolId,
                ["type"] = market ? "market" : "limit",
                ["size"] = parameters.Quantity.ToString(CultureInfo.InvariantCulture)
            };
            if (!market)
                body["price"] = parameters.Price.ToString(CultureInfo.InvariantCulture);

            var placed = this.privateRest.Post<납.PlaceOrderResponse>("/api/v1/orders", body, parameters.CancellationToken, out var error);
            return this.Placed(parameters, placed, error, body["side"], body["type"], market, parameters.Quantity);
        }

        /// <summary>The exchange's answer to a placing: an error, or the order kept (and pushed) as working unless the
        /// feed has already finished it.</summary>
        private TradingOperationResult Placed(PlaceOrderRequestParameters parameters, 납.PlaceOrderResponse placed, string error, string side, string type, bool market, double size)
        {
            if (!string.IsNullOrEmpty(error))
                return TradingOperationResult.CreateError(parameters.RequestId, error);

            if (this.finishedOrders.ContainsKey(placed.OrderId))
                return TradingOperationResult.CreateSuccess(parameters.RequestId, placed.OrderId);
            // The feed's "open" may have come first; it is not overwritten.
            var open = this.openOrders.GetOrAdd(placed.OrderId, _ => this.CreateOpenOrder(new SpotOrder
            {
                냾냟 = placed.OrderId,
                Symbol = parameters.SymbolId,
                Side = side == "sell" ? KuCoinOrderSide.Sell : KuCoinOrderSide.Buy,
                냾넑 = type == "market" ? KuCoinOrderType.Market : KuCoinOrderType.Limit,
                Price = market ? double.NaN : parameters.Price,
                Size = size,
                냾낻 = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
            }));
            this.PushMessage(open);
            return TradingOperationResult.CreateSuccess(parameters.RequestId, placed.OrderId);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            if (this.openOrders.TryGetValue(parameters.OrderId, out var known) && this.Contracts.ContainsKey(known.SymbolId))
                return this.CancelFuturesOrder(parameters);
            if (this.privateRest == null)
                return TradingOperationResult.CreateError(parameters.RequestId, Strings.WrongTradingDataTypeCombination);
            var cancelled = this.privateRest.Delete<납.CancelOrderResponse>("/api/v1/orders/" + parameters.OrderId, parameters.CancellationToken, out var error);
            if (!string.IsNullOrEmpty(error))
                return TradingOperationResult.CreateError(parameters.RequestId, error);

            foreach (var id in cancelled?.OrderIds ?? [])
            {
                this.openOrders.TryRemove(id, out _);
                this.PushMessage(new MessageCloseOrder { OrderId = id });
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
        }
    }
}
