using ExchangeServers;
using TradingPlatform.BusinessLayer;
using WooXVendor;
using WooXVendor.Common;
using Connection = TradingPlatform.BusinessLayer.Connection;

namespace WooXVendorTests;

/// <summary>
/// One replacement WOO X exchange for all tests (a spot and a perpetual BTC instrument, BTC and USDT tokens, held
/// trades for history, a book for the order book request), the core initialized from the output folder (which holds
/// the vendor part) and one connected connection made from the connection the vendor lists.
/// </summary>
public sealed class WooXFixture : IDisposable
{
    public const string Spot = "SPOT_BTC_USDT";
    public const string Perp = "PERP_BTC_USDT";
    public static readonly DateTime HistoryStart = new(2024, 3, 4, 10, 0, 0, DateTimeKind.Utc);

    /// <summary>The vendor's own wire names (its string tables), which the server speaks.</summary>
    public static readonly WooXProtocol Protocol = new()
    {
        SymbolsPath = StringTable.SymbolsPath(),
        AssetsPath = StringTable.AssetsPath(),
        KlineHistoryPath = StringTable.KlineHistoryPath(),
        TradeHistoryPath = StringTable.TradeHistoryPath(),
        SymbolParam = StringTable.SymbolParam(),
        TypeParam = StringTable.TypeParam(),
        StartTimeParam = StringTable.StartTimeParam(),
        EndTimeParam = StringTable.EndTimeParam(),
        PageParam = StringTable.PageParam(),
        SizeParam = StringTable.SizeParam(),
        IdKey = Constants.S30,
        // the part's stream request (WooXWebSocketRequest) names its id "id"; the adapter reads the answer's under IdKey
        RequestIdKey = "id",
        DataKey = Constants.S31,
        TimestampKey = Constants.S16,
        SubscribeEvent = Constants.S28,
        UnsubscribeEvent = Constants.S29,
        RequestEvent = StringTable.RequestEvent(),
        ReplyEvent = Constants.S14,
        OrderBookRequestType = StringTable.OrderBookRequestType(),
        TopicSeparator = StringTable.TopicSeparator(),
        TradeTopic = StringTable.TradeTopic(),
        TickerTopic = StringTable.TickerTopic(),
        OrderBookTopic = StringTable.OrderBookTopic(),
        QuoteTopic = StringTable.QuoteTopic(),
        AccountInfoPath = StringTable.AccountInfoPath(),
        BalancesPath = StringTable.BalancesPath(),
        OrdersPath = StringTable.OrdersPath(),
        OrderPath = StringTable.OrderPath(),
        AlgoOrdersPath = StringTable.AlgoOrdersPath(),
        AlgoOrderPath = StringTable.AlgoOrderPath(),
        PositionsPath = StringTable.PositionsPath(),
        TradesPath = StringTable.TradesPath(),
        TickersPath = StringTable.TickersPath(),
        AccountModePath = StringTable.AccountModePath(),
        PositionModePath = StringTable.PositionModePath(),
        LeveragePath = StringTable.LeveragePath(),
        StatusParam = StringTable.StatusParam(),
        OrderIdParam = StringTable.OrderIdParam()
    };

    public WooXServer Server { get; } = new(Protocol);
    public Connection Connection { get; }

    public WooXFixture()
    {
        Server.AddSymbol(Spot, 0.1, 0.0001, 0.0001, 100);
        Server.AddSymbol(Perp, 0.5, 0.001, 0.001, 50);
        Server.AddSymbol("PERP_ETH_USDT", 0.01, 0.01, 0.01, 500);
        Server.AddToken("BTC", 8);
        Server.AddToken("USDT", 6);
        // the account of the keys the connection uses
        Server.AddApiKey("key-1", "secret-1");
        Server.SetBalance("BTC", 2);
        Server.SetBalance("USDT", 10000);
        Server.AddTrade(Spot, HistoryStart.AddSeconds(5), 100, 1, true);
        Server.AddTrade(Spot, HistoryStart.AddSeconds(30), 104, 2, false);
        Server.AddTrade(Spot, HistoryStart.AddSeconds(30), 102, 1, true);
        Server.AddTrade(Spot, HistoryStart.AddSeconds(70), 101, 3, false);

        Core.Instance.Initialize();
        Connection = CreateConnection("app-1", "key-1", "secret-1");
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A connection of the listed WOO X connection with the user's keys and the server's addresses (the fixture's server unless given).</summary>
    public Connection CreateConnection(string applicationId, string apiKey, string secret, WooXServer server = null)
    {
        server ??= Server;
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == Resources.VendorName);
        var settings = global::WooXVendor.WooXVendor.GetVendorMetaData().GetConnectionParameters();
        settings.GetItemByPath(Resources.ConnectionParametersInfo, Resources.ApplicationIdKey).Value = applicationId;
        settings.GetItemByPath(Resources.ConnectionParametersInfo, Resources.ApiKeyKey).Value = apiKey;
        settings.GetItemByPath(Resources.ConnectionParametersInfo, Resources.SecretKey).Value = new PasswordHolder(secret);
        settings.Add(new SettingItemString("RestAPI", server.RestUrl));
        settings.Add(new SettingItemString("HistoricalKlineRestAPI", server.RestUrl));
        settings.Add(new SettingItemString("MarketWs", server.StreamUrl));
        settings.Add(new SettingItemString("TradingWs", server.PrivateStreamUrl));
        return Core.Instance.Connections.CreateConnection(new ConnectionInfo
        {
            Name = info.Name + " " + Guid.NewGuid().ToString("N"),
            VendorName = info.VendorName,
            ConnectionId = info.ConnectionId,
            VendorAssembly = info.VendorAssembly,
            Settings = settings
        });
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class WooXCollection : ICollectionFixture<WooXFixture>
{
    public const string Name = "WooX";
}
