using BellaVioServer;

namespace BellaVio.Tests;

/// <summary>What the back-end needs to serve the part's trading side: the account of the login and which marker names what.</summary>
internal static class TradingSetup
{
    public const double Cash = 100_000;

    /// <summary>
    /// The client's message names, strategy properties, parameter keys and value wrappers are hidden strings: the
    /// server is told which marker (the accessor's name) names which.
    /// </summary>
    public static void Serve(BackEnd server, string account)
    {
        server.Accounts[account] = new Balance { Account = account, CashBalance = Cash, NetLiquidity = Cash };
        server.AccountLinks[account] = "https://127.0.0.1/statements/" + account;
        foreach (var (name, marker) in new[]
        {
            ("StrategyIdRange", "{낭낭}"), ("Positions", "{낭낒}"), ("AccountLink", "{낭낿}"),
            ("BalancePush", "{낒낝}"), ("FillsPush", "{낒낹}"), ("StrategyPush", "{낒내}"), ("PositionsPush", "{낒낯}"),
            ("OrderIdProperty", "{냹}"), ("FillQuantityProperty", "{낥}"), ("FillPriceProperty", "{넉}"), ("DoneProperty", "{낒넊}"),
            ("Kind", "{낒냅}"), ("Symbol", "{낭낤}"), ("Account", "{낭난}"), ("OrderType", "{낭낖}"), ("Side", "{낭넃}"),
            ("Price", "{낭냔}"), ("TriggerPrice", "{낭냦}"), ("Quantity", "{낭냳}"), ("Duration", "{낭넋}")
        })
            server.TradingNames[name] = marker;
        server.ValueWraps.AddRange(new[] { "{낭냭}", "{낭너}", "{낭낔}", "{낭냠}", "{낭냩}" });
    }
}
