using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HyperliquidVendor.Tests;

/// <summary>
/// The part's HyperliquidVendor behind its integrity guard. Its static constructor checks the Authenticode signature of
/// the core's and its own file and ends the process (Environment.Exit) when they are not signed, as in this build. This
/// vendor does what HyperliquidVendor.Connect does after the guard: by the mode setting it builds the Info-mode vendor
/// (HyperliquidInfoVendor over HyperliquidInfoClient) or the Trading-mode vendor (HyperliquidTradingVendor over HyperliquidTradingClient, with the wallet and its key) from the connection settings
/// HyperliquidVendorSettings, whose REST and WebSocket addresses are here settings (the part takes them from its hidden strings), and
/// forwards the core's calls to it.
/// </summary>
public sealed class BehindGuardHyperliquidVendor : Vendor
{
    public const string VENDOR_NAME = "Hyperliquid (behind its guard)";
    public const string INFO = "Info";
    public const string TRADING = "Trading";
    public const string USER = "User";
    public const string SECRET = "Secret";
    public const string REST_URL = "REST URL";
    public const string WS_URL = "WS URL";

    private Vendor vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardHyperliquidVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemString(CONNECTION, INFO),
            new SettingItemString(USER, string.Empty),
            new SettingItemPassword(SECRET, new PasswordHolder(string.Empty)),
            new SettingItemString(REST_URL, string.Empty),
            new SettingItemString(WS_URL, string.Empty)
        }
    };

    public static Connection CreateConnection(string rest, string ws, string user = null, string secret = null)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>
        {
            new SettingItemString(CONNECTION, user == null ? INFO : TRADING),
            new SettingItemString(USER, user ?? string.Empty),
            new SettingItemPassword(SECRET, new PasswordHolder(secret ?? string.Empty)),
            new SettingItemString(REST_URL, rest),
            new SettingItemString(WS_URL, ws)
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var rest = settings.GetValue<string>(new[] { REST_URL });
        var ws = settings.GetValue<string>(new[] { WS_URL });
        if (settings.GetValue<string>(new[] { CONNECTION }) == TRADING)
        {
            var client = new Trading.HyperliquidTradingClient(new 낣.HyperliquidVendorSettings(settings.GetValue<string>(new[] { USER }), settings.GetValue<string>(new[] { SECRET }), rest, ws, true));
            vendor = new Trading.HyperliquidTradingVendor(client);
        }
        else
            vendor = new 낣.HyperliquidInfoVendor(new 낣.HyperliquidInfoClient(new 낣.HyperliquidVendorSettings(rest, ws, true)));
        vendor.NewMessage += OnInnerMessage;
        return vendor.Connect(parameters);
    }

    private void OnInnerMessage(object sender, VendorEventArgs e) => PushMessage(e.Message);

    public override void OnConnected(CancellationToken token) => vendor.OnConnected(token);

    public override void Disconnect()
    {
        if (vendor == null)
            return;
        vendor.Disconnect();
        vendor.NewMessage -= OnInnerMessage;
    }

    public override PingResult Ping() => vendor.Ping();
    public override IList<MessageRule> GetRules(CancellationToken token) => vendor.GetRules(token);
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => vendor.GetAccounts(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => vendor.GetCryptoAssetBalances(token);
    public override TradesHistoryMetadata GetTradesMetadata() => vendor.GetTradesMetadata();
    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => vendor.GetTrades(parameters);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => vendor.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => vendor.GetSymbolTypes(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => vendor.GetExchanges(token);
    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => vendor.SearchSymbols(requestParameters);
    public override bool AllowNonFixedList => false;
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => vendor.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => vendor.GetPositions(token);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => vendor.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => vendor.CancelOrder(parameters);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => vendor.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => vendor.UnSubscribeSymbol(parameters);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => vendor.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => vendor.LoadHistory(requestParameters);
}
