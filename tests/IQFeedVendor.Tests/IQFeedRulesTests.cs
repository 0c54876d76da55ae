using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using IQVendor = IQFeedVendor.IQFeedVendor;

namespace IQFeedVendor.Tests;

[Collection(IQFeedCollection.Name)]
public sealed class IQFeedRulesTests
{
    private readonly IQFeedFixture fixture;

    public IQFeedRulesTests(IQFeedFixture fixture) => this.fixture = fixture;

    [Fact]
    public void CoreListsTheVendor_AndItsConnectIsRefusedByTheLicence()
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "IQFeed");
        var connection = Core.Instance.Connections.CreateConnection(info, null);

        var result = connection.Connect();

        Assert.False(result.Success);
        Assert.Contains("multi-asset package", result.Message);
    }

    [Fact]
    public void NonFixedSymbol_TakesItsDetailsFromTheFundamentals()
    {
        fixture.Vendor.GetSymbolTypes(CancellationToken.None);

        var symbol = fixture.Vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "SPX.XO" });

        Assert.Equal("S&P 500 INDEX", symbol.Description);
        Assert.Equal(SymbolType.Indexes, symbol.SymbolType);
        Assert.Equal("USD", symbol.QuotingCurrencyAssetID);
        Assert.Equal(0.01, symbol.VariableTickList[0].TickSize, 6);
        // The watch opened to read the fundamentals is closed again.
        IQFeedFixture.WaitFor(() => fixture.Server.Received.Any(r => r.Line == "{RemoveWatchCommand}SPX.XO"), "the unwatch");
    }

    [Fact]
    public void QuoteAndLastShareOneWatch_TheUnwatchGoesOutWhenBothAreGone()
    {
        var vendor = fixture.Vendor;
        vendor.SubscribeSymbol(new SubscribeQuotesParameters("AAL", SubscribeQuoteType.Quote));
        vendor.SubscribeSymbol(new SubscribeQuotesParameters("AAL", SubscribeQuoteType.Last));
        vendor.UnSubscribeSymbol(new SubscribeQuotesParameters("AAL", SubscribeQuoteType.Quote));
        Thread.Sleep(300);
        Assert.Single(fixture.Server.Received, r => r.Line == "{WatchCommand}AAL");
        Assert.DoesNotContain(fixture.Server.Received, r => r.Line == "{RemoveWatchCommand}AAL");

        vendor.UnSubscribeSymbol(new SubscribeQuotesParameters("AAL", SubscribeQuoteType.Last));
        IQFeedFixture.WaitFor(() => fixture.Server.Received.Any(r => r.Line == "{RemoveWatchCommand}AAL"), "the unwatch");
    }

    [Fact]
    public void AnErrorReplyEndsTheWait()
    {
        var watch = System.Diagnostics.Stopwatch.StartNew();
        var bars = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "NOSUCH", FromTime = new DateTime(2024, 1, 3, 0, 0, 0, DateTimeKind.Utc), ToTime = new DateTime(2024, 1, 5, 0, 0, 0, DateTimeKind.Utc),
            Aggregation = new HistoryAggregationTime(Period.DAY1, HistoryType.Last)
        });

        Assert.Empty(bars);
        Assert.True(watch.Elapsed < TimeSpan.FromSeconds(5), $"waited {watch.Elapsed}");
    }
}
