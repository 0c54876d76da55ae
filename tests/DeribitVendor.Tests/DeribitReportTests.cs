using TradingPlatform.BusinessLayer;

namespace DeribitVendor.Tests;

/// <summary>The trading vendor's reports (GenerateReport) through the core against the replacement exchange.</summary>
[Collection(DeribitCollection.Name)]
public sealed class DeribitReportTests
{
    private readonly DeribitFixture fixture;

    public DeribitReportTests(DeribitFixture fixture) => this.fixture = fixture;

    private Report Generate(int id, DateTime from, DateTime to)
    {
        var type = fixture.Connection.BusinessObjects.ReportTypes.Single(r => r.Id == id);
        (type.Settings.GetItemByName(Messages.From).Value, type.Settings.GetItemByName(Messages.To).Value) = (from, to);
        return Core.Instance.GetReport(new ReportRequestParameters { ReportType = type, CancellationToken = CancellationToken.None });
    }

    // the deposits report (the part's DeribitTransactionLogWaiter) lists every currency's deposits of the period, by time
    [Fact]
    public void DepositsReportListsTheDepositsOfThePeriod()
    {
        var t0 = new DateTime(2024, 3, 1, 0, 0, 0, DateTimeKind.Utc);
        fixture.Server.AddTransfer(true, "BTC", 0.5m, t0.AddHours(2), "completed", "dep-btc");
        fixture.Server.AddTransfer(true, "ETH", 2m, t0.AddHours(1), "completed", "dep-eth");
        fixture.Server.AddTransfer(true, "BTC", 9m, t0.AddDays(-1), "completed", "dep-old");
        fixture.Server.AddTransfer(false, "BTC", 0.1m, t0.AddHours(3), "completed", "wd-mar");
        var report = Generate(20, t0, t0.AddDays(1));
        Assert.Equal(new[] { ("dep-eth", "ETH", 2d, t0.AddHours(1)), ("dep-btc", "BTC", 0.5d, t0.AddHours(2)) },
            report.Rows.Select(r => ((string)r.Values[1], (string)r.Values[2], (double)r.Values[3], (DateTime)r.Values[5])));
    }

    // the withdrawals report (the part's API/WithdrawalsReport on WithdrawInfoResponse) shows fee, priority and state
    [Fact]
    public void WithdrawalsReportListsTheWithdrawalsOfThePeriod()
    {
        var t0 = new DateTime(2024, 4, 1, 0, 0, 0, DateTimeKind.Utc);
        fixture.Server.AddTransfer(false, "BTC", 0.25m, t0.AddHours(1), "completed", "wd-apr");
        fixture.Server.AddTransfer(true, "BTC", 1m, t0.AddHours(2), "completed", "dep-apr");
        var row = Assert.Single(Generate(30, t0, t0.AddDays(1)).Rows);
        Assert.Equal((t0.AddHours(1), "wd-apr", "BTC", 0.25, 0.0001, "high", "completed"),
            ((DateTime)row.Values[0], (string)row.Values[3], (string)row.Values[4], (double)row.Values[5], (double)row.Values[6], (string)row.Values[7], (string)row.Values[8]));
    }

    // the funding history lists the settlements' funding payments of the period from every currency's transaction log, by time
    [Fact]
    public void FundingReportListsTheFundingPaymentsOfThePeriod()
    {
        var t0 = new DateTime(2024, 6, 1, 0, 0, 0, DateTimeKind.Utc);
        fixture.Server.AddLogEntry("settlement", "BTC", "BTC-PERPETUAL", t0.AddHours(8), -0.0002m, 500m, 1.2m);
        fixture.Server.AddLogEntry("settlement", "ETH", "ETH-PERPETUAL", t0.AddHours(16), 0.003m, -200m, 4m);
        fixture.Server.AddLogEntry("settlement", "BTC", "BTC-PERPETUAL", t0.AddDays(-1), 0.5m, 500m, 1m);
        fixture.Server.AddLogEntry("trade", "BTC", "BTC-PERPETUAL", t0.AddHours(9), 0m, 600m, 1.2m);
        var report = Generate(40, t0, t0.AddDays(1));
        Assert.Equal(new[] { (t0.AddHours(8), "BTC-PERPETUAL", "BTC", -0.0002, 500d), (t0.AddHours(16), "ETH-PERPETUAL", "ETH", 0.003, -200d) },
            report.Rows.Select(r => ((DateTime)r.Values[0], (string)r.Values[1], (string)r.Values[2], (double)r.Values[3], (double)r.Values[4])));
    }

    // fault: the pager ended at a page wholly out of the period, and advanced by the rows kept, so a partly kept page came twice
    [Fact]
    public void DepositsPagedPastRecordsOutOfThePeriodAreListedOnce()
    {
        var t0 = new DateTime(2024, 5, 1, 0, 0, 0, DateTimeKind.Utc);
        for (var i = 0; i <= 1000; i++)
            fixture.Server.AddTransfer(true, "ETH", 1m, t0.AddDays(-1), "completed", "page-old");
        for (var i = 0; i < 1000; i++)
            fixture.Server.AddTransfer(true, "ETH", 1m, t0.AddSeconds(i), "completed", "page-" + i);
        var report = Generate(20, t0, t0.AddDays(1));
        Assert.Equal(1000, report.Rows.Select(r => (string)r.Values[1]).Distinct().Count());
        Assert.Equal(1000, report.Rows.Count);
    }
}
