namespace GateIOVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Net.Http;
    using System.Threading;
    using global::GateIOVendor.API;
    using global::GateIOVendor.API.Messages;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using static GateIO_Public_API_Client;

    /// <summary>
    /// The vendor the wrapper creates for the keyed (Real) connection: the public market data of the chosen markets
    /// plus the signed account: spot balances (/spot/accounts) and futures balances (/futures/{settle}/accounts),
    /// open orders, placing limit and market orders (spot: POST /spot/orders; futures: POST /futures/{settle}/orders
    /// with a signed size), amending and cancelling them. The exchange keeps each settle's futures account apart from
    /// the spot account (both hold USDT), so each is a crypto account of its own.
    /// </summary>
    internal partial class GateIO_Private_API_Vendor : GateIO_Public_API_Vendor
    {
        protected readonly PrivateAPISettings PrivateSettings;
        private readonly ConcurrentDictionary<string, MessageOpenOrder> openOrders = new();
        private readonly List<MessageCryptoAssetBalances> balances = new();

        public GateIO_Private_API_Vendor(PrivateAPISettings settings)
            : base(new GateIO_Public_API_Client(settings.Settings, settings.ApiKey, settings.ApiSecretKey))
            => this.PrivateSettings = settings;

        internal string AccountId => ExchangeId + " " + this.PrivateSettings.ApiKey;

        private string FuturesAccountId(string settle) => this.AccountId + " " + settle;

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var result = base.Connect(connectRequestParameters);
            if (result.State != ConnectionState.Connected)
                return result;

            var token = connectRequestParameters.CancellationToken;
            if (!this.LoadBalances(token, out var error) || !this.LoadOpenOrders(token, out error))
            {
                // The public streams opened above are closed again.
                this.Disconnect();
                return ConnectionResult.CreateFail(error);
            }

            this.SubscribeAccountChannels();
            return result;
        }

        private IEnumerable<string> Settles => new[] { ("usdt", this.Settings.Products.UseUSDTFutures), ("btc", this.Settings.Products.UseBTCFutures) }.Where(s => s.Item2).Select(s => s.Item1);

        private bool LoadBalances(CancellationToken token, out string error)
        {
            error = null;
            var loaded = new List<MessageCryptoAssetBalances>();
            if (this.Settings.Products.UseSpot)
            {
                var spot = this.Client.Get("/spot/accounts", null, token, out error);
                if (error != null)
                    return false;
                foreach (var a in spot.ToObject<GateIOSpotBalance[]>())
                    loaded.Add(this.SpotBalance(a.Asset, a.AvailableAmount, a.LockedAmount));
            }

            foreach (var settle in this.Settles)
            {
                var f = this.Client.Get($"/futures/{settle}/accounts", null, token, out error) as JObject;
                if (error != null)
                    return false;
                if (f == null)
                    continue;
                var a = f.ToObject<GateIOTradingAccount>();
                if (a.UserId != 0)
                    this.futuresUserId ??= a.UserId.ToString(CultureInfo.InvariantCulture);
                double total = double.Parse(a.Total ?? "0", NumberStyles.Float, CultureInfo.InvariantCulture), available = a.AvailableBalance;
                loaded.Add(new MessageCryptoAssetBalances { AccountId = this.FuturesAccountId(settle), AssetId = a.GateIOAccountId ?? settle.ToUpperInvariant(), TotalBalance = total, AvailableBalance = available, ReservedBalance = total - available, Equity = total + a.UnrealisedPNL });
            }

            lock (this.balances)
            {
                this.balances.Clear();
                this.balances.AddRange(loaded);
            }

            return true;
        }

        private bool LoadOpenOrders(CancellationToken token, out string error)
        {
            error = null;
            if (this.Settings.Products.UseSpot)
            {
                var pages = this.Client.Get("/spot/open_orders", null, token, out error);
                if (error != null)
                    return false;
                foreach (var o in pages.SelectMany(p => p["orders"]).OfType<JObject>())
                    this.openOrders[(string)o["id"]] = this.CreateSpotOrder(o);
            }

            foreach (var settle in this.Settles)
            {
                var orders = this.Client.Get($"/futures/{settle}/orders", "status=open", token, out error);
                if (error != null)
                    return false;
                foreach (var o in orders.OfType<JObject>())
                    this.openOrders[(string)o["id"]] = this.CreateFuturesOrder(o, settle);
            }

            return true;
        }

        private MessageCryptoAssetBalances SpotBalance(string currency, double available, double locked)
            => new() { AccountId = this.AccountId, AssetId = currency, AvailableBalance = available, ReservedBalance = locked, TotalBalance = available + locked, Equity = available + locked };

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
            => (this.Settings.Products.UseSpot ? new[] { (this.AccountId, "USDT") } : new (string, string)[0]).Concat(this.Settles.Select(s => (this.FuturesAccountId(s), s.ToUpperInvariant())))
                .Select(a => (MessageAccount)new MessageCryptoAccount { AccountId = a.Item1, AccountName = a.Item1, AssetId = a.Item2 }).ToList();

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            lock (this.balances)
                return this.balances.ToList();
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
            => new List<OrderType> { new LimitOrderType(TimeInForce.GTC, TimeInForce.IOC), new MarketOrderType(TimeInForce.IOC) };

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this.openOrders.Values.ToList();

        /// <summary>The order entry's balance calculator: the part's own (the quoting currency's balance buying a pair, the
        /// product's selling; a contract's account balance in its quoting currency).</summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => new GateIOBalanceCalculator(this);

        private MessageOpenOrder CreateSpotOrder(JObject o) => this.CreateSpotOrder(o.ToObject<GateIOSpotOrderStreamPayloadData>());

        /// <summary>A spot order as the exchange answers or pushes it (the part's order payload).</summary>
        private MessageOpenOrder CreateSpotOrder(GateIOSpotOrderStreamPayloadData o)
        {
            double left = o.Left == null ? o.Amount : double.Parse(o.Left, NumberStyles.Float, CultureInfo.InvariantCulture);
            return new MessageOpenOrder(o.SymbolName)
            {
                OrderId = o.Id,
                AccountId = this.AccountId,
                Side = o.Side == GateIOSide.sell ? Side.Sell : Side.Buy,
                OrderTypeId = o.Type == "market" ? OrderType.Market : OrderType.Limit,
                Price = o.Price,
                TotalQuantity = o.Amount,
                FilledQuantity = o.Amount - left,
                TimeInForce = o.TimeInForce == GateIOOrderTimeInForce.ioc ? TimeInForce.IOC : TimeInForce.GTC,
                Status = left < o.Amount ? OrderStatus.PartiallyFilled : OrderStatus.Opened,
                LastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(o.UpdateTimeMS != 0 ? o.UpdateTimeMS : o.CreateTimeMS).UtcDateTime
            };
        }

        private MessageOpenOrder CreateFuturesOrder(JObject o, string settle) => this.CreateFuturesOrder(o.ToObject<GateIOFuturesOrder>(), settle);

        /// <summary>A contract's order as the exchange answers or pushes it (the part's GateIOFuturesOrder): signed size in
        /// contracts (negative sells), price 0 for a market order.</summary>
        private MessageOpenOrder CreateFuturesOrder(GateIOFuturesOrder o, string settle)
        {
            double size = o.Amount, left = o.Left, price = o.Price ?? 0;
            return new MessageOpenOrder(ContractId(o.Contract, settle))
            {
                OrderId = o.Id,
                AccountId = this.FuturesAccountId(settle),
                Side = size < 0 ? Side.Sell : Side.Buy,
                OrderTypeId = price == 0 ? OrderType.Market : OrderType.Limit,
                Price = price,
                TotalQuantity = Math.Abs(size),
                FilledQuantity = Math.Abs(size) - Math.Abs(left),
                TimeInForce = o.TIF == GateIOOrderTimeInForce.ioc ? TimeInForce.IOC : TimeInForce.GTC,
                Status = Math.Abs(left) < Math.Abs(size) ? OrderStatus.PartiallyFilled : OrderStatus.Opened,
                LastUpdateTime = o.CreateTime
            };
        }

        private static string Text(double value) => value.ToString(CultureInfo.InvariantCulture);

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            bool market = parameters.OrderTypeId == OrderType.Market;
            if (!market && parameters.OrderTypeId != OrderType.Limit)
                return TradingOperationResult.CreateError(parameters.RequestId, "Order type not allowed: " + parameters.OrderTypeId);
            string tif = market || parameters.TimeInForce == TimeInForce.IOC ? "ioc" : "gtc";
            JObject placed;
            string error;
            MessageOpenOrder open;
            if (this.Contracts.TryGetValue(parameters.SymbolId, out var contract))
            {
                // Futures: whole contracts, negative size sells; price "0" with ioc is a market order.
                var body = new Dictionary<string, object>
                {
                    ["contract"] = contract.Contract.Name,
                    ["size"] = (long)(parameters.Side == Side.Sell ? -parameters.Quantity : parameters.Quantity),
                    ["price"] = market ? "0" : Text(parameters.Price),
                    ["tif"] = tif
                };
                placed = this.Client.Post($"/futures/{contract.Settle}/orders", body, parameters.CancellationToken, out error) as JObject;
                if (error != null)
                    return TradingOperationResult.CreateError(parameters.RequestId, error);
                open = this.CreateFuturesOrder(placed, contract.Settle);
            }
            else if (this.SpotPairs.ContainsKey(parameters.SymbolId))
            {
                var body = new Dictionary<string, string>
                {
                    ["currency_pair"] = parameters.SymbolId,
                    ["type"] = market ? "market" : "limit",
                    ["account"] = "spot",
                    ["side"] = parameters.Side == Side.Sell ? "sell" : "buy",
                    ["amount"] = Text(parameters.Quantity),
                    ["time_in_force"] = tif
                };
                if (!market)
                    body["price"] = Text(parameters.Price);
                placed = this.Client.Post("/spot/orders", body, parameters.CancellationToken, out error) as JObject;
                if (error != null)
                    return TradingOperationResult.CreateError(parameters.RequestId, error);
                open = this.CreateSpotOrder(placed);
            }
            else
            {
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown symbol: " + parameters.SymbolId);
            }

            if ((string)placed["status"] == "open")
            {
                this.openOrders[open.OrderId] = open;
                this.PushMessage(open);
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, open.OrderId);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            this.openOrders.TryGetValue(parameters.OrderId, out var order);
            string symbolId = order?.SymbolId ?? parameters.Order?.Symbol?.Id;
            string error;
            if (symbolId != null && this.Contracts.TryGetValue(symbolId, out var contract))
                this.Client.Delete($"/futures/{contract.Settle}/orders/{parameters.OrderId}", null, parameters.CancellationToken, out error);
            else
                this.Client.Delete($"/spot/orders/{parameters.OrderId}", "currency_pair=" + symbolId, parameters.CancellationToken, out error);
            if (error != null)
                return TradingOperationResult.CreateError(parameters.RequestId, error);

            this.openOrders.TryRemove(parameters.OrderId, out _);
            this.PushMessage(new MessageCloseOrder { OrderId = parameters.OrderId });
            return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
        }

        /// <summary>
        /// Closes a contract's position as the part's private client does: a reduce-only IOC order at price "0" (a market
        /// order) of its whole contracts, signed against the position's side (a long sells).
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var position = parameters.Position;
            if (position?.Symbol == null || !this.Contracts.TryGetValue(position.Symbol.Id, out var contract))
                return base.ClosePosition(parameters);
            long size = (long)(double.IsNaN(parameters.CloseQuantity) ? position.Quantity : parameters.CloseQuantity);
            var body = new Dictionary<string, object>
            {
                ["contract"] = contract.Contract.Name, ["size"] = position.Side == Side.Buy ? -size : size, ["price"] = "0", ["tif"] = "ioc", ["reduce_only"] = true
            };
            var placed = this.Client.Post($"/futures/{contract.Settle}/orders", body, parameters.CancellationToken, out var error);
            return error != null ? TradingOperationResult.CreateError(parameters.RequestId, error) : TradingOperationResult.CreateSuccess(parameters.RequestId, placed.ToObject<GateIOOrderIdResponse>().Id);
        }

        /// <summary>
        /// Amends a resting order, as the part's private client does: a spot order's price, then its amount, one field
        /// a call (PATCH /spot/orders/{id}; a refused price sends no amount); a contract's price and size in one call
        /// (PUT /futures/{settle}/orders/{id}, the size signed as placed).
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            if (!this.openOrders.TryGetValue(parameters.OrderId, out var order))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown order: " + parameters.OrderId);
            JObject amended = null;
            string error = null;
            bool futures = this.Contracts.TryGetValue(order.SymbolId, out var contract);
            if (futures)
            {
                var body = new Dictionary<string, object> { ["size"] = (long)(order.Side == Side.Sell ? -parameters.Quantity : parameters.Quantity), ["price"] = Text(parameters.Price) };
                amended = this.Client.Send(HttpMethod.Put, $"/futures/{contract.Settle}/orders/{order.OrderId}", null, body, parameters.CancellationToken, out error) as JObject;
            }
            else
            {
                foreach (var (field, value, old) in new[] { ("price", parameters.Price, order.Price), ("amount", parameters.Quantity, order.TotalQuantity) })
                {
                    if (value != old && error == null)
                        amended = this.Client.Send(HttpMethod.Patch, $"/spot/orders/{order.OrderId}", null, new Dictionary<string, string> { ["currency_pair"] = order.SymbolId, [field] = Text(value) }, parameters.CancellationToken, out error) as JObject ?? amended;
                }
            }

            if (error != null)
                return TradingOperationResult.CreateError(parameters.RequestId, error);
            if (amended != null)
            {
                var open = futures ? this.CreateFuturesOrder(amended, contract.Settle) : this.CreateSpotOrder(amended);
                this.openOrders[open.OrderId] = open;
                this.PushMessage(open);
            }

            return TradingOperationResult.CreateSuccess(parameters.RequestId, order.OrderId);
        }
    }

    /// <summary>
    /// The vendor of the Real connection in demo mode: the exchange's futures testnet (USDT-settled contracts only;
    /// the product switches and the pass phrase are not used), signed with the testnet key and secret.
    /// </summary>
    internal class GateIO_Testnet_API_Vendor : GateIO_Private_API_Vendor
    {
        public GateIO_Testnet_API_Vendor(TestnetAPISettings settings)
            : base(UsdtFuturesOnly(settings))
        {
        }

        private static TestnetAPISettings UsdtFuturesOnly(TestnetAPISettings settings)
        {
            settings.Settings.Products.UseSpot = false;
            settings.Settings.Products.UseUSDTFutures = true;
            settings.Settings.Products.UseBTCFutures = false;
            return settings;
        }
    }
}
