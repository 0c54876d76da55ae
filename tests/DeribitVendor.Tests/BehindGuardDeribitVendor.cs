using 냎;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DeribitVendor.Tests;

/// <summary>
/// The part's DeribitVendor behind its integrity guard. DeribitVendor's static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process when they are not signed, as in this build, and its
/// demo and live addresses are hidden strings. This vendor does what DeribitVendor.Connect does after the guard: reads
/// the client id and secret, builds the part's inner vendor DeribitInternalVendor over its signed client DeribitApiClient (at the address of a
/// setting) and forwards to it (market data and trading, as DeribitVendor does), its messages pushed to the core.
/// </summary>
public sealed class BehindGuardDeribitVendor : Vendor
{
    public const string VENDOR_NAME = "Deribit (behind its guard)";
    private const string ID = "Client id", SECRET = "Client secret", URL = "Address";

    private DeribitVendorBase vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardDeribitVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemString(ID, string.Empty), new SettingItemPassword(SECRET, new PasswordHolder(string.Empty)), new SettingItemString(URL, string.Empty)
        }
    };

    public static Connection CreateConnection(string url, string id, string secret)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>
        {
            new SettingItemString(ID, id), new SettingItemPassword(SECRET, new PasswordHolder(secret)), new SettingItemString(URL, url)
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var secret = (settings.GetItemByPath(SECRET)?.Value as PasswordHolder)?.Password;
        vendor = new DeribitInternalVendor(new DeribitApiClient(settings.GetValue<string>(new[] { URL }), settings.GetValue<string>(new[] { ID }), secret));
        vendor.MessageReceived += PushMessage;
        return vendor.Connect(parameters);
    }

    public override void OnConnected(CancellationToken token) => vendor?.OnConnected(token);
    public override void Disconnect() => vendor?.Disconnect();
    public override PingResult Ping() => vendor.Ping();
    public override IList<MessageRule> GetRules(CancellationToken token) => vendor.GetRules(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => vendor.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => vendor.GetSymbolTypes(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => vendor.GetExchanges(token);
    public override bool AllowNonFixedList => true;
    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters p) => vendor.GetFutureContracts(p);
    public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters p) => vendor.GetOptionSeries(p);
    public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters p) => vendor.GetStrikes(p);
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters p) => vendor.GetNonFixedSymbol(p);
    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters p) => vendor.SearchSymbols(p);
    public override void SubscribeSymbol(SubscribeQuotesParameters p) => vendor.SubscribeSymbol(p);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters p) => vendor.UnSubscribeSymbol(p);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => vendor?.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters p) => vendor.LoadHistory(p);
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => vendor.GetAccounts(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => vendor.GetCryptoAssetBalances(token);
    public override PnL CalculatePnL(PnLRequestParameters p) => vendor.CalculatePnL(p);
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => vendor?.GetAllowedOrderTypes(token);
    protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => (vendor as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => vendor?.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => vendor?.GetPositions(token);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters p) => vendor?.PlaceOrder(p);
    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters p) => vendor?.ModifyOrder(p);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters p) => vendor?.CancelOrder(p);
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters p) => vendor?.ClosePosition(p);
    public override TradesHistoryMetadata GetTradesMetadata() => vendor?.GetTradesMetadata();
    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => vendor?.GetReportsMetaData(token);
    public override Report GenerateReport(ReportRequestParameters p) => vendor?.GenerateReport(p);
    public override void SendCustomRequest(RequestParameters p) => vendor?.SendCustomRequest(p);
}
