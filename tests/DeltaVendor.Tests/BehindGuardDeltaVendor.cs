using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DeltaVendor.Tests;

/// <summary>
/// The part's DeltaVendor behind its integrity guard. DeltaVendor's static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process (Environment.Exit) when they are not signed, as in
/// this build; it runs as soon as the core lists the vendor's connection. This vendor does what DeltaVendor does after
/// the guard: from the connection's settings it builds the endpoints and the part's inner vendor (public market data,
/// or the keyed trading vendor) and forwards the core's calls to it.
/// </summary>
public sealed class BehindGuardDeltaVendor : Vendor
{
    public const string VENDOR_NAME = "Delta Exchange (behind its guard)";
    public const string KEYED = "keyed";
    public const string PUBLIC = "public";
    public const string API_KEY = "apiKey";
    public const string SECRET = "secret";
    public const string REST_URL = "REST URL";
    public const string WS_URL = "WS URL";

    private Vendor vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardDeltaVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemString(CONNECTION, PUBLIC),
            new SettingItemString(API_KEY, string.Empty),
            new SettingItemPassword(SECRET, new PasswordHolder(string.Empty)),
            new SettingItemString(REST_URL, string.Empty),
            new SettingItemString(WS_URL, string.Empty)
        }
    };

    public static Connection CreateConnection(string rest, string ws, string apiKey = null, string secret = null)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>
        {
            new SettingItemString(CONNECTION, apiKey == null ? PUBLIC : KEYED),
            new SettingItemString(API_KEY, apiKey ?? string.Empty),
            new SettingItemPassword(SECRET, new PasswordHolder(secret ?? string.Empty)),
            new SettingItemString(REST_URL, rest),
            new SettingItemString(WS_URL, ws)
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var name = settings.GetValue<string>(new[] { CONNECTION }) == KEYED ? "keyed" : "public";
        var key = settings.GetValue<string>(new[] { API_KEY });
        var secret = settings.GetValue<string>(new[] { SECRET });
        var info = new 냎.VendorConnectionInfo(settings.GetValue<string>(new[] { REST_URL }), settings.GetValue<string>(new[] { WS_URL }), key, secret, false, name + Guid.NewGuid().ToString("N"));
        this.vendor = name == "keyed"
            ? new 냶.DeltaTradingVendor(new global::DeltaVendor.WebServer.DeltaTradingClient(info))
            : new 냶.DeltaMarketDataVendor(new global::DeltaVendor.WebServer.DeltaMarketClient(info));
        this.vendor.NewMessage += this.OnInnerMessage;
        return this.vendor.Connect(parameters);
    }

    private void OnInnerMessage(object sender, VendorEventArgs e) => this.PushMessage(e.Message);

    public override void OnConnected(CancellationToken token) => this.vendor.OnConnected(token);

    public override void Disconnect()
    {
        if (this.vendor == null)
            return;
        this.vendor.Disconnect();
        this.vendor.NewMessage -= this.OnInnerMessage;
    }

    public override PingResult Ping() => this.vendor.Ping();
    public override IList<MessageRule> GetRules(CancellationToken token) => this.vendor.GetRules(token);
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => this.vendor.GetAccounts(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => this.vendor.GetCryptoAssetBalances(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => this.vendor.GetSymbols(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => this.vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => this.vendor.GetExchanges(token);
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters) => this.vendor.GetNonFixedSymbol(requestParameters);
    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => this.vendor.SearchSymbols(requestParameters);
    public override bool AllowNonFixedList => this.vendor.AllowNonFixedList;
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => this.vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this.vendor.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => this.vendor.GetPositions(token);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => this.vendor.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => this.vendor.CancelOrder(parameters);
    public override TradesHistoryMetadata GetTradesMetadata() => this.vendor.GetTradesMetadata();
    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => this.vendor.GetTrades(parameters);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => this.vendor.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => this.vendor.UnSubscribeSymbol(parameters);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => this.vendor.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => this.vendor.LoadHistory(requestParameters);
}
