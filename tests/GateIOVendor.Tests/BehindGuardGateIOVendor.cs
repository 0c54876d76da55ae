using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace GateIOVendor.Tests;

/// <summary>
/// The part's GateIOVendor.GateIOVendor behind its integrity guard. Its static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process when they are not signed, as in this build. This
/// vendor does what the wrapper's Connect does after the guard: Autodetect builds public settings with the part's
/// APISettingsFactory and creates GateIO_Public_API_Client / GateIO_Public_API_Vendor; Real builds private (or, in demo
/// mode, testnet) settings with the key, secret and pass phrase and creates GateIO_Private_API_Vendor /
/// GateIO_Testnet_API_Vendor, forwarding the core's calls to it. The factory's endpoint fields point it at the server.
/// </summary>
public sealed class BehindGuardGateIOVendor : Vendor
{
    public const string VENDOR_NAME = "Gate.io (behind its guard)";
    public const string API_KEY = "apiKey";
    public const string SECRET = "secret";
    public const string PASSPHRASE = "passphrase";
    public const string MODE = "mode";

    private Vendor vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardGateIOVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => Settings(string.Empty, string.Empty, string.Empty, CONNECTION_REAL)
    };

    private static List<SettingItem> Settings(string key, string secret, string passphrase, string mode) => new()
    {
        new SettingItemString(API_KEY, key),
        new SettingItemPassword(SECRET, new PasswordHolder(secret)),
        new SettingItemString(PASSPHRASE, passphrase),
        new SettingItemString(MODE, mode)
    };

    /// <summary>No key: the Autodetect (public) connection; a key: Real, in the given mode.</summary>
    public static Connection CreateConnection(string apiKey = null, string secret = null, string passphrase = null, string mode = CONNECTION_REAL)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = Settings(apiKey ?? string.Empty, secret ?? string.Empty, passphrase ?? string.Empty, mode);
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        string key = settings.GetValue<string>(new[] { API_KEY });
        if (string.IsNullOrEmpty(key))
        {
            var publicSettings = Products(APISettingsFactory.CreatePublic(Resources.Mainnet, string.Empty, Resources.Market, Resources.BaseUrl), true);
            this.vendor = new GateIO_Public_API_Vendor(new GateIO_Public_API_Client(publicSettings));
        }
        else
        {
            string secret = ((PasswordHolder)settings.GetItemByPath(SECRET).Value).Password;
            string passphrase = settings.GetValue<string>(new[] { PASSPHRASE });
            if (settings.GetValue<string>(new[] { MODE }) == CONNECTION_DEMO)
            {
                var testnet = APISettingsFactory.CreatePublic(Resources.Demo, string.Empty, Resources.Market, Resources.BaseUrl, Resources.Testnet);
                this.vendor = new GateIO_Testnet_API_Vendor(new TestnetAPISettings(key, secret, testnet));
            }
            else
            {
                var privateSettings = Products(APISettingsFactory.CreatePrivate(Resources.Mainnet, string.Empty, Resources.Market, Resources.BaseUrl), false);
                this.vendor = new GateIO_Private_API_Vendor(new PrivateAPISettings(key, secret, passphrase, privateSettings));
            }
        }

        this.vendor.NewMessage += this.OnInnerMessage;
        return this.vendor.Connect(parameters);
    }

    /// <summary>The wrapper's product switches as set here: spot and USDT-settled futures on, BTC-settled on for the
    /// public connection only (the stand-in keeps USDT-settled accounts only).</summary>
    private static APISettings Products(APISettings settings, bool btcFutures)
    {
        settings.Products.UseSpot = true;
        settings.Products.UseUSDTFutures = true;
        settings.Products.UseBTCFutures = btcFutures;
        return settings;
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
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => this.vendor.GetAccounts(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => this.vendor.GetCryptoAssetBalances(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => this.vendor.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => this.vendor.GetSymbolTypes(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => this.vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => this.vendor.GetExchanges(token);
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => this.vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this.vendor.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => this.vendor.GetPositions(token);
    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => this.vendor.GetTrades(parameters);
    protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => ((IBalanceCalculatorFactory)this.vendor).CreateBalanceCalculator(symbol, account);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => this.vendor.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => this.vendor.CancelOrder(parameters);
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => this.vendor.ClosePosition(parameters);
    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => this.vendor.ModifyOrder(parameters);
    public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => this.vendor.GetOrdersHistory(parameters);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => this.vendor.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => this.vendor.UnSubscribeSymbol(parameters);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => this.vendor.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => this.vendor.LoadHistory(requestParameters);
}
