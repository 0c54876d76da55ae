using DdfplusServer;
using TradingPlatform.BusinessLayer;

namespace JaldeNor.Tests;

/// <summary>
/// One replacement web-services and stream server for all tests (user "trader"; allowed exchanges CME and NYSE; the
/// future ESZ4 and the share IBM, the future NQZ4 on an exchange the user doesn't list; ES option series; ESZ4 trades
/// for history, in the exchange's Central time), the core initialized from the output folder (which holds the vendor
/// part), the client's hosts and the ddfplus default endpoint pointed at the server, and one connected connection.
/// </summary>
public sealed class JaldeNorFixture : IDisposable
{
    public static readonly DateTime HistoryStart = new(2024, 3, 4, 9, 0, 0); // Central time: 15:00 UTC

    public DdfplusTestServer Server { get; } = new("trader", "secret");
    public Connection Connection { get; }
    public string CacheFolder { get; } = Path.Combine(Path.GetTempPath(), "jaldenor-tests-" + Guid.NewGuid().ToString("N"));

    public JaldeNorFixture()
    {
        Server.AllowedExchanges.AddRange(new[] { "CME", "NYSE" });
        Server.AddInstrument("CME", "ESZ4", "FFICSX", "E-mini S&P 500", "M", expirationCode: "Z4", expire: "20241220");
        Server.AddInstrument("NYSE", "IBM", "ESVUFR", "IBM", "N", tickMultiplier: "A", tickDenominator: 1, dollarsPerPoint: 1, timezone: "EasternTime");
        Server.AddInstrument("COMEX", "NQZ4", "FFICSX", "E-mini Nasdaq", "M", expirationCode: "Z4");
        Server.AddOptionSerie("ES", "ESZ4 Dec", "20241220", "ESZ4", ("ESZ4|5100P", 5100, true), ("ESZ4|5000C", 5000, false));
        Server.AddTrade("ESZ4", HistoryStart.AddSeconds(10), 5000, 1);
        Server.AddTrade("ESZ4", HistoryStart.AddSeconds(70), 5004, 2);
        Server.AddTrade("ESZ4", HistoryStart.AddMinutes(6), 4998, 3);
        Server.AddTrade("ESZ4", HistoryStart.AddDays(1), 5010, 4);

        Barchart_WebServices_API.LoginServer = Server.HttpUrl;
        Barchart_WebServices_API.ExtrasServer = Server.HttpUrl;
        ddfplus.Connection.DefaultPort = Server.Port;
        BehindGuardJaldeNor.User = "trader";
        BehindGuardJaldeNor.Password = "secret";
        BehindGuardJaldeNor.CacheFolder = CacheFolder;

        Core.Instance.Initialize();
        Connection = BehindGuardJaldeNor.CreateConnection();
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
        if (Directory.Exists(CacheFolder))
            Directory.Delete(CacheFolder, true);
    }
}

[CollectionDefinition(Name)]
public sealed class JaldeNorCollection : ICollectionFixture<JaldeNorFixture>
{
    public const string Name = "JaldeNor";
}
