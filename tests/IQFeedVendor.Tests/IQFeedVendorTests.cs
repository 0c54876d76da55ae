using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IQFeedVendor.Tests;

[Collection(IQFeedCollection.Name)]
public sealed class IQFeedVendorTests
{
    private readonly IQFeedFixture fixture;

    public IQFeedVendorTests(IQFeedFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Connect_OpensTheChannelsAndReadsTheClientStatus()
    {
        Assert.True(fixture.Connection.Connected);
        // The admin stats line became the worker status: the version is there, and Ping reports connected.
        var ping = fixture.Vendor.Ping();
        Assert.NotNull(ping);
        Assert.Equal(PingEnum.Connected, ping.State);
    }

    [Fact]
    public void SymbolTypesAndSearch_MapTheFeedsTypesAndExchanges()
    {
        var types = fixture.Vendor.GetSymbolTypes(CancellationToken.None);
        Assert.Equal(new[] { SymbolType.Equities, SymbolType.Indexes, SymbolType.Options }.OrderBy(t => t), types.SymbolTypes.OrderBy(t => t));

        var found = fixture.Vendor.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "AA", SymbolTypes = new List<SymbolType> { SymbolType.Equities } });
        Assert.Equal(new[] { "AAL", "AAPL" }, found.Select(s => s.Id));
        Assert.Equal("7", found.Single(s => s.Id == "AAPL").ExchangeId);
        Assert.All(found, s => Assert.Equal(SymbolType.Equities, s.SymbolType));

        var exchanges = fixture.Vendor.GetExchanges(CancellationToken.None);
        Assert.Contains(exchanges, e => e.Id == "5" && e.ExchangeName == "NYSE");
    }

    [Fact]
    public void Level1_QuotesAndTradesAreStreamed()
    {
        fixture.Vendor.SubscribeSymbol(new SubscribeQuotesParameters("AAPL", SubscribeQuoteType.Quote));
        fixture.Vendor.SubscribeSymbol(new SubscribeQuotesParameters("AAPL", SubscribeQuoteType.Last));
        IQFeedFixture.WaitFor(() => fixture.PushedOf<Quote>().Any(q => q.SymbolId == "AAPL" && q.Bid == 100), "the first quote");

        fixture.Server.PublishQuote("AAPL", 100.25, 4, 101, 7);
        IQFeedFixture.WaitFor(() => fixture.PushedOf<Quote>().Any(q => q.Bid == 100.25 && q.BidSize == 4 && q.Ask == 101), "the bid update");

        fixture.Server.PublishTrade("AAPL", IQFeedFixture.Start.AddMinutes(5), 100.6, 3, 173);
        IQFeedFixture.WaitFor(() => fixture.PushedOf<Last>().Any(l => l.Price == 100.6), "the trade");
        var last = fixture.PushedOf<Last>().First(l => l.Price == 100.6);
        Assert.Equal(3, last.Size);
        Assert.Equal(AggressorFlag.Buy, last.AggressorFlag);
        Assert.Equal(IQFeedFixture.Start.AddMinutes(5), last.Time);
    }

    [Fact]
    public void Level2_TheBookIsStreamedByPriceLevel()
    {
        fixture.Vendor.SubscribeSymbol(new SubscribeQuotesParameters("AAPL", SubscribeQuoteType.Level2));
        // Aggregated level 2 (the default): one row per price, the sizes of its orders summed, the price as its id.
        IQFeedFixture.WaitFor(() => fixture.PushedOf<Level2Quote>().Any(q => q.Price == 100 && q.Size == 8), "the 100 level");
        Assert.Equal("100", fixture.PushedOf<Level2Quote>().First(q => q.Price == 100).Id);

        fixture.Server.PublishOrder("AAPL", 3, "Ask", 101, 0, "NSDQ", DateTime.UtcNow);
        IQFeedFixture.WaitFor(() => fixture.PushedOf<Level2Quote>().Any(q => q.Id == "101" && q.Closed), "the 101 level removed");
    }

    [Fact]
    public void History_TicksIntervalBarsAndDailyBars()
    {
        var ticks = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "AAPL", FromTime = DateTime.SpecifyKind(IQFeedFixture.Start, DateTimeKind.Utc), ToTime = DateTime.SpecifyKind(IQFeedFixture.Start.AddMinutes(2), DateTimeKind.Utc),
            Aggregation = new HistoryAggregationTick(HistoryType.Last)
        }).Cast<HistoryItemLast>().ToArray();
        // The trade at 130 s lies past ToTime and is left out; the aggressor code 1 is a buy.
        Assert.Equal(new[] { 100, 100.5, 101, 100.8 }, ticks.Select(t => t.Price));
        Assert.All(ticks, t => Assert.Equal(AggressorFlag.Buy, t.AggressorFlag));

        var minutes = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "AAPL", FromTime = DateTime.SpecifyKind(IQFeedFixture.Start, DateTimeKind.Utc), ToTime = DateTime.SpecifyKind(IQFeedFixture.Start.AddMinutes(3), DateTimeKind.Utc),
            Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last)
        }).Cast<HistoryItemBar>().Where(b => b.TicksLeft < IQFeedFixture.Start.AddMinutes(3).Ticks).ToArray();
        // The stand-in can't read the range (its dates come in the part's hidden format) and sends every bar; the
        // vendor hands them on unfiltered.
        Assert.Equal(3, minutes.Length);
        Assert.Equal((100, 100.5, 100, 100.5, 30.0), (minutes[0].Open, minutes[0].High, minutes[0].Low, minutes[0].Close, minutes[0].Volume));
        Assert.Equal(2, minutes[1].Ticks);

        var days = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "AAPL", FromTime = new DateTime(2024, 1, 3, 0, 0, 0, DateTimeKind.Utc), ToTime = new DateTime(2024, 1, 11, 0, 0, 0, DateTimeKind.Utc),
            Aggregation = new HistoryAggregationTime(Period.DAY1, HistoryType.Last)
        }).Cast<HistoryItemBar>().ToArray();
        // Bars before FromTime are dropped by the vendor: 3 to 10 January.
        Assert.Equal(8, days.Length);
        Assert.Equal(new DateTime(2024, 1, 3).Ticks, days[0].TicksLeft);
        Assert.Equal((102, 104, 101, 103, 1002.0), (days[0].Open, days[0].High, days[0].Low, days[0].Close, days[0].Volume));
    }

    [Fact]
    public void History_WeeklyBarsOfAPastRange()
    {
        // The feed holds 1 to 10 January 2024: the weeks of 1 and 8 January. A range in the first week gets that week only.
        var weeks = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "AAPL", FromTime = new DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc), ToTime = new DateTime(2024, 1, 5, 0, 0, 0, DateTimeKind.Utc),
            Aggregation = new HistoryAggregationTime(Period.WEEK1, HistoryType.Last)
        }).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { new DateTime(2024, 1, 1).Ticks }, weeks.Select(w => w.TicksLeft));
        Assert.Equal((100, 108, 99, 107), (weeks[0].Open, weeks[0].High, weeks[0].Low, weeks[0].Close));
    }
}
