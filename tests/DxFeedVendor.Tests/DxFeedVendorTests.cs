using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.Tests;

[Collection(DxFeedCollection.Name)]
public sealed class DxFeedVendorTests
{
    private readonly DxFeedFixture fixture;

    public DxFeedVendorTests(DxFeedFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_ListsTheFuturesRootAndContractsWithTheirSessions()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var front = symbols.Single(s => s.Id == DxFeedFixture.Front);
        Assert.Equal(SymbolType.Futures, front.SymbolType);
        Assert.Equal("E-mini S&P 500 Mar 2025", front.Description);
        Assert.Contains(symbols, s => s.Id == "/ESM25:XCME");
        Assert.Contains(symbols, s => s.Id == "/ES:XCME");

        // its sessions from the schedule service: weekdays 14:30-21:00 UTC, the weekend none
        var monday = new DateTime(2025, 1, 6, 0, 0, 0, DateTimeKind.Utc);
        var session = Assert.Single(front.CurrentSessionsInfo.GetSessionsForDate(monday));
        Assert.Equal((monday.AddHours(14.5), monday.AddHours(21)), (session.OpenTime, session.CloseTime));
        Assert.Empty(front.CurrentSessionsInfo.GetSessionsForDate(monday.AddDays(-1)));
    }

    [Fact]
    public void WrongPasswordIsRefusedWithTheServersReason()
    {
        var refused = BehindGuardDxFeedVendor.CreateConnection(fixture.Server.TokenUrl, fixture.Server.FeedAddress, DxFeedFixture.Login, "other").Connect();
        Assert.False(refused.Success);
        Assert.Contains("Invalid login or password", refused.Message);

        var noEndpoint = BehindGuardDxFeedVendor.CreateConnection(string.Empty, fixture.Server.FeedAddress, DxFeedFixture.Login, DxFeedFixture.Password).Connect();
        Assert.False(noEndpoint.Success);
        Assert.Contains("Authorization endpoint is missing", noEndpoint.Message);
    }

