// The part's absent inner vendor that QuaroTro.Connect creates and forwards every call to, written from its caller.
// It runs the part's trading integration (QuavaBexIntegration, on the market-data vendor as its base) over the
// exchange service (the market-data client with the private RabbitLinkerWs), lists the part's order types, and
// passes the integration's messages on.
using QuaroTro.API;
using QuaroTro.Integration;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QuaroTro
{
    internal class QuaroTroInternal : Vendor
    {
        private readonly QuavaBexIntegration integration;

        internal QuaroTroInternal(Credentials credentials)
        {
            integration = new QuavaBexIntegration(new QuavaBexService(credentials.Vendor));
            integration.NewMessage += (_, e) => PushMessage(e.Message);
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters) => integration.Connect(connectRequestParameters);
        public override void OnConnected(CancellationToken token) => integration.OnConnected(token);
        public override void Disconnect() => integration.Disconnect();
        public override PingResult Ping() => integration.Ping();
        public override IList<MessageRule> GetRules(CancellationToken token) => integration.GetRules(token);
        public override IList<MessageAccount> GetAccounts(CancellationToken token) => integration.GetAccounts(token);
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => integration.GetCryptoAssetBalances(token);
        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => integration.GetSymbols(token);
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => integration.GetSymbolTypes(token);
        public override IList<MessageAsset> GetAssets(CancellationToken token) => integration.GetAssets(token);
        public override IList<MessageExchange> GetExchanges(CancellationToken token) => integration.GetExchanges(token);

        /// <summary>The order types the integration places (by their ids): limit, stop, stop-limit and the
        /// position-closing stop-loss and take-profit kinds.</summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var tif = new[] { TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK };
            return new List<OrderType>
            {
                new QuavaBexLimitOrderType(tif), new QuavaBexStopOrderType(tif), new QuavaBexStopLimitOrderType(tif),
                new QuavaBexStopLossOrderType(tif), new QuavaBexStopLossLimitOrderType(tif),
                new QuavaBexTakeProfitOrderType(tif), new QuavaBexTakeProfitLimitOrderType(tif)
            };
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => integration.GetPendingOrders(token);
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => integration.GetPositions(token);
        public override PnL CalculatePnL(PnLRequestParameters parameters) => integration.CalculatePnL(parameters);
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => integration.PlaceOrder(parameters);
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters) => integration.PlaceMultiOrder(parameters);
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => integration.ModifyOrder(parameters);
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => integration.CancelOrder(parameters);
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => integration.ClosePosition(parameters);
        public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => integration.GetHistoryMetadata(token);
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => integration.LoadHistory(requestParameters);
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => integration.SubscribeSymbol(parameters);
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => integration.UnSubscribeSymbol(parameters);
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => integration.GetReportsMetaData(token);
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters) => integration.GenerateReport(reportRequestParameters);
        public override void SendCustomRequest(RequestParameters parameters) => integration.SendCustomRequest(parameters);
        public override TradesHistoryMetadata GetTradesMetadata() => integration.GetTradesMetadata();
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => integration.GetTrades(parameters);
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => integration.GetOrdersHistory(parameters);
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => ((IBalanceCalculatorFactory)integration).CreateBalanceCalculator(symbol, account);
    }
}
