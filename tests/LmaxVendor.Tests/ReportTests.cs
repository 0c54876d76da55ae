using System.Globalization;
using Com.Lmax.Api;
using Com.Lmax.Api.Order;
using LMAXVendor;
using LmaxServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace LmaxVendor.Tests;

/// <summary>
/// The vendor's report builders (LMAXReport), as GenerateReport calls them, behind the integrity guard as the other
/// tests: the Expense report of a connection without FIX sessions reads no FIX trades; over FIX it lists the broker's fills.
/// The PnL, Margin and web Expense reports begin behind the browser window (no window here; the sites' addresses are
/// hidden): the signed-in sites' pages are the broker's exports of the range asked (stubs/LmaxServer), their record and
/// field separators the markers LmaxAccount.ParseCsv splits on (the real ones are hidden).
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
        Report report = LMAXReport.BuildFixTradesReport(Request(3, DateTime.UtcNow.AddDays(-10), DateTime.UtcNow), fixture.Client, LmaxFixture.User, charges);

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
            // The client closes its FIX sessions on a pool task, which looks them up by id in QuickFIX's process-wide
            // registry: closed after the next client of the login took the same ids, it logged that one out (its
            // trade capture then found no logon: a report with columns and no rows). Wait for them to close while
            // the gateway still answers the logout.
            Assert.True(SpinWait.SpinUntil(() => new[] { LmaxFixGateway.TradeCompId, LmaxFixGateway.MarketDataCompId }
                .All(server => QuickFix.Session.LookupSession(new QuickFix.SessionID("FIX.4.4", LmaxFixture.User, server)) == null), 60_000));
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

        Report report = LMAXReport.BuildFixTradesReport(Request(3, from, to), client, LmaxFixture.User, null);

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

        Report report = LMAXReport.BuildTradesReport(Request(99, from, to), client, new 낗.AccountSiteAccount(), new 낗.TradingSiteAccount(), LmaxFixture.User);

        Assert.Equal(12, report.Columns.Count);
        var row = report.Rows.Single(r => (string)r.Cells[6].Value == orderId);
        // 0.25 per 10,000 of 4 lots x 10,000 x 1.3000 (the bid the sell filled at)
        Assert.Equal(-0.25 * 4 * 10000 * 1.3 / 10000, (double)row.Cells[10].Value, 9);
        Assert.Equal(fixture.Broker.FillsBetween(from, to).Length, report.Rows.Count);
    });

    /// <summary>The trading site, signed in: its order history and account statement pages are the broker's exports of the report's range.</summary>
    private sealed class BrokerSite(LmaxBroker broker) : 낗.TradingSiteAccount
    {
        internal override string ReadReportPage(ReportRequestParameters parameters, string address)
        {
            var (from, to) = RangeOf(parameters);
            return address == a.w.낒냴()
                ? broker.AccountStatementCsv(from, to, Resource.활동, Resource.市场)
                : broker.OrderHistoryCsv(from, to, Resource.활동, Resource.市场);
        }
    }

    /// <summary>The account site, signed in: its statement is the broker's trade statement of the report's range, split as the part splits a page.</summary>
    private sealed class BrokerAccountSite(LmaxBroker broker) : 낗.AccountSiteAccount
    {
        internal override List<string[]> ReadAccountStatement(ReportRequestParameters parameters, out string error)
        {
            error = string.Empty;
            var (from, to) = RangeOf(parameters);
            return LmaxAccount.ParseCsv(broker.TradeStatementCsv(from, to, Resource.활동, Resource.钞));
        }
    }

    private static (DateTime From, DateTime To) RangeOf(ReportRequestParameters parameters) =>
        ((DateTime)parameters.ReportType.Settings.GetItemByName(a.w.냊()).Value, (DateTime)parameters.ReportType.Settings.GetItemByName(a.w.냛()).Value);

    /// <summary>
    /// A range from the start of a second (the exports show whole seconds) to a minute ahead, the second begun after
    /// the earlier tests' trades, so the range holds only the test's own.
    /// </summary>
    private static (DateTime From, DateTime To) Range()
    {
        long second = DateTime.UtcNow.Ticks / TimeSpan.TicksPerSecond;
        Assert.True(SpinWait.SpinUntil(() => DateTime.UtcNow.Ticks / TimeSpan.TicksPerSecond > second, 60_000));
        return (new DateTime((second + 1) * TimeSpan.TicksPerSecond, DateTimeKind.Utc), DateTime.UtcNow.AddMinutes(1));
    }

    /// <summary>A market buy, a sell at the bid (for <paramref name="prefix"/>1 and 2), then a limit sell placed and cancelled (3, 4).</summary>
    private void Trade(string prefix)
    {
        fixture.Broker.SetPrice(LmaxFixture.GbpUsd, 1.3000m, 1.3004m, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds());
        Assert.True(fixture.Client.PlaceOrder(new MarketOrderSpecification(prefix + "1", LmaxFixture.GbpUsd, 2m, Com.Lmax.Api.TimeInForce.ImmediateOrCancel, null, null), out string id), id);
        Assert.True(fixture.Client.PlaceOrder(new MarketOrderSpecification(prefix + "2", LmaxFixture.GbpUsd, -2m, Com.Lmax.Api.TimeInForce.ImmediateOrCancel, null, null), out id), id);
        Assert.True(fixture.Client.PlaceOrder(new LimitOrderSpecification(prefix + "3", LmaxFixture.GbpUsd, 1.35m, -1.5m, Com.Lmax.Api.TimeInForce.GoodTilCancelled, null, null), out id), id);
        Assert.True(fixture.Client.CancelOrder(new CancelOrderRequest(prefix + "4", LmaxFixture.GbpUsd, prefix + "3"), prefix + "4", out id), id);
    }

    [Fact]
    public void PnLReport_ListsTheOrdersOfTheSitesOrderHistory()
    {
        var (from, to) = Range();
        Trade("610");
        // The vendor's symbols of the instruments (its id, upper-case name, lot step and price step).
        var symbols = fixture.Client.GetInstruments().Select(i => (MessageSymbol)new MessageSymbol(i.Id.ToString())
        {
            Name = i.Name.ToUpperInvariant(), LotStep = (double)i.OrderBook.QuantityIncrement,
            VariableTickList = new List<VariableTick> { new VariableTick((double)i.OrderBook.PriceIncrement, 1.0) }
        }).ToList();

        Report report = LMAXReport.BuildOrdersHistoryReport(Request(1, from, to), new BrokerSite(fixture.Broker), symbols);

        var orders = fixture.Broker.OrdersBetween(from, to);
        Assert.Equal(new[] { "6101", "6102", "6103" }, orders.Select(o => o.Order.InstructionId));
        Assert.Equal(15, report.Columns.Count);
        Assert.Equal(orders.Select(o => (o.Order.OrderId, "GBP/USD", (double)Math.Abs(o.Order.Quantity), (double)(o.Order.LimitPrice ?? 0m), (double)o.Order.Commission)),
            report.Rows.Select(r => ((string)r.Cells[1].Value, (string)r.Cells[3].Value, (double)r.Cells[11].Value, (double)r.Cells[12].Value, (double)r.Cells[14].Value)));
        var sell = report.Rows[1];
        Assert.Equal(new DateTime(orders[1].Time.Ticks - orders[1].Time.Ticks % TimeSpan.TicksPerSecond), (DateTime)sell.Cells[0].Value);
        // 0.25 per 10,000 of 2 lots x 10,000 x 1.3000 (the bid the sell filled at), in the symbol's currency
        Assert.Equal(0.25 * 2 * 10000 * 1.3 / 10000, (double)sell.Cells[14].Value, 9);
        Assert.IsType<LmaxVendorFormattingDescription>(sell.Cells[14].FormattingDescription);
        Assert.Equal("2.0", sell.Cells[11].Text);
        Assert.Equal("1.35", report.Rows[2].Cells[12].Text);
    }

    [Fact]
    public void MarginReport_ListsTheSitesAccountStatement()
    {
        var (from, to) = Range();
        Trade("620");

        Report report = LMAXReport.BuildAccountStatementReport(Request(2, from, to), new BrokerSite(fixture.Broker), out var charges, false);

        var fills = fixture.Broker.FillsBetween(from, to);
        Assert.Equal(2, fills.Length);
        Assert.Empty(charges);
        Assert.Equal(new[] { ComparingType.DateTime, ComparingType.String, ComparingType.String, ComparingType.String, ComparingType.Double, ComparingType.Double },
            report.Columns.Select(c => c.ValueType));
        // and the loss the sell or buy that closed booked: (1.3000 - 1.3004) x 2 lots x 10,000
        Assert.Equal(fills.Select(f => ("Commission", (double)f.Commission, 0.0)).Append(("Realised Profit/Loss", 8.0, 0.0)),
            report.Rows.Select(r => ((string)r.Cells[1].Value, (double)r.Cells[4].Value, (double)r.Cells[5].Value)).OrderBy(r => r.Item1 != "Commission"));
        Assert.All(report.Rows, r => Assert.Equal(6, r.Cells.Count));
        Assert.Contains(fills[0].Execution.Order.OrderId, (string)report.Rows[0].Cells[2].Value);
    }

    [Fact]
    public void ExpenseReport_OverTheAccountSite_ListsTheBrokersFills()
    {
        var (from, to) = Range();
        Trade("630");
        fixture.Client.GetInstruments();

        Report report = LMAXReport.BuildCsvTradesReport(Request(3, from, to), new BrokerAccountSite(fixture.Broker), new 낗.TradingSiteAccount().PageCultureInfo, LmaxFixture.User, fixture.Client, null);

        var fills = fixture.Broker.FillsBetween(from, to);
        Assert.Equal(2, fills.Length);
        Assert.Equal(9, report.Columns.Count);
        Assert.Equal(fills.Select(f => (f.Execution.ExecutionId.ToString(CultureInfo.InvariantCulture), (double)f.Execution.Quantity, (double)f.Execution.Price,
                f.Execution.Quantity > 0 ? a.w.낒낽() : a.w.낒낦(), f.Execution.Order.OrderId, f.Execution.Order.InstructionId, "GBP/USD")),
            report.Rows.Select(r => ((string)r.Cells[2].Value, (double)r.Cells[3].Value, (double)r.Cells[4].Value, (string)r.Cells[5].Value,
                (string)r.Cells[6].Value, (string)r.Cells[7].Value, (string)r.Cells[8].Value)));
        Assert.Equal(LmaxFixture.User, report.Rows[0].Cells[1].Value);
    }
}
