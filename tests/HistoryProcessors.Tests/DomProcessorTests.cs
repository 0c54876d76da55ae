using TradingPlatform.BusinessLayer;

namespace HistoryProcessors.Tests;

public class DomProcessorTests
{
    private static readonly DateTime T0 = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    private static List<HistoryItemDom> Run(HistoryAggregation aggregation, params MessageQuote[] quotes)
    {
        var processor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(new HistoryRequestParameters { Aggregation = aggregation });
        var items = new List<HistoryItemDom>();
        processor.NewHistoryItem += (_, e) => items.Add((HistoryItemDom)e.HistoryItem);
        foreach (var quote in quotes)
            processor.ProcessQuote(quote);
        return items;
    }

    private static Level2Quote Bid(string id, double price, double size, double seconds) =>
        new(QuotePriceType.Bid, "S", id, price, size, T0.AddSeconds(seconds));

    private static DOMQuote Book(double seconds, params Level2Quote[] bids) => new("S", T0.AddSeconds(seconds)) { Bids = bids.ToList() };

    [Fact]
    public void AggregatedBookOfOneSecondMergesEqualPricesAndKeepsTheLimit()
    {
        // DomAggregated over DomByTime: a book at the first quote, then one a second later with the levels merged by price.
        var items = Run(new HistoryAggregationDomAggregated(Period.SECOND1, 2),
            Bid("b1", 100, 1, 0), Bid("b2", 100, 2, 0.5), Bid("b3", 101, 4, 0.7), Bid("b4", 99, 5, 1));

        Assert.Equal(2, items.Count);
        Assert.Equal(new[] { (100.0, 1.0) }, items[0].Bids.Select(l => (l.Price, l.Size)));
        Assert.Equal(new[] { (101.0, 4.0), (100.0, 3.0) }, items[1].Bids.Select(l => (l.Price, l.Size)));
        Assert.Equal(T0.AddSeconds(1).Ticks, items[1].TicksLeft);
    }

    [Fact]
    public void BookByUpdatesCountEmitsEveryTwoUpdates()
    {
        var closed = Bid("b1", 100, 0, 3);
        closed.Closed = true;
        var items = Run(new HistoryAggregationDomByUpdatesCount(2),
            Bid("b1", 100, 1, 1), Bid("b2", 99, 2, 2), closed, Bid("b3", 98, 3, 4), Bid("b4", 97, 1, 5));

        Assert.Equal(2, items.Count);
        Assert.Equal(new[] { "b1", "b2" }, items[0].Bids.Select(l => l.Id));
        Assert.Equal(new[] { "b2", "b3" }, items[1].Bids.Select(l => l.Id));
    }

    [Fact]
    public void BookByTimeKeepsAnEmittedFullBookWhenALevelChangesAfterIt()
    {
        var items = Run(new HistoryAggregationDomByTime(Period.SECOND1), Book(0, Bid("b1", 100, 1, 0)), Bid("b1", 100, 5, 0.5));

        Assert.Equal(new[] { 1.0 }, items.Single().Bids.Select(l => l.Size));
    }

    [Fact]
    public void BookByUpdatesCountKeepsAnEmittedFullBookWhenALevelChangesAfterIt()
    {
        var items = Run(new HistoryAggregationDomByUpdatesCount(2),
            Book(0, Bid("b1", 100, 1, 0)), Book(1, Bid("b1", 100, 2, 1)), Bid("b1", 100, 5, 2));

        Assert.Equal(new[] { 2.0 }, items.Single().Bids.Select(l => l.Size));
    }
}
