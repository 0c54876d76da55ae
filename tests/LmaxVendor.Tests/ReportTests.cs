using Com.Lmax.Api;
using Com.Lmax.Api.Order;
using LMAXVendor;
using LmaxServer;
using TradingPlatform.BusinessLayer;

namespace LmaxVendor.Tests;

/// <summary>
/// The vendor's report builders under the names GenerateReport calls (낗냲), behind the integrity guard as the other
/// tests: the Expense report of a connection without FIX sessions reads no FIX trades; over FIX it lists the broker's fills.
/// </summary>
[Collection(LmaxCollection.Name)]
public sealed class ReportTests
{
    private readonly LmaxFixture fixture;

    public ReportTests(LmaxFixture fixture) => this.fixture = fixture;

    private static ReportRequestParameters Request(int id, DateTime from, DateTime to) => new()
    {
        ReportType = new ReportType
        {
            Id = id,
            Parameters = new List<SettingItem> { new SettingItemDateTime(a.w.냊(), from), new SettingItemDateTime(a.w.냛(), to) }
        }
    };

    [Fact]
    public void ExpenseReport_IsBuiltWithTheChargeColumns()
    {
        var charges = new Dictionary<string, Dictionary<double, double>>();
        Report report = 낗.낗냲.낿(Request(3, DateTime.UtcNow.AddDays(-10), DateTime.UtcNow), fixture.Client, LmaxFixture.User, charges);

        Assert.NotNull(report);
        Assert.Equal(12, report.Columns.Count);
        Assert.Equal(ComparingType.DateTime, report.Columns[0].ValueType);
        Assert.Empty(report.Rows);
    }

    /// <summary>A client connected with FIX sessions (NET_AND_FIX) to the broker's FIX gateway, its instruments listed.</summary>
    private void OverFix(Action<LmaxClient> test)
    {
        using var gateway = new LmaxFixGateway(fixture.Broker, LmaxFixture.User, LmaxFixture.Password);
        LMAXFixClient.ORDER_DEMO_HOST = LMAXFixClient.MARKET_DEMO_HOST = "127.0.0.1";
        LMAXFixClient.PORT = gateway.Port;
        LMAXFixClient.SSL_ENABLE = false;
        var client = new LmaxClient();
        string error = null;
        Assert.True(client.Connect(LmaxFixture.User, LmaxFixture.Password, LmaxClientConnectionType.NET_AND_FIX, ref error, true, CancellationToken.None), error);
        try
        {
            client.GetInstruments(); // as the vendor lists its symbols after connecting
            test(client);
        }
        finally
        {
            client.Disconnect();
        }
    }

    private string Sell(LmaxClient client, string instructionId, decimal quantity)
    {
        fixture.Broker.SetPrice(LmaxFixture.GbpUsd, 1.3000m, 1.3004m, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds());
        Assert.True(client.PlaceOrder(new MarketOrderSpecification(instructionId, LmaxFixture.GbpUsd, -quantity, Com.Lmax.Api.TimeInForce.ImmediateOrCancel, null, null), out string orderId), orderId);
        return orderId;
    }

    [Fact]
    public void ExpenseReport_OverFix_ListsTheBrokersFills() => OverFix(client =>
    {
        string orderId = Sell(client, "5001", 3m);
        DateTime from = DateTime.UtcNow.AddDays(-10), to = DateTime.UtcNow.AddMinutes(1);

        Report report = 낗.낗냲.낿(Request(3, from, to), client, LmaxFixture.User, null);

        var fills = fixture.Broker.FillsBetween(from, to);
        Assert.Contains(fills, f => f.Execution.Order.OrderId == orderId);
        Assert.Equal(8, report.Columns.Count);
        Assert.Equal(fills.Select(f => (f.Execution.Order.OrderId, (double)Math.Abs(f.Execution.Quantity), f.Execution.Price, f.Execution.Quantity > 0 ? a.w.낒낽() : a.w.낒낦())),
            report.Rows.Select(r => ((string)r.Cells[6].Value, (double)r.Cells[3].Value, (decimal)r.Cells[4].Value, (string)r.Cells[5].Value)));
        Assert.Equal("GBP/USD", report.Rows.Single(r => (string)r.Cells[6].Value == orderId).Cells[7].Value);
    });

    [Fact]
    public void TradesReport_OverFix_ChargesEachFillTheCommissionOnItsNotional() => OverFix(client =>
    {
        // The trades report (GenerateReport 99) through the vendor's site helpers: the account statement (the charges) is
        // read from the signed-out site first, then the FIX trades get their commission columns.
        string orderId = Sell(client, "5101", 4m);
        DateTime from = DateTime.UtcNow.AddHours(-1), to = DateTime.UtcNow.AddMinutes(1);

        Report report = 낗.낗냲.낿(Request(99, from, to), client, new 낗.낗낞(), new 낗.낗냅(), LmaxFixture.User);

        Assert.Equal(12, report.Columns.Count);
        var row = report.Rows.Single(r => (string)r.Cells[6].Value == orderId);
        // 0.25 per 10,000 of 4 lots x 10,000 x 1.3000 (the bid the sell filled at)
        Assert.Equal(-0.25 * 4 * 10000 * 1.3 / 10000, (double)row.Cells[10].Value, 9);
        Assert.Equal(fixture.Broker.FillsBetween(from, to).Length, report.Rows.Count);
    });
}
