using global::KuCoinVendor;
using global::KuCoinVendor.Hub;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace KuCoinVendor.Tests;

/// <summary>
/// The part's KuCoinVendor.KuCoinVendor behind its integrity guard. Its static constructor checks the Authenticode
/// signature of the core's and its own file (049's SignatureGuard) and ends the process when they are not signed, as
/// in this build. This vendor does what the wrapper's Connect does after the guard: public mode builds the public spot
/// client settings, private mode the wallet asset, the credentials and the private spot client settings, and creates
/// the part's PublicApiClientAdapter / PrivateApiClientAdapter, forwarding the core's calls to it. The only
/// difference: the environment is the replacement server's address instead of the production one.
/// </summary>
public sealed class BehindGuardKuCoinVendor : Vendor
{
    public const string VENDOR_NAME = "KuCoin (behind its guard)";
    public const string PRIVATE = "private";
    public const string PUBLIC = "public";
    public const string API_KEY = "apiKey";
    public const string SECRET = "secret";
    public const string PASSPHRASE = "passphrase";
    public const string REST_URL = "REST URL";
    public const string FUTURES_REST_URL = "Futures REST URL";

    private Vendor vendor;
    private KuCoinAsset credentials;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardKuCoinVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => Settings(PUBLIC, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty)
    };

    private static List<SettingItem> Settings(string mode, string rest, string futuresRest, string key, string secret, string passphrase) => new()
    {
        new SettingItemString(CONNECTION, mode),
        new SettingItemString(API_KEY, key),
        new SettingItemPassword(SECRET, new PasswordHolder(secret)),
        new SettingItemPassword(PASSPHRASE, new PasswordHolder(passphrase)),
        new SettingItemString(REST_URL, rest),
        new SettingItemString(FUTURES_REST_URL, futuresRest)
    };

    /// <summary>An empty address leaves that market off (the wrapper's spot / futures switches).</summary>
    public static Connection CreateConnection(string rest, string futuresRest, string apiKey = null, string secret = null, string passphrase = null)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = Settings(apiKey == null ? PUBLIC : PRIVATE, rest, futuresRest, apiKey ?? string.Empty, secret ?? string.Empty, passphrase ?? string.Empty);
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var spotUrl = settings.GetValue<string>(new[] { REST_URL });
        var futuresUrl = settings.GetValue<string>(new[] { FUTURES_REST_URL });
        var list = new List<IClientSettings>();
        if (settings.GetValue<string>(new[] { CONNECTION }) == PRIVATE)
        {
            this.credentials = new KuCoinAsset { Id = "KuCoin wallet", Name = "KuCoin wallet" };
            string key = settings.GetValue<string>(new[] { API_KEY }), secret = settings.GetValue<string>(new[] { SECRET }), passphrase = settings.GetValue<string>(new[] { PASSPHRASE });
            if (!string.IsNullOrEmpty(spotUrl))
                list.Add(new KuCoinPrivateSpotClientSettings(this.credentials, new KuCoinCredentials(key, secret, passphrase, new KuCoinEnvironment(spotUrl)), true));
            if (!string.IsNullOrEmpty(futuresUrl))
                list.Add(new KuCoinDerivativeClientSettings(this.credentials, new KuCoinDerivativeCredentials(key, secret, passphrase, new KuCoinEnvironment(futuresUrl))));
            this.vendor = new PrivateApiClientAdapter(list.ToArray());
        }
        else
        {
            if (!string.IsNullOrEmpty(spotUrl))
                list.Add(new APIClientPublicRESTSettings(new PublicApiMarket.MarketSpot(new KuCoinEnvironment(spotUrl))));
            if (!string.IsNullOrEmpty(futuresUrl))
                list.Add(new KuCoinPublicDerivativeClientSettings(new PublicApiMarket.MarketDerivative(new KuCoinEnvironment(futuresUrl))));
            this.vendor = new PublicApiClientAdapter(list.ToArray());
        }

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
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => this.vendor.GetAccounts(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => this.vendor.GetCryptoAssetBalances(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => this.vendor.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => this.vendor.GetSymbolTypes(token);

    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        // As the wrapper: the wallet asset is added when no asset has its id.
        var list = this.vendor.GetAssets(token).ToList();
        if (this.credentials != null && list.All(a => a.Id != this.credentials.Id))
            list.Add(this.credentials.ToMessageAsset());
        return list;
    }

    public override IList<MessageExchange> GetExchanges(CancellationToken token) => this.vendor.GetExchanges(token);
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => this.vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this.vendor.GetPendingOrders(token);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => this.vendor.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => this.vendor.CancelOrder(parameters);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => this.vendor.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => this.vendor.UnSubscribeSymbol(parameters);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => this.vendor.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => this.vendor.LoadHistory(requestParameters);
}
