// The composites the entry vendor hands its connectors to (HuobiConnectors for market data, HuobiTradingConnectors
// with the trading options) were absent; written from their callers. They connect every connector, list what all
// list and send a symbol's requests to the connector that owns the symbol, as the part's later composite
// (HuobiGlobalVendorOrchestrator, on the absent obfuscated vendor base) does.
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor
{
    internal class HuobiConnectors : Vendor
    {
        protected readonly AbstractConnector[] connectors;
        protected readonly List<AbstractConnector> connected = new();

        public HuobiConnectors(params AbstractConnector[] connectors) => this.connectors = connectors;

        /// <summary>Connects each connector in order; the first that fails ends Connect with its result.</summary>
        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            connected.Clear();
            foreach (var connector in connectors)
            {
                connector.NewMessage += OnConnectorMessage;
                connected.Add(connector);
                var result = connector.Connect(parameters);
                if (!result.Success)
                {
                    Disconnect();
                    return result;
                }
            }

            return parameters.CancellationToken.IsCancellationRequested ? ConnectionResult.CreateCancelled() : ConnectionResult.CreateSuccess();
        }

        public override void OnConnected(CancellationToken token)
        {
            foreach (var connector in connected)
                connector.OnConnected(token);
        }

        public override void Disconnect()
        {
            foreach (var connector in connected)
            {
                connector.NewMessage -= OnConnectorMessage;
                connector.Disconnect();
            }
            connected.Clear();
            base.Disconnect();
        }

        public override PingResult Ping() => connected.Count == 0 || connected.Any(c => c.Ping().State != PingEnum.Connected)
            ? new PingResult { State = PingEnum.Disconnected }
            : connected[0].Ping();

        public override IList<MessageRule> GetRules(CancellationToken token) => connected.SelectMany(c => c.GetRules(token) ?? new List<MessageRule>()).ToList();

        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => connected.SelectMany(c => c.GetSymbols(token)).ToList();

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => new()
        {
            SymbolTypes = connected.SelectMany(c => c.GetSymbolTypes(token).SymbolTypes).Distinct().ToList()
        };

        /// <summary>Keyed by id: an asset two markets share is listed once.</summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var assets = new Dictionary<string, MessageAsset>();
            foreach (var asset in connected.SelectMany(c => c.GetAssets(token)))
                assets[asset.Id] = asset;
            return assets.Values.ToList();
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token) =>
            connected.SelectMany(c => c.GetExchanges(token)).GroupBy(e => e.Id).Select(g => g.First()).ToList();

        public override HistoryMetadata GetHistoryMetadata(CancellationToken token)
        {
            var all = connected.Select(c => c.GetHistoryMetadata(token)).Where(m => m != null).ToList();
            return new HistoryMetadata
            {
                AllowedAggregations = all.SelectMany(m => m.AllowedAggregations).Distinct().ToArray(),
                AllowedPeriodsHistoryAggregationTime = all.SelectMany(m => m.AllowedPeriodsHistoryAggregationTime).Distinct().ToArray(),
                AllowedHistoryTypesHistoryAggregationTime = all.SelectMany(m => m.AllowedHistoryTypesHistoryAggregationTime).Distinct().ToArray(),
                AllowedHistoryTypesHistoryAggregationTick = all.SelectMany(m => m.AllowedHistoryTypesHistoryAggregationTick).Distinct().ToArray()
            };
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters) =>
            Owner(parameters.SymbolId)?.LoadHistory(parameters) ?? new List<IHistoryItem>();

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => Owner(parameters.SymbolId)?.SubscribeSymbol(parameters);

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => Owner(parameters.SymbolId)?.UnSubscribeSymbol(parameters);

        protected AbstractConnector Owner(string symbolId) => connected.FirstOrDefault(c => c.OwnsSymbol(symbolId));

        private void OnConnectorMessage(object sender, VendorEventArgs e) => PushMessage(e.Message);
    }

    internal class HuobiTradingConnectors : HuobiConnectors
    {
        public HuobiTradingConnectors(ConnectionOptions options, params AbstractConnector[] connectors) : base(connectors) => Options = options;

        internal ConnectionOptions Options { get; }

        private readonly System.Collections.Concurrent.ConcurrentDictionary<string, AbstractConnector> orderOwners = new();

        /// <summary>
        /// The connectors' accounts, then the derivatives account (as the part's AggregateVendor lists it): named by
        /// the "Derivatives accounts" setting, multi-position (a contract holds a long and a short).
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            var accounts = connected.SelectMany(c => c.GetAccounts(token) ?? new List<MessageAccount>()).ToList();
            accounts.Add(new MessageCryptoAccount
            {
                AccountId = HuobiDerivativeConnector.DerivativeAccountId,
                AccountName = Options.DerivativeAccountName,
                NettingType = NettingType.MultiPosition
            });
            return accounts;
        }

        /// <summary>The derivative markets' margins of one asset (futures and inverse swaps both hold BTC) add up.</summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) =>
            connected.SelectMany(c => c.GetCryptoAssetBalances(token) ?? new List<MessageCryptoAssetBalances>())
                .GroupBy(b => (b.AccountId, b.AssetId))
                .Select(g => g.Count() == 1 ? g.First() : new MessageCryptoAssetBalances
                {
                    AccountId = g.Key.AccountId,
                    AssetId = g.Key.AssetId,
                    TotalBalance = g.Sum(b => b.TotalBalance),
                    AvailableBalance = g.Sum(b => b.AvailableBalance),
                    ReservedBalance = g.Sum(b => b.ReservedBalance),
                    Equity = g.Sum(b => b.Equity)
                }).ToList();

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) =>
            connected.SelectMany(c => c.GetAllowedOrderTypes(token) ?? new List<OrderType>()).GroupBy(t => t.Id).Select(g => g.First()).ToList();

        /// <summary>Lists every connector's open orders and notes which connector holds each.</summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var result = new List<MessageOpenOrder>();
            foreach (var connector in connected)
            {
                foreach (var order in connector.GetPendingOrders(token) ?? new List<MessageOpenOrder>())
                {
                    orderOwners[order.OrderId] = connector;
                    result.Add(order);
                }
            }
            return result;
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) =>
            connected.SelectMany(c => c.GetPositions(token) ?? new List<MessageOpenPosition>()).ToList();

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            var owner = Owner(parameters.SymbolId);
            if (owner == null)
                return TradingOperationResult.CreateError(0, loc._("Symbol not found"));
            var result = owner.PlaceOrder(parameters);
            if (result?.Status == TradingOperationResultStatus.Success && result.OrderId != null)
                orderOwners[result.OrderId] = owner;
            return result;
        }

        /// <summary>The account's fills, when the "Downloading the history" option (NewTradesDetection) is on.</summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => Options.LoadUserTradesHistory
            ? connected.SelectMany(c => c.GetTrades(parameters) ?? new List<MessageTrade>()).ToList()
            : new List<MessageTrade>();

        /// <summary>The connectors' orders of the range, when the "LoadUserOrdersHistory" option is on (as the part's AggregateVendor).</summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => Options.LoadUserOrdersHistory
            ? connected.SelectMany(c => c.GetOrdersHistory(parameters) ?? new List<MessageOrderHistory>()).ToList()
            : new List<MessageOrderHistory>();

        /// <summary>The order entry's calculator of a symbol: its connector's.</summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) =>
            (Owner(symbol?.Id) as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) =>
            Owner(parameters.SymbolId)?.ModifyOrder(parameters) ?? TradingOperationResult.CreateError(0, loc._("Symbol not found"));

        /// <summary>
        /// Goes to the connector of the position's symbol (a derivative position's id begins with its contract; a linear
        /// swap's ends in "_" and its margin mode).
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var id = parameters.PositionId ?? string.Empty;
            if (id.LastIndexOf('_') is var mode and > 0)
                id = id[..mode];
            var symbolId = parameters.Position?.Symbol?.Id ?? (id.EndsWith("LONG") ? id[..^4] : id.EndsWith("SHORT") ? id[..^5] : id);
            return Owner(symbolId)?.ClosePosition(parameters) ?? TradingOperationResult.CreateError(parameters.RequestId, loc._("Position not found"));
        }

        /// <summary>Goes to the connector of the order's symbol, or to the one that placed or listed the order.</summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var owner = Owner(parameters.Order?.Symbol?.Id);
            if (owner == null && parameters.OrderId != null)
                orderOwners.TryGetValue(parameters.OrderId, out owner);
            return owner?.CancelOrder(parameters) ?? TradingOperationResult.CreateError(0, loc._("Order not found"));
        }
    }
}