    [Fact]
    public void SubscribedSymbolReceivesQuotesAndTradesFromTheFeed()
    {
        var front = fixture.Connection.BusinessObjects.GetSymbol(DxFeedFixture.Front);
        Quote quote = null;
        Last last = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        front.NewQuote += onQuote;
        front.NewLast += onLast;
        try
        {
            var baseSymbol = "/ESH25:XCME";
            fixture.WaitFor(() => fixture.Server.SubscribersOf("Quote", baseSymbol) > 0 && fixture.Server.SubscribersOf("TimeAndSale", baseSymbol) > 0, "the quote and trade subscriptions");
            var now = DateTime.UtcNow;
            fixture.Server.PublishQuote(baseSymbol, 5000, 3, 5000.25, 4, now);
            fixture.Server.PublishTimeAndSale(baseSymbol, 5000.25, 2, "Buy", now);
            fixture.WaitFor(() => quote != null && last != null, "the quote and the trade");

            Assert.Equal((5000d, 3d, 5000.25, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((5000.25, 2d, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));
        }
        finally
        {
            front.NewQuote -= onQuote;
            front.NewLast -= onLast;
        }
    }

    [Fact]
    public void LoadsMinuteBarsAndTicksFromTheHistoryService()
    {
        var front = fixture.Connection.BusinessObjects.GetSymbol(DxFeedFixture.Front);
        var from = DxFeedFixture.HistoryStart;

        var bars = front.GetHistory(Period.MIN1, from, from.AddMinutes(3)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(3, bars.Length);
        Assert.Equal((from.AddMinutes(1), 5001d, 5003d, 5002d, 101d), (bars[1].TimeLeft, bars[1].Open, bars[1].High, bars[1].Close, bars[1].Volume));

        var ticks = front.GetHistory(new HistoryRequestParameters
        {
            Symbol = front,
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = from,
            ToTime = from.AddMinutes(1)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 5000.25, 5000.5 }, ticks.Select(t => t.Price).ToArray());
        Assert.Equal((from.AddSeconds(9), AggressorFlag.Sell), (ticks[1].TimeLeft, ticks[1].AggressorFlag));
    }

    // Job: the one-shot day-bar quote subscription, released after its first quote, leaves the symbol's quotes coming.
    [Fact]
    public void QuotesKeepComingAfterTheOneShotDayBarQuoteIsReleased()
    {
        var front = fixture.Connection.BusinessObjects.GetSymbol(DxFeedFixture.Front);
        var bids = new System.Collections.Concurrent.ConcurrentQueue<double>();
        QuoteHandler onQuote = (_, q) => bids.Enqueue(q.Bid);
        front.NewQuote += onQuote;
        try
        {
            fixture.WaitFor(() => fixture.Server.SubscriptionsOf("Quote", DxFeedFixture.Front) == 2, "the quote and day-bar quote subscriptions");
            fixture.Server.PublishQuote(DxFeedFixture.Front, 5000, 1, 5000.25, 1, DateTime.UtcNow);
            fixture.WaitFor(() => fixture.Server.SubscriptionsOf("Quote", DxFeedFixture.Front) < 2, "the day-bar quote released");
            fixture.Server.PublishQuote(DxFeedFixture.Front, 5001, 2, 5001.25, 2, DateTime.UtcNow);
            fixture.WaitFor(() => bids.Contains(5001), "the next quote");
        }
        finally
        {
            front.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void UnsubscribingKeepsTheFeedWhileAnotherKindIsTaken_ThenReleasesIt()
    {
        const string id = "/ESM25:XCME";
        var symbol = fixture.Connection.BusinessObjects.GetSymbol(id);
        Last last = null;
        QuoteHandler onQuote = (_, _) => { };
        LastHandler onLast = (_, l) => last = l;
        symbol.NewQuote += onQuote;
        symbol.NewLast += onLast;
        fixture.WaitFor(() => fixture.Server.SubscribersOf("Quote", id) > 0 && fixture.Server.SubscribersOf("TimeAndSale", id) > 0, "the subscriptions");

        symbol.NewQuote -= onQuote;
        fixture.Server.PublishTimeAndSale(id, 5010, 1, "Sell", DateTime.UtcNow);
        fixture.WaitFor(() => last != null, "a trade after the quote unsubscription");
        Assert.Equal(AggressorFlag.Sell, last.AggressorFlag);

        symbol.NewLast -= onLast;
        fixture.WaitFor(() => fixture.Server.SubscribersOf("Quote", id) == 0 && fixture.Server.SubscribersOf("TimeAndSale", id) == 0
            && fixture.Server.SubscribersOf("Trade", id) == 0, "the feed released");
    }

    // Job: a symbol's market depth comes from the feed's order book (OrderbookSubscriber): snapshot, then orders added and removed.
    [Fact]
    public void MarketDepthComesFromTheFeedsOrderBook()
    {
        var front = fixture.Connection.BusinessObjects.GetSymbol(DxFeedFixture.Front);
        var doms = new System.Collections.Concurrent.ConcurrentQueue<DOMQuote>();
        var levels = new System.Collections.Concurrent.ConcurrentQueue<Level2Quote>();
        Level2Handler onLevel2 = (_, l, d) => { if (d != null) doms.Enqueue(d); if (l != null) levels.Enqueue(l); };
        front.NewLevel2 += onLevel2;
        try
        {
            fixture.WaitFor(() => fixture.Server.SubscribersOf("Order", DxFeedFixture.Front) > 0, "the order-book subscription");
            fixture.Server.PublishOrder(DxFeedFixture.Front, 1, "Sell", 5001, 3, 4);
            fixture.WaitFor(() => doms.Any(d => d.Asks.Any(a => a.Id == "1")), "the book's snapshot");
            Assert.Equal((5001d, 3d), doms.Last(d => d.Asks.Any(a => a.Id == "1")).Asks.Select(a => (a.Price, a.Size)).Single());

            fixture.Server.PublishOrder(DxFeedFixture.Front, 2, "Buy", 5000, 4, 0);
            fixture.Server.PublishOrder(DxFeedFixture.Front, 1, "Sell", 5001, 3, 2);
            fixture.WaitFor(() => levels.Any(l => l.Id == "1" && l.Closed), "the ask removed");
            Assert.Contains(levels, l => l.Id == "2" && l.PriceType == QuotePriceType.Bid && l.Price == 5000 && l.Size == 4 && !l.Closed);
        }
        finally
        {
            front.NewLevel2 -= onLevel2;
        }
    }

    // The order that carries the snapshot-begin flag stays in the book the reconstructor publishes.
    [Fact]
    public void TheReconstructedSnapshotKeepsTheOrderThatBeginsIt()
    {
        var book = new API.DxFeedOrderBookReconstructor(com.dxfeed.api.candle.CandleSymbol.ValueOf(DxFeedFixture.Front));
        long[] bids = null;
        book.OnOrderbookSnapshot += (_, _, b) => bids = b.Select(o => o.Index).Order().ToArray();
        static com.dxfeed.api.events.DxEvent Bid(string index, string price, string flags)
            => new(DxFeedFixture.Front, new() { ["Side"] = "Buy", ["Index"] = index, ["Price"] = price, ["Size"] = "1", ["Flags"] = flags });
        book.Push(Bid("1", "5000", "4"));
        book.Push(Bid("2", "4999.75", "8"));
        Assert.Equal(new long[] { 1, 2 }, bids);
    }

    // A new snapshot from the feed replaces the book: orders it no longer holds are gone.
    [Fact]
    public void ANewOrderBookSnapshotReplacesTheOldBook()
    {
        const string id = "/ESM25:XCME";
        var symbol = fixture.Connection.BusinessObjects.GetSymbol(id);
        var doms = new System.Collections.Concurrent.ConcurrentQueue<DOMQuote>();
        Level2Handler onLevel2 = (_, _, d) => { if (d != null) doms.Enqueue(d); };
        symbol.NewLevel2 += onLevel2;
        try
        {
            fixture.WaitFor(() => fixture.Server.SubscribersOf("Order", id) > 0, "the order-book subscription");
            fixture.Server.PublishOrder(id, 11, "Sell", 5011, 3, 4);
            fixture.WaitFor(() => doms.Any(d => d.Asks.Any(a => a.Id == "11")), "the first snapshot");
            fixture.Server.PublishOrder(id, 12, "Sell", 5012, 3, 4);
            fixture.WaitFor(() => doms.Any(d => d.Asks.Any(a => a.Id == "12")), "the second snapshot");
            Assert.Equal(new[] { "12" }, doms.Last(d => d.Asks.Any(a => a.Id == "12")).Asks.Select(a => a.Id));
        }
        finally
        {
            symbol.NewLevel2 -= onLevel2;
        }
    }

    // Search text with a reserved URL character reaches the profile service whole.
    [Fact]
    public void SearchTextWithAnAmpersandFindsItsInstrument()
    {
        var found = fixture.Connection.SearchSymbols(new SearchSymbolsRequestParameters
        {
            FilterName = "S&P 500 Mar",
            ExchangeIds = new List<string>(),
            SymbolTypes = new List<SymbolType> { SymbolType.Futures }
        });
        Assert.Equal(new[] { DxFeedFixture.Front }, found.Select(s => s.Id).Distinct());
    }

    [Fact]
    public void AFailedHistoryRequestLetsTheNextOneOfItsSymbolRun()
    {
        var client = new DxFeedClient(); // not connected: the history subscription can't be made
        var symbol = com.dxfeed.api.candle.CandleSymbol.ValueOf(DxFeedFixture.Front);
        client.GetHistory(symbol, DxFeedFixture.HistoryStart, DxFeedFixture.HistoryStart.AddMinutes(3), CancellationToken.None);
        using var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10));
        client.GetHistory(symbol, DxFeedFixture.HistoryStart, DxFeedFixture.HistoryStart.AddMinutes(3), cts.Token);
        Assert.False(cts.IsCancellationRequested, "the second request waited for the failed one");
    }

    [Fact]
    public void AHolidayTheScheduleListsWithoutSessionsIsRecorded()
    {
        var front = fixture.Connection.BusinessObjects.GetSymbol(DxFeedFixture.Front);
        // the schedule service lists weekends as holidays without sessions
        Assert.Contains(front.CurrentSessionsInfo.Holidays, h => h.Date.DayOfWeek == DayOfWeek.Sunday);
    }
}
