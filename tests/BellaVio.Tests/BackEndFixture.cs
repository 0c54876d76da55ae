using Trade = BellaVioServer.Trade;
using BellaVioServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BellaVio.Tests;

/// <summary>
/// One replacement back-end for all tests (the CME group ES with two futures and a spread, two options on ESH7; quotes, depth and
/// trades of ESH7), the core initialized, and one connected market-data vendor of the part, built as the public
/// vendor's Connect builds it, with the server's address and port.
/// </summary>
public sealed class BackEndFixture : IDisposable
{
    public const string AccessKey = "key-1";
    public const string Password = "secret-1";
    public static readonly DateTime HistoryStart = new(2025, 3, 3, 15, 0, 0, DateTimeKind.Utc);

    public BackEnd Server { get; } = new(AccessKey, Password);
    internal NativeClient.TraderVendor Vendor { get; }
    public List<Message> Messages { get; } = new();

    public BackEndFixture()
    {
        Server.Definitions["CME:ESH7"] = new Definition { Exchange = "CME", BaseSymbol = "ESH7", Group = "ES", Description = "E-mini S&P 500 Future", MaturityMonth = "March", MaturityYear = "2027", Expiration = new DateTime(2027, 3, 19, 0, 0, 0, DateTimeKind.Utc) };
        Server.Definitions["CME:ESM7"] = new Definition { Exchange = "CME", BaseSymbol = "ESM7", Group = "ES", Description = "E-mini S&P 500 Future", MaturityMonth = "June", MaturityYear = "2027", Expiration = new DateTime(2027, 6, 18, 0, 0, 0, DateTimeKind.Utc) };
        Server.Definitions["CME:ESH7-ESM7"] = new Definition { Exchange = "CME", BaseSymbol = "ESH7-ESM7", Group = "ES", Description = "E-mini S&P 500 Futures Spread", IsSpread = true };
        foreach (var (name, strike) in new[] { ("ESH7.C5000", 5000d), ("ESH7.P4900", 4900d) })
            Server.Definitions["CME:" + name] = new Definition { Exchange = "CME", BaseSymbol = name, Group = "EW1", Description = "E-mini S&P 500 Option", UnderlyingSymbol = "ESH7", StrikePrice = strike, MaturityMonth = "March", MaturityYear = "2027" };
        Server.Quotes["CME:ESH7"] = new Newtonsoft.Json.Linq.JObject
        {
            ["EXCH_SYM"] = "CME:ESH7", ["BID"] = 5000.25, ["BID_SIZE"] = 3, ["ASK"] = 5000.5, ["ASK_SIZE"] = 4, ["LAST"] = 5000.5, ["SIZE"] = 1,
            ["OPEN"] = 4990, ["HIGH"] = 5010, ["LOW"] = 4985, ["CHANGE"] = 10.5, ["TOTAL_VOLUME"] = 1200, ["TRADE_DATE_TIME"] = new DateTimeOffset(HistoryStart).ToUnixTimeMilliseconds()
        };
        Server.Depth["CME:ESH7"] = new List<DepthRow> { new("1", 1, 5000.25, 3), new("2", 1, 5000.5, 4) };
        Server.Trades["CME:ESH7"] = new List<Trade>
        {
            new("CME:ESH7", HistoryStart.AddSeconds(10), 5000, 2, "BUY", "t1"),
            new("CME:ESH7", HistoryStart.AddSeconds(40), 5002, 1, "SELL", "t2"),
            new("CME:ESH7", HistoryStart.AddSeconds(40), 5001, 3, "BUY", "t3"),
            new("CME:ESH7", HistoryStart.AddSeconds(65), 5001.5, 1, "BUY", "t4")
        };
        // The client's bar labels are hidden strings: the server is told which marker names which field.
        foreach (var (field, label) in new[] { ("Volume", "{넆}"), ("Low", "{냨}"), ("Ticks", "{냺}"), ("High", "{낳}"), ("Close", "{냈}"), ("Open", "{낛}") })
            Server.IndicatorLabels[field] = label;
        낒.ExchangeGroups.FuturesGroups["CME"] = new[] { "ES" };
        TradingSetup.Serve(Server, AccessKey);

        Core.Instance.Initialize();
        Vendor = Create(AccessKey, Password);
        Vendor.NewMessage += (_, e) => { lock (Messages) Messages.Add(e.Message); };
        var result = Vendor.Connect(new ConnectRequestParameters(new List<SettingItem>()));
        Assert.True(result.State == ConnectionState.Connected, result.Message);
        Vendor.OnConnected(CancellationToken.None);
    }

    internal NativeClient.TraderVendor Create(string key, string password)
        => new(new NativeClient.Client(new NativeClient.ClientSettings(key, password, "127.0.0.1", "endpoint", "demo-account", Server.Port, false)));

    public T[] Received<T>() where T : Message
    {
        lock (Messages)
            return Messages.OfType<T>().ToArray();
    }

    public void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Vendor.Disconnect();
        Server.DisposeAsync().AsTask().GetAwaiter().GetResult();
    }
}

[CollectionDefinition(Name)]
public sealed class BackEndCollection : ICollectionFixture<BackEndFixture>
{
    public const string Name = "BellaVio";
}
