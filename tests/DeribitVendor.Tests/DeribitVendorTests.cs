using DeribitServer;
using TradingPlatform.BusinessLayer;

namespace DeribitVendor.Tests;

[Collection(DeribitCollection.Name)]
public sealed class DeribitVendorTests
{
    private readonly DeribitFixture fixture;

    public DeribitVendorTests(DeribitFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Connects_ListsFutures_TheOptionAsAStrikeOfItsFuture_WrongSecretRefused()
    {
        var objects = fixture.Connection.BusinessObjects;
        var perpetual = objects.GetSymbol("BTC-PERPETUAL");
        Assert.Equal(SymbolType.Futures, perpetual.SymbolType);
        Assert.Null(objects.GetSymbol("BTC-27DEC24-50000-C"));
        var call = fixture.Connection.Vendor.GetStrikes(new GetStrikesRequestParameters { UnderlierId = "BTC-27DEC24" }).Single();
        Assert.Equal(("BTC-27DEC24-50000-C", SymbolType.Options, 50000d, "BTC-27DEC24", OptionType.Call), (call.Id, call.SymbolType, call.StrikePrice, call.UnderlierId, call.OptionType));
        Assert.Contains(objects.Assets, a => a.Id == "BTC" && a.Name == "BTC");

        var refused = BehindGuardDeribitVendor.CreateConnection(fixture.Server.Url, DeribitFixture.ClientId, "other-secret").Connect();
        Assert.False(refused.Success);
        Assert.Contains("invalid_credentials", refused.Message);
    }

    [Fact]
    public void SubscribedSymbolReceivesQuotesAndTrades()
    {
        var perpetual = fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");
        Quote quote = null;
        Last last = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        perpetual.NewQuote += onQuote;
        perpetual.NewLast += onLast;
        try
        {
            fixture.WaitFor(() => fixture.Server.SubscribersOf(DeribitExchange.QuoteType, "BTC-PERPETUAL") > 0
                && fixture.Server.SubscribersOf(DeribitExchange.TradeType, "BTC-PERPETUAL") > 0, "the quote and trade subscriptions");
            fixture.Server.PublishQuote("BTC-PERPETUAL", 42000, 100, 42000.5m, 50, DateTime.UtcNow);
            fixture.Server.PublishTrade("BTC-PERPETUAL", 42000.5m, 30, true, DateTime.UtcNow);
            fixture.WaitFor(() => quote != null && last != null, "the quote and the trade");
            Assert.Equal((42000d, 100d, 42000.5, 50d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((42000.5, 30d, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));
        }
        finally
        {
            perpetual.NewQuote -= onQuote;
            perpetual.NewLast -= onLast;
            // the market back at the fixture's mark (market orders would take the quote's bid or ask)
            fixture.Server.SetMarkPrice("BTC-PERPETUAL", 40000);
        }
    }

    // Fault: a new quote subscriber got nothing until the instrument was quoted again (the exchange gives the current quote).
    [Fact]
    public void NewQuoteSubscriberGetsTheCurrentQuote()
    {
        var perpetual = fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");
        fixture.WaitFor(() => fixture.Server.SubscribersOf(DeribitExchange.QuoteType, "BTC-PERPETUAL") == 0, "no quote subscription");
        fixture.Server.PublishQuote("BTC-PERPETUAL", 39990, 7, 40010, 8, DateTime.UtcNow);
        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        perpetual.NewQuote += onQuote;
        try
        {
            fixture.WaitFor(() => quote != null, "the current quote");
            Assert.Equal((39990d, 7d, 40010d, 8d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
        }
        finally
        {
            perpetual.NewQuote -= onQuote;
            fixture.Server.SetMarkPrice("BTC-PERPETUAL", 40000);
        }
    }

    [Fact]
    public void LoadsMinuteBarsAndTicks()
    {
        var perpetual = fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");
        var from = DeribitFixture.HistoryStart;

        var bars = perpetual.GetHistory(Period.MIN1, from, from.AddMinutes(3)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(3, bars.Length);
        Assert.Equal((from.AddMinutes(1), 42001d, 42101d, 41901d, 42051d, 11d), (bars[1].TimeLeft, bars[1].Open, bars[1].High, bars[1].Low, bars[1].Close, bars[1].Volume));

        var ticks = perpetual.GetHistory(new HistoryRequestParameters
        {
            Symbol = perpetual,
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = from,
            ToTime = from.AddMinutes(1)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 42000d, 42010.5 }, ticks.Select(t => t.Price).ToArray());
        Assert.Equal((from.AddSeconds(30), AggressorFlag.Sell), (ticks[1].TimeLeft, ticks[1].AggressorFlag));
    }

    // tick history over more than one page (1000 trades): the trade that ends a page is not listed twice, and a trade of
    // its millisecond left for the next page is not lost
    [Fact]
    public void TickHistoryOverTwoPages_ListsEachTradeOnce()
    {
        var perpetual = fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");
        var from = DeribitFixture.HistoryStart.AddDays(1);
        for (var i = 1; i <= 1000; i++)
            fixture.Server.AddTrade("BTC-PERPETUAL", from.AddSeconds(i), 40000 + i, 1, true);
        fixture.Server.AddTrade("BTC-PERPETUAL", from.AddSeconds(1000), 41001, 1, true);

        var ticks = perpetual.GetHistory(new HistoryRequestParameters
        {
            Symbol = perpetual,
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = from,
            ToTime = from.AddHours(1)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(Enumerable.Range(1, 1001).Select(i => 40000d + i), ticks.Select(t => t.Price));
    }

    [Fact]
    public void Level2_BookChangesArriveAsLevelsDeletedLevelsClosed()
    {
        var perpetual = fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");
        var levels = new List<Level2Quote>();
        Level2Handler onLevel2 = (_, l2, _) => { if (l2 != null) lock (levels) levels.Add(l2); };
        perpetual.NewLevel2 += onLevel2;
        try
        {
            fixture.WaitFor(() => fixture.Server.AllChannels().Contains("book.BTC-PERPETUAL.100ms"), "the book subscription");
            fixture.Server.PublishBook("BTC-PERPETUAL", DateTime.UtcNow, new[] { ("new", 42001m, 5m) }, new[] { ("delete", 41999m, 0m) });
            fixture.WaitFor(() => { lock (levels) return levels.Count >= 2; }, "the two levels");
            var ask = levels.Single(l => l.PriceType == QuotePriceType.Ask);
            var bid = levels.Single(l => l.PriceType == QuotePriceType.Bid);
            Assert.Equal((42001d, 5d, false), (ask.Price, ask.Size, ask.Closed));
            Assert.Equal((41999d, true), (bid.Price, bid.Closed));
        }
        finally
        {
            perpetual.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void Client_TickerAddedWithTheFirstChannelIsReleasedWithTheLast()
    {
        var client = new 냎.DeribitApiClient(fixture.Server.Url, DeribitFixture.ClientId, DeribitFixture.Secret);
        Assert.True(client.Connect(CancellationToken.None, out var error), error?.Message);
        try
        {
            client.SubscribeQuotes("BTC-27DEC24", CancellationToken.None);
            client.SubscribeLast("BTC-27DEC24", CancellationToken.None);
            fixture.WaitFor(() => fixture.Server.AllChannels().Count(c => c.Contains("BTC-27DEC24")) == 3, "quote, trade and ticker channels");

            client.UnsubscribeQuotes("BTC-27DEC24", CancellationToken.None);
            fixture.WaitFor(() => !fixture.Server.AllChannels().Contains(DeribitExchange.QuoteType + ".BTC-27DEC24"), "the quote unsubscription");
            Assert.Equal(2, fixture.Server.AllChannels().Count(c => c.Contains("BTC-27DEC24")));

            client.UnsubscribeLast("BTC-27DEC24", CancellationToken.None);
            fixture.WaitFor(() => !fixture.Server.AllChannels().Any(c => c.Contains("BTC-27DEC24")), "the trade and ticker unsubscription");
        }
        finally
        {
            client.Disconnect();
        }
    }
}
