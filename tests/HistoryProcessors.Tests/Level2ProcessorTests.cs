using TradingPlatform.BusinessLayer;

namespace HistoryProcessors.Tests;

public class Level2ProcessorTests
{
    [Fact]
    public void DomSnapshotBecomesLevel2ItemsAsksFirst()
    {
        var processor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(
            new HistoryRequestParameters { Aggregation = new HistoryAggregationLevel2() });
        Assert.Equal("HistoryProcessorLevel2", processor.GetType().Name);

        var items = new List<HistoryItemLevel2>();
        processor.NewHistoryItem += (_, e) => items.Add((HistoryItemLevel2)e.HistoryItem);
        var time = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
        var dom = new DOMQuote("S", time);
        dom.Bids.Add(new Level2Quote(QuotePriceType.Bid, "S", "b1", 99.5, 3, time));
        dom.Asks.Add(new Level2Quote(QuotePriceType.Ask, "S", "a1", 100.5, 2, time));
        dom.Asks.Add(new Level2Quote(QuotePriceType.Ask, "S", "a2", 101, 7, time));
        processor.ProcessQuote(dom);

        Assert.Equal(new[] { "a1", "a2", "b1" }, items.Select(i => i.Id));
        Assert.Equal(new[] { 100.5, 101, 99.5 }, items.Select(i => i.Price));
        Assert.All(items, i => Assert.Equal(time.Ticks, i.TicksLeft));
    }

    [Fact]
    public void AggregationWithoutProcessorIsRefused()
    {
        Assert.Throws<NotSupportedException>(() => Core.Instance.HistoryAggregations.CreateHistoryProcessor(
            new HistoryRequestParameters { Aggregation = new HistoryAggregationVolumeProfile(Period.MIN1) }));
    }
}
