using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CoinbaseProVendor.Tests;

/// <summary>
/// Lists a connection for the part's public CoinbaseVendor, whose own GetVendorMetaData names no vendor and no
/// connection. On Connect it creates the part's CoinbaseVendor as the core creates vendors (by its type, non-public
/// constructors allowed) and forwards every call the core makes, and every message the vendor pushes.
/// </summary>
public sealed class ListedCoinbaseVendor : Vendor
{
    public const string VENDOR_NAME = "Coinbase Pro (listed for tests)";

    private Vendor vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(ListedCoinbaseVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty, groupName: VENDOR_NAME) }
    };

    public static Connection CreateConnection()
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>();
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        vendor = (Vendor)Activator.CreateInstance(typeof(global::CoinbaseProVendor.CoinbaseVendor), nonPublic: true);
        vendor.NewMessage += OnInnerMessage;
        return vendor.Connect(parameters);
    }

    private void OnInnerMessage(object sender, VendorEventArgs e) => PushMessage(e.Message);

    public override void OnConnected(CancellationToken token) => vendor.OnConnected(token);

    public override void Disconnect()
    {
        vendor.Disconnect();
        vendor.NewMessage -= OnInnerMessage;
    }

    public override PingResult Ping() => vendor.Ping();
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => vendor.GetAccounts(token);
    public override IList<MessageRule> GetRules(CancellationToken token) => vendor.GetRules(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => vendor.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => vendor.GetSymbolTypes(token);
    public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor.GetAssets(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => vendor.GetExchanges(token);
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => vendor.GetCryptoAssetBalances(token);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => vendor.GetHistoryMetadata(token);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => vendor.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => vendor.UnSubscribeSymbol(parameters);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters) => vendor.LoadHistory(parameters);
}
