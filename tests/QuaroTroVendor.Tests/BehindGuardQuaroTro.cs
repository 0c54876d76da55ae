using QuaroTro;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QuaroTroVendor.Tests;

/// <summary>
/// The part's QuaroTro behind its integrity guard (its static constructor ends the process in this unsigned build), so
/// the core can run it: as QuaroTro.Connect does, it builds the connection's Demo credentials (their addresses pointed at
/// the local exchange) and the inner vendor QuaroTroInternal, and forwards the core's calls to it as QuaroTro does.
/// </summary>
public sealed class BehindGuardQuaroTro : Vendor
{
    public const string VENDOR_NAME = "QuavaBex (behind its guard)";
    public const string REST = "rest", WS = "ws", KEY = "key", SECRET = "secret", PUBLIC_JWT = "public", PRIVATE_JWT = "private";
    private static readonly string[] Names = { REST, WS, KEY, SECRET, PUBLIC_JWT, PRIVATE_JWT };

    private Vendor vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardQuaroTro).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => Names.Select(n => (SettingItem)new SettingItemString(n, string.Empty)).ToList()
    };

    public static Connection CreateConnection(params string[] values)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = Names.Select((n, i) => (SettingItem)new SettingItemString(n, values[i])).ToList();
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var v = Names.Select(n => parameters.ConnectionSettings.GetValue<string>(new[] { n })).ToArray();
        vendor = new QuaroTroInternal(new Credentials(VendorCredentialsProvider.CreateTestnet(v[2], v[3], VENDOR_NAME, v[4], v[5]) with { Rest = v[0], Ws = v[1] }));
        vendor.NewMessage += OnInnerMessage;
        return vendor.Connect(parameters);
    }

    private void OnInnerMessage(object sender, VendorEventArgs e) => PushMessage(e.Message);

    public override void OnConnected(CancellationToken token) => vendor.OnConnected(token);

    public override void Disconnect()
    {
        vendor?.Disconnect();
        if (vendor != null)
            vendor.NewMessage -= OnInnerMessage;
    }

    public override PingResult Ping() => vendor.Ping();
    public override IList<MessageRule> GetRules(CancellationToken token) => vendor.GetRules(token);
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => vendor.GetAccounts(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => vendor.GetCryptoAssetBalances(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => vendor.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => vendor.GetSymbolTypes(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => vendor.GetExchanges(token);
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => vendor.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => vendor.GetPositions(token);
    public override PnL CalculatePnL(PnLRequestParameters parameters) => vendor.CalculatePnL(parameters);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => vendor.PlaceOrder(parameters);
    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => vendor.ModifyOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => vendor.CancelOrder(parameters);
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => vendor.ClosePosition(parameters);
    protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => ((IBalanceCalculatorFactory)vendor).CreateBalanceCalculator(symbol, account);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => vendor.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => vendor.UnSubscribeSymbol(parameters);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => vendor.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => vendor.LoadHistory(requestParameters);
    public override void SendCustomRequest(RequestParameters parameters) => vendor.SendCustomRequest(parameters);
    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => vendor.GetReportsMetaData(token);
    public override Report GenerateReport(ReportRequestParameters reportRequestParameters) => vendor.GenerateReport(reportRequestParameters);
    public override TradesHistoryMetadata GetTradesMetadata() => vendor.GetTradesMetadata();
    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => vendor.GetTrades(parameters);
    public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => vendor.GetOrdersHistory(parameters);
}
