using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace MelviRio.Tests;

/// <summary>
/// The part's trading side behind MelviRio's integrity guard, as MelviRio.Connect builds it after the guard: the login
/// (낗냦, pointed at the stub by SettingsNames.AuthUrl), the wire client of the login (낗낼) and the trading vendor
/// registered for it (낗냔, the part's ProtoVendor); the core's calls are forwarded to it. The symbol list, which the
/// part takes from 070's dxFeed vendor (stopped at its own guard), is one futures symbol given here.
/// </summary>
public sealed class BehindGuardMelviRio : Vendor
{
    public const string VENDOR_NAME = "MelviRio (behind its guard)";
    public const string SYMBOL = "/ESZ26";
    public const string USER = "User";
    public const string PASSWORD = "Password";

    private 낗.낗냔 vendor;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardMelviRio).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem> { new SettingItemString(USER, string.Empty), new SettingItemPassword(PASSWORD, new PasswordHolder(string.Empty)) }
    };

    public static Connection CreateConnection(string user, string password)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem> { new SettingItemString(USER, user), new SettingItemPassword(PASSWORD, new PasswordHolder(password)) };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var login = new 낗.낗냦().낿(settings.GetValue<string>(new[] { USER }), settings.GetValue<string>(new[] { PASSWORD }), 낗.낗넆.Demo, parameters.CancellationToken);
        if (!login.IsSuccess)
            return ConnectionResult.CreateFail(login.Message);
        vendor = new 낗.낗냔(new 낗.낗낼(login, "test", false), null);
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
    public override IList<MessageAsset> GetAssets(CancellationToken token) => vendor.GetAssets(token);
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => vendor.GetAllowedOrderTypes(token);
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => vendor.GetPendingOrders(token);
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => vendor.GetPositions(token);
    public override PnL CalculatePnL(PnLRequestParameters parameters) => vendor.CalculatePnL(parameters);
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => vendor.PlaceOrder(parameters);
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => vendor.CancelOrder(parameters);
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => vendor.ClosePosition(parameters);

    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => new List<MessageSymbol>
    {
        new(SYMBOL)
        {
            Name = SYMBOL, SymbolType = SymbolType.Futures, HistoryType = HistoryType.Last, QuotingCurrencyAssetID = "USD",
            QuotingType = SymbolQuotingType.TickCost, VariableTickList = new List<VariableTick> { new(0.25, 12.5, null) }
        }
    };
}
