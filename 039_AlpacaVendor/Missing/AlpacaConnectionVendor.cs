using Alpaca.Markets;
using AlpacaVendor.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using OrderType = TradingPlatform.BusinessLayer.OrderType;
using TimeInForce = TradingPlatform.BusinessLayer.TimeInForce;

namespace AlpacaVendor
{
    /// <summary>
    /// The vendor a connection creates (absent from the repository; written from what its callers take). It lists the
    /// "Alpaca" connection, reads its settings, builds the broker of the chosen environment (AlpacaBroker for paper,
    /// AlpacaLiveVendor for live) and passes every call on to it; what the broker pushes (VendorBase.PushMessageHandler)
    /// becomes this vendor's messages. The setting names are this build's own (the part's are hidden strings). "Server
    /// URL" points the SDK's clients at another server (Environments.ServerUrl); empty, the broker's own hosts.
    /// </summary>
    internal sealed class AlpacaConnectionVendor : Vendor
    {
        public const string VENDOR_NAME = "Alpaca";
        public const string KEY_ID = "API key ID";
        public const string SECRET = "Secret key";
        public const string ENVIRONMENT = "Environment";
        public const string PAPER = "Paper";
        public const string LIVE = "Live";
        public const string FEED = "Market data feed";
        public const string ADJUSTMENT = "Adjustment";
        public const string USE_OPTIONS = "Use options";
        public const string USE_CRYPTO = "Use crypto";
        public const string USE_SERVER_POSITIONS = "Use server positions";
        public const string SERVER_URL = "Server URL";

        private Broker.AlpacaBroker broker;

        public static VendorMetaData GetVendorMetaData() => new()
        {
            VendorName = VENDOR_NAME,
            GetDefaultConnections = () => new List<ConnectionInfo>
            {
                CreateDefaultConnectionInfo(typeof(AlpacaConnectionVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty)
            },
            GetConnectionParameters = () => new List<SettingItem>
            {
                new SettingItemString(KEY_ID, string.Empty, 10),
                new SettingItemPassword(SECRET, new PasswordHolder(string.Empty), 20),
                new SettingItemSelector(ENVIRONMENT, PAPER, new[] { PAPER, LIVE }, 30),
                new SettingItemSelector(FEED, nameof(MarketDataFeed.Iex), Enum.GetNames<MarketDataFeed>(), 40),
                new SettingItemSelector(ADJUSTMENT, nameof(Adjustment.Raw), Enum.GetNames<Adjustment>(), 50),
                new SettingItemBoolean(USE_OPTIONS, false, 60),
                new SettingItemBoolean(USE_CRYPTO, false, 70),
                new SettingItemBoolean(USE_SERVER_POSITIONS, false, 80),
                new SettingItemString(SERVER_URL, string.Empty, 90)
            }
        };

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var settings = connectRequestParameters.ConnectionSettings;
            var serverUrl = settings.GetValue<string>(new[] { SERVER_URL });
            if (!string.IsNullOrEmpty(serverUrl))
                Environments.ServerUrl = serverUrl;

            var key = new SecretKey(settings.GetValue<string>(new[] { KEY_ID }) ?? string.Empty, settings.GetValue<string>(new[] { SECRET }) ?? string.Empty);
            var feed = Enum.TryParse<MarketDataFeed>(settings.GetValue<string>(new[] { FEED }), out var f) ? f : MarketDataFeed.Iex;
            var adjustment = Enum.TryParse<Adjustment>(settings.GetValue<string>(new[] { ADJUSTMENT }), out var a) ? a : Adjustment.Raw;
            var useOptions = settings.GetValue<bool>(new[] { USE_OPTIONS });
            var useCrypto = settings.GetValue<bool>(new[] { USE_CRYPTO });
            var useServerPositions = settings.GetValue<bool>(new[] { USE_SERVER_POSITIONS });

            if (settings.GetValue<string>(new[] { ENVIRONMENT }) == LIVE)
                broker = new AlpacaLiveVendor(key, feed, adjustment, Environments.Live.AlpacaStreamingApi, useOptions, useCrypto, useServerPositions);
            else
                broker = new Broker.AlpacaBroker(key, feed, adjustment, Environments.Paper.AlpacaStreamingApi, useOptions, useCrypto, useServerPositions);

            broker.PushMessageHandler = PushMessage;
            return broker.Connect(connectRequestParameters);
        }

        public override void OnConnected(CancellationToken token) => broker?.OnConnected(token);

        public override void Disconnect()
        {
            broker?.Disconnect();
            broker = null;
        }

        public override PingResult Ping() => broker?.Ping() ?? base.Ping();

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var tifs = new[] { TimeInForce.Day, TimeInForce.Good_Till_Cancel, TimeInForce.At_Open, TimeInForce.At_Close, TimeInForce.Immediate_or_Cancel, TimeInForce.Fill_or_Kill };
            return new List<OrderType>
            {
                new AlpacaMarketOrderType(tifs),
                new AlpacaLimitOrderType(tifs),
                new AlpacaStopOrderType(tifs),
                new AlpacaStopLimitOrderType(tifs)
            };
        }

        public override bool AllowNonFixedList => broker?.AllowNonFixedList ?? base.AllowNonFixedList;

        public override IList<MessageAccount> GetAccounts(CancellationToken token) => broker.GetAccounts(token);

        public override IList<MessageRule> GetRules(CancellationToken token) => broker.GetRules(token);

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => broker.GetSymbolTypes(token);

        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => broker.SearchSymbols(requestParameters);

        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => broker.GetSymbols(token);

        public override IList<MessageExchange> GetExchanges(CancellationToken token) => broker.GetExchanges(token);

        public override IList<MessageAsset> GetAssets(CancellationToken token) => broker.GetAssets(token);

        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters) => broker.GetOptionSeries(requestParameters);

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters) => broker.GetStrikes(requestParameters);

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => broker.SubscribeSymbol(parameters);

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => broker.UnSubscribeSymbol(parameters);

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => broker.GetHistoryMetadata(cancelationToken);

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => broker.LoadHistory(requestParameters);

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => broker.GetPendingOrders(token);

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => broker.GetPositions(token);

        public override PnL CalculatePnL(PnLRequestParameters parameters) => broker?.CalculatePnL(parameters);

        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => broker.GetOrdersHistory(parameters);

        public override TradesHistoryMetadata GetTradesMetadata() => broker?.GetTradesMetadata() ?? base.GetTradesMetadata();

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => broker.PlaceOrder(parameters);

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => broker.ModifyOrder(parameters);

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => broker.CancelOrder(parameters);

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => broker.ClosePosition(parameters);

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => broker?.GetReportsMetaData(token) ?? base.GetReportsMetaData(token);

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters) => broker.GenerateReport(reportRequestParameters);
    }
}
