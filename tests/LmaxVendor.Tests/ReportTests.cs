using TradingPlatform.BusinessLayer;

namespace LmaxVendor.Tests;

/// <summary>
/// The vendor's report builders under the names GenerateReport calls (낗냲), behind the integrity guard as the other
/// tests: the Expense report of a connection without FIX sessions reads no FIX trades.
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
}
