using System.Globalization;
using TradingPlatform.BusinessLayer;

namespace ElraZo.Tests;

/// <summary>Reports as the program asks for them: the connection's report types (the vendor's metadata), Core.GetReport.</summary>
[Collection(ElraZoCollection.Name)]
public sealed class ElraZoReportTests
{
    private readonly ElraZoFixture fixture;

    public ElraZoReportTests(ElraZoFixture fixture)
    {
        this.fixture = fixture;
    }

    private Report Run(ReportTypeId id, params (string Name, object Value)[] values)
    {
        var type = fixture.Connection.BusinessObjects.ReportTypes.Single(t => t.Id == (int)id);
        foreach (var (name, value) in values)
            type.Settings.Single(s => s.Name == name).Value = value;
        return Core.Instance.GetReport(new ReportRequestParameters { ReportType = type });
    }

    private static object[] Row(Report report, string column, object value)
    {
        var index = report.Columns.FindIndex(c => c.Header == column);
        return report.Rows.Select(r => r.Values).Single(v => Equals(v[index], value));
    }

    [Fact]
    public void AccountReportsListTheExecutionsOrdersAndGainLossOfTheAccount()
    {
        // account reports: executions and gain/loss paged from the account (page and page size in place), its orders
        fixture.Server.AddSecurity("IBM", a.r.냤(), a.r.낝(), "IBM");
        fixture.Server.AddTrade("IBM", DateTime.UtcNow.AddMinutes(-2), 200, 1);
        fixture.Server.SubmitOrder(ElraZoFixture.AccountId, new() { ["class"] = "equity", ["symbol"] = "IBM", ["side"] = "buy", ["quantity"] = "4", ["type"] = "market", ["duration"] = "day" });
        fixture.Server.AddTrade("IBM", DateTime.UtcNow.AddMinutes(-1), 210, 1);
        var sold = System.Text.Json.Nodes.JsonNode.Parse(fixture.Server.SubmitOrder(ElraZoFixture.AccountId,
            new() { ["class"] = "equity", ["symbol"] = "IBM", ["side"] = "sell", ["quantity"] = "4", ["type"] = "market", ["duration"] = "day" }))!;
        var account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId);
        var settings = new (string, object)[]
        {
            (Resources.Account, account), (Resources.StartDate, DateTime.UtcNow.AddDays(-1)), (Resources.EndDate, DateTime.UtcNow.AddDays(1))
        };

        var executions = Run(ReportTypeId.ExecutionHistoryReport, settings);
        var sale = Row(executions, Resources.Price, 210d);
        Assert.Equal((-4d, "IBM", "trade"), (sale[3], sale[4], sale[1]));

        var orders = Run(ReportTypeId.OrdersReport, settings);
        Assert.Equal(22, orders.Columns.Count);
        var order = Row(orders, Resources.Id, sold["order"]!["id"]!.ToString());
        Assert.Equal(("IBM", "sell", "filled", 210d), (order[2], order[3], order[5], order[8]));

