using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BellaVio.Tests;

/// <summary>
/// BellaVio behind its integrity guard, as its Connect builds it after the guard: NativeClient.Client (the part's
/// order-service client) and NativeClient.TraderVendor (its trading vendor) over the login, with the stub back-end's
/// address and port in place of the fixed ones; the core's calls are forwarded to it as BellaVio forwards them.
/// </summary>
public sealed class BehindGuardBellaVio : Vendor
{
    public const string VENDOR_NAME = "BellaVio (behind its guard)";
    private const string KEY = "Access Key", PASSWORD = "Password", PORT = "Port";

    private NativeClient.TraderVendor vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardBellaVio).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem> { new SettingItemString(KEY, string.Empty), new SettingItemPassword(PASSWORD, new PasswordHolder(string.Empty)), new SettingItemString(PORT, string.Empty) }
    };

    public static Connection CreateConnection(string key, string password, int port)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem> { new SettingItemString(KEY, key), new SettingItemPassword(PASSWORD, new PasswordHolder(password)), new SettingItemString(PORT, port.ToString()) };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var client = new NativeClient.Client(new NativeClient.ClientSettings(settings.GetValue<string>(new[] { KEY }), settings.GetValue<string>(new[] { PASSWORD }),
            "127.0.0.1", "endpoint", "demo-account", int.Parse(settings.GetValue<string>(new[] { PORT })), false));
        vendor = new NativeClient.TraderVendor(client);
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
    public override bool AllowNonFixedList => vendor.AllowNonFixedList;
    public override IList<MessageRule> GetRules(CancellationToken token) => vendor.GetRules(token);
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => vendor.GetAccounts(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => vendor.GetExchanges(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => vendor.GetSymbols(token);
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters parameters) => vendor.GetNonFixedSymbol(parameters);
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => vendor.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => vendor.GetPositions(token);
    public override PnL CalculatePnL(PnLRequestParameters parameters) => vendor.CalculatePnL(parameters);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => vendor.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => vendor.CancelOrder(parameters);
    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => vendor.GetTrades(parameters);
}
