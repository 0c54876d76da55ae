using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace MelviRio.Tests;

/// <summary>
/// The part's trading side behind MelviRio's integrity guard, as MelviRio.Connect builds it after the guard: the login
/// (FeedAuthManager, pointed at the stub by SettingsNames.AuthUrl), the wire client of the login (FeedTradingAccessor) and the trading vendor
/// registered for it (FeedTradingVendor, the part's ProtoVendor); the core's calls are forwarded to it. The symbol list, which the
/// part takes from 070's dxFeed vendor (stopped at its own guard), is one futures symbol given here.
/// </summary>
public sealed class BehindGuardMelviRio : Vendor
{
    public const string VENDOR_NAME = "MelviRio (behind its guard)";
    public const string SYMBOL = "/ESZ26";
    public const string USER = "User";
    public const string PASSWORD = "Password";

    private 낗.FeedTradingVendor vendor;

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
        var login = new 낗.FeedAuthManager().낿(settings.GetValue<string>(new[] { USER }), settings.GetValue<string>(new[] { PASSWORD }), 낗.FeedConnectionType.Demo, parameters.CancellationToken);
        if (!login.IsSuccess)
            return ConnectionResult.CreateFail(login.Message);
        vendor = new 낗.FeedTradingVendor(new 낗.FeedTradingAccessor(login, "test", false), null);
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
    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => vendor.ModifyOrder(parameters);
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

/// <summary>
/// The part's market-data side behind 070's integrity guard: MelviRio's login (FeedAuthManager, pointed at the stub by
/// SettingsNames.AuthUrl), then what MelviRioDataVendor does with its token after that guard: the
/// same token-path settings (the login's token, its allowed exchanges, the environment) given to 070's
/// DxFeedRealVendor, whose messages it re-raises and to which it forwards the core's calls.
/// </summary>
public sealed class BehindGuardMelviRioData : Vendor
{
    public const string VENDOR_NAME = "MelviRio data (behind its guard)";

    private global::DxFeedVendor.DxFeedRealVendor inner;

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardMelviRioData).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem> { new SettingItemString(BehindGuardMelviRio.USER, string.Empty), new SettingItemPassword(BehindGuardMelviRio.PASSWORD, new PasswordHolder(string.Empty)) }
    };

    public static Connection CreateConnection(string user, string password)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem> { new SettingItemString(BehindGuardMelviRio.USER, user), new SettingItemPassword(BehindGuardMelviRio.PASSWORD, new PasswordHolder(password)) };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        var login = new 낗.FeedAuthManager().낿(settings.GetValue<string>(new[] { BehindGuardMelviRio.USER }), settings.GetValue<string>(new[] { BehindGuardMelviRio.PASSWORD }), 낗.FeedConnectionType.Demo, parameters.CancellationToken);
        if (!login.IsSuccess)
            return ConnectionResult.CreateFail(login.Message);
        var feedSettings = new List<SettingItem>
        {
            new SettingItemGroup(global::MelviRio.SettingsNames.ConnectionSettings, new List<SettingItem>
            {
                new SettingItemSelectorLocalized(CONNECTION, new SelectItem(CONNECTION_REAL, CONNECTION_REAL), new List<SelectItem>()),
                new SettingItemString(global::MelviRio.SettingsNames.Token, login.AuthInfo.Token),
                new SettingItemSelector(global::MelviRio.SettingsNames.AvailableExchanges, string.Empty, login.AuthInfo.Details.SelectMany(t => t.Split(';'))),
                new SettingItemString(global::MelviRio.SettingsNames.EnvironmentNodeName, CONNECTION_DEMO)
            })
        };
        inner = new global::DxFeedVendor.DxFeedRealVendor();
        inner.NewMessage += PushMessage;
        return inner.Connect(new ConnectRequestParameters(feedSettings));
    }

    public override void Disconnect() => inner?.Disconnect();
    public override PingResult Ping() => inner.Ping();
    public override IList<MessageRule> GetRules(CancellationToken token) => inner.GetRules(token);
    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => inner.GetSymbols(token);
    public override IList<MessageExchange> GetExchanges(CancellationToken token) => inner.GetExchanges(token);
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => inner.SubscribeSymbol(parameters);
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => inner.UnSubscribeSymbol(parameters);
}
