using System.Net.Http.Headers;
using System.Reflection;
using OandaV20Vendor.OandaAPIWrapper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace WeltenoVendors.Tests;

/// <summary>
/// 035's Oanda vendor behind the multi-asset licence check its Connect begins with (the licence stand-in refuses).
/// Connect does what OandaV20Vendor.Connect does after that check (the practice credentials from the token setting,
/// the REST client with its bearer token and RFC3339 header) on a part's OandaV20Vendor, whose every other job this
/// vendor hands to it, and whose messages it passes on; the core drives it as it drives the part's vendor.
/// </summary>
public sealed class BehindLicenceOandaVendor : Vendor
{
    public const string VENDOR_NAME = "Oanda (behind its licence check)";
    public const string TOKEN = "Access Token";
    private readonly global::OandaV20Vendor.OandaV20Vendor inner = new();

    public BehindLicenceOandaVendor() => inner.NewMessage += (_, e) => PushMessage(e.Message);

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindLicenceOandaVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem> { new SettingItemPassword(TOKEN, new PasswordHolder(string.Empty)) }
    };

    public static Connection CreateConnection(string token)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem> { new SettingItemPassword(TOKEN, new PasswordHolder(token)) };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var token = parameters.ConnectionSettings.GetValue<PasswordHolder>(new[] { TOKEN })?.Password;
        if (string.IsNullOrEmpty(token))
            return ConnectionResult.CreateFail("Token is empty");
        var credentials = new Credentials(EEnvironment.Practice, token);
        var httpClient = new HttpClient { BaseAddress = new Uri(credentials.RestUri) };
        httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", credentials.AccessToken);
        httpClient.DefaultRequestHeaders.Add("Accept-Datetime-Format", "RFC3339");
        Set("currentCredantials", credentials);
        Set("httpClient", httpClient);
        return ConnectionResult.CreateSuccess();
    }

    private void Set(string field, object value)
        => typeof(global::OandaV20Vendor.OandaV20Vendor).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(inner, value);

    public override void OnConnected(CancellationToken token) => inner.OnConnected(token);
    public override void Disconnect() => inner.Disconnect();
    public override IList<MessageAccount> GetAccounts(CancellationToken token) => inner.GetAccounts(token);
    public override IList<MessageRule> GetRules(CancellationToken token) => inner.GetRules(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => inner.GetSymbols(token);
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => inner.GetSymbolTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => inner.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => inner.GetPositions(token);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => inner.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => inner.UnSubscribeSymbol(parameters);
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => inner.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters) => inner.LoadHistory(parameters);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => inner.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => inner.CancelOrder(parameters);
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => inner.ClosePosition(parameters);
    public override PnL CalculatePnL(PnLRequestParameters parameters) => inner.CalculatePnL(parameters);
}
