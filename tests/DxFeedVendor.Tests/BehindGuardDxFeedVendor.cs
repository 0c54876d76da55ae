using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DxFeedVendor.Tests;

/// <summary>
/// The part's DxFeedVendor behind its integrity guard. DxFeedVendor's static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process when they are not signed, as in this build. This
/// vendor does what DxFeedVendor does after the guard for a Real connection: it creates the part's DxFeedRealVendor,
/// re-raises its messages and forwards the calls to it.
/// </summary>
public sealed class BehindGuardDxFeedVendor : Vendor
{
    public const string VENDOR_NAME = "dxFeed (behind its guard)";

    private DxFeedRealVendor inner;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardDxFeedVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem>()
    };

    /// <summary>A connection with the settings DxFeedRealVendor reads: login path, authorization endpoint, data server.</summary>
    public static Connection CreateConnection(string endpoint, string dataServer, string login, string password)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>
        {
            new SettingItemGroup("ConnectionGroup", new List<SettingItem>
            {
                new SettingItemString(LOGIN_PARAMETER_USER, login),
                new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder(password)),
            }),
            new SettingItemGroup("AdditionalParametersGroup", new List<SettingItem>
            {
                new SettingItemString("Authorization endpoint", endpoint),
                new SettingItemString("Connection data server", dataServer),
            }),
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        inner = new DxFeedRealVendor();
        inner.NewMessage += PushMessage;
        return inner.Connect(parameters);
    }

    public override void Disconnect() => inner?.Disconnect();
    public override PingResult Ping() => inner.Ping();
    public override IList<MessageRule> GetRules(CancellationToken token) => inner.GetRules(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => inner.GetSymbols(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => inner.GetExchanges(token);
    public override IList<MessageSessionsContainer> GetSessions(CancellationToken token) => inner.GetSessions(token);
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters) => inner.GetNonFixedSymbol(requestParameters);
    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => inner.SearchSymbols(requestParameters);
    public override bool AllowNonFixedList => inner?.AllowNonFixedList ?? false;
    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => inner.GetHistoryMetadata(token);
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => inner.LoadHistory(requestParameters);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => inner.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => inner.UnSubscribeSymbol(parameters);
    public override void SendCustomRequest(RequestParameters parameters) => inner.SendCustomRequest(parameters);
}