        var gainLoss = Run(ReportTypeId.GainLossHistory, settings);
        var closed = Row(gainLoss, Resources.Symbol, "IBM");
        Assert.Equal((800d, 40d, 5d, 840d, 4d), (closed[1], closed[2], closed[3], closed[5], closed[6]));
    }

    [Fact]
    public void OptionsChainReportListsTheContractsOfEveryExpiration()
    {
        // a market report: the symbol's expirations, then each one's chain
        var chain = Run(ReportTypeId.OptionsChain, (Resources.Symbol, fixture.Symbol("AAPL")));
        Assert.Equal(new[] { "AAPL260116C00000000", "AAPL260116C00150000", "AAPL260116P00150000" },
            chain.Rows.Select(r => (string)r.Values[0]).Order().ToArray());
        Assert.All(chain.Rows, r => Assert.Equal(new DateTime(2026, 1, 16), r.Values[1]));
    }

    [Fact]
    public void CorporateCalendarReportReadsTheFundamentalsCalendars()
    {
        // a fundamentals report: the company's calendar events from beta/markets/fundamentals/calendars
        fixture.Server.AddCorporateEvent("MSFT", "0C000008GZ", new DateTime(2026, 1, 28), 1, "Earnings release", 2026, "Confirmed");
        var report = Run(ReportTypeId.CorporateCalendarReport, (Resources.Symbol, fixture.Symbol("MSFT")));
        var row = Assert.Single(report.Rows).Values;
        Assert.Equal(("0C000008GZ", "2026-01-28", 1, "Earnings release", 2026, "Confirmed"), (row[2], row[3], row[5], row[7], row[8], row[9]));
    }

    [Fact]
    public void HistoricalPricingAndPriceReportsListTheSymbolsDailyBarsAndCloses()
    {
        // the daily history of the past year: full bars, then the closes alone
        var day = ElraZoFixture.HistoryStart.Date;
        var bar = Row(Run(ReportTypeId.HistoricalPricingReport, (Resources.Symbol, fixture.Symbol("AAPL"))), "Date", day);
        Assert.Equal(new object[] { day, 170.10, 170.50, 169.90, 169.90, 180d }, bar);
        var close = Row(Run(ReportTypeId.HistoricalPriceReport, (Resources.Symbol, fixture.Symbol("AAPL"))), "Date", day);
        Assert.Equal(new object[] { day, 169.90 }, close);
    }

    [Fact]
    public void CorporateFundamentalsAndEventsReportsReadTheRatiosAndCorporateActions()
    {
        // fundamentals: the valuation ratios of the share class; events: its stock splits and merger
        fixture.Server.SetValuationRatios("MSFT", "0P000003MH", new DateTime(2026, 11, 30), 35.5, 11.25, 0.75);
        fixture.Server.AddStockSplit("MSFT", "0P000003MH", new DateTime(2003, 2, 18), 2, 1);
        fixture.Server.SetMerger("MSFT", "0P000003MH", "0C00000ADA", "0C000008GZ", 68_700_000_000, new DateTime(2023, 10, 13), "Activision Blizzard");
        var msft = (Resources.Symbol, (object)fixture.Symbol("MSFT"));

        var ratios = Assert.Single(Run(ReportTypeId.CorporateFundamentalsReport, msft).Rows).Values;
        Assert.Equal(("0P000003MH", "2026-11-30", 35.5, 11.25, 0.75), (ratios[2], ratios[3], ratios[4], ratios[6], ratios[9]));

        var events = Run(ReportTypeId.CorporateEventsReport, msft);
        var split = Row(events, Resources.Type, "stock_splits");
        Assert.Equal(("2003-02-18", 2d, 1d, 2d), (split[2], split[3], split[4], split[5]));
        var merger = Row(events, Resources.Type, "mergers_and_acquisitions");
        Assert.Equal(("0C00000ADA", "0C000008GZ", 68_700_000_000d, "Activision Blizzard"), (merger[1], merger[6], merger[7], merger[9]));
    }

    [Fact]
    public void IdsReportsListTheIdsEachFundamentalsReplyGivesTheSymbol()
    {
        // the calendar's company id, the ratios' and the corporate actions' share class id
        fixture.Server.AddCorporateEvent("AAPL", "0C00000ADA", new DateTime(2026, 1, 29), 1, "Earnings release", 2026, "Confirmed");
        fixture.Server.SetValuationRatios("AAPL", "0P000000GY", new DateTime(2026, 11, 30), 30, 45, 0.5);
        fixture.Server.AddStockSplit("AAPL", "0P000000GY", new DateTime(2020, 8, 31), 4, 1);
        var aapl = (Resources.Symbol, (object)fixture.Symbol("AAPL"));
        Assert.Equal(new object[] { "AAPL", "Company", "0C00000ADA" }, Assert.Single(Run(ReportTypeId.CorporateCalendarIds, aapl).Rows).Values);
        Assert.Equal(new object[] { "AAPL", "Stock", "0P000000GY" }, Assert.Single(Run(ReportTypeId.CorporateFundamentalsId, aapl).Rows).Values);
        Assert.Equal(new object[] { "AAPL", "Stock", "0P000000GY" }, Assert.Single(Run(ReportTypeId.CorporateEventsIds, aapl).Rows).Values);
    }

    [Fact]
    public void ReportWithoutItsBuilderRefuses_RefusedRequestPassesTheServersFaultOn()
    {
        // error paths: a listed report without its builder refuses; a request the server refuses fails with its fault text
        var refused = Assert.Throws<NotSupportedException>(() => Run(ReportTypeId.Status, (Resources.Symbol, fixture.Symbol("AAPL"))));
        Assert.Contains("GetStatusReport", refused.Message);

        var failed = Assert.ThrowsAny<Exception>(() => Run(ReportTypeId.TickHistory, (Resources.Symbol, fixture.Symbol("AAPL"))));
        Assert.Equal("Invalid interval " + a.r.냢(), failed.Message);
    }
}
