using LorneRixServer;

namespace LorneRix.Tests;

/// <summary>
/// One replacement broker for the tests: exchanges CME and CBOT, the E-mini S&amp;P (two contract months) and corn, a
/// book and trade history of the March contract, and one account. Each test connects its own client.
/// </summary>
public sealed class BrokerFixture : IDisposable
{
    public const string Firm = "FIRM1", User = "trader", Password = "secret";
    public const string Es = "XCME_Ep ES (H25)";
    public static readonly DateTime HistoryStartCst = new(2025, 1, 6, 9, 0, 0);

    public LorneRixTestServer Server { get; } = new(Firm, User, Password);

    public BrokerFixture()
    {
        Server.AddExchange("CME");
        Server.AddExchange("CBOT");
        var es = Server.AddMarket("CME", "ES", Es, "E-mini S&P 500 Mar25", 20250300);
        es.Bids.Add((5000.00m, 3)); es.Bids.Add((4999.75m, 5));
        es.Offers.Add((5000.25m, 2)); es.Offers.Add((5000.50m, 4));
        Server.AddMarket("CME", "ES", "XCME_Ep ES (M25)", "E-mini S&P 500 Jun25", 20250600);
        Server.AddMarket("CBOT", "ZC", "XCBT_C ZC (H25)", "Corn Mar25", 20250300);
        Server.AddTrade(Es, HistoryStartCst.AddSeconds(10), 5000.00m, 1, "Buy");
        Server.AddTrade(Es, HistoryStartCst.AddSeconds(40), 5001.00m, 2, "Sell");
        Server.AddTrade(Es, HistoryStartCst.AddSeconds(70), 4999.50m, 3, "Buy");
        Server.AddTrade(Es, HistoryStartCst.AddMinutes(10), 5002.00m, 1, "Buy");
        Server.AddAccount("ACC1", "Demo account", 50000);

        ValvatixEnvironment.DemoRestUrl = Server.RestUrl;
        ValvatixEnvironment.DemoWebSocketUrl = Server.WebSocketUrl;
    }

    internal ValvatixClient Connect(out string error)
    {
        // WebSocket4Net now and then never opens a loopback socket (the client then waits its 60 s): a connection not
        // made in 15 s is made again.
        error = null;
        for (var attempt = 0; attempt < 3; attempt++)
        {
            var client = new ValvatixClient(Firm, User, Password, ValvatixEnvironment.Demo());
            using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(15));
            if (client.TestConnection(timeout.Token, out error))
                return client;
            client.Close();
        }
        return null;
    }

    /// <summary>Sets the March contract's book as it was at the start (tests that read or trade against it begin so).</summary>
    public void ResetBook() => Server.PublishDepth(Es, new[] { (5000.00m, 3), (4999.75m, 5) }, new[] { (5000.25m, 2), (5000.50m, 4) });

    internal static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose() => Server.Dispose();
}

[CollectionDefinition(Name)]
public sealed class BrokerCollection : ICollectionFixture<BrokerFixture>
{
    public const string Name = "LorneRix broker";
}
