using TradingPlatform.BusinessLayer;

namespace BitfinexVendor.Tests;

[Collection(BitfinexCollection.Name)]
public sealed class BitfinexVendorTests
{
    private readonly BitfinexFixture fixture;

    public BitfinexVendorTests(BitfinexFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void ConnectsAndListsSpotPairsAndPerpetuals()
    {
        Assert.Equal(ConnectionState.Connected, fixture.Connection.State);
        var spot = fixture.Connection.BusinessObjects.GetSymbol(BitfinexFixture.Spot);
        Assert.Equal((SymbolType.Crypto, "BTC_USD", "Bitcoin/US Dollar"), (spot.SymbolType, spot.Name, spot.Description));
        Assert.Equal((0.0006, 2000d), (spot.MinLot, spot.MaxLot));
        Assert.Equal(("BTC", "USD"), (spot.Product.Id, spot.QuotingCurrency.Id));
        // five significant digits of a price of 100.5: two decimals
        Assert.Equal(0.01, spot.VariableTickList.Single().TickSize, 10);

        var perp = fixture.Connection.BusinessObjects.GetSymbol(BitfinexFixture.Perp);
        Assert.Equal((SymbolType.DerivativeCurrencies, "BTC_UST_Inverse"), (perp.SymbolType, perp.Name));
    }

    [Fact]
    public void SubscribedSymbolGetsQuotesBookAndTradesOverTheStream()
    {
        var server = fixture.Server;
        var spot = fixture.Connection.BusinessObjects.GetSymbol(BitfinexFixture.Spot);
        server.SetBook(BitfinexFixture.Spot, (100.4, 1, 2), (100.3, 2, 1.5), (100.6, 1, -3));
        Quote quote = null;
        Last last = null;
        DOMQuote dom = null;
        Level2Quote level = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last ??= l;
        Level2Handler onLevel2 = (_, l, book) =>
        {
            if (book != null) dom = book;
            if (l != null) level = l;
        };
        spot.NewQuote += onQuote;
        spot.NewLast += onLast;
        spot.NewLevel2 += onLevel2;
        try
        {
            BitfinexFixture.WaitFor(() => server.SubscribersOf("ticker", BitfinexFixture.Spot) > 0
                && server.SubscribersOf("trades", BitfinexFixture.Spot) > 0 && server.SubscribersOf("book", BitfinexFixture.Spot) > 0, "the subscriptions");

            // the ticker's snapshot is the first quote; the book's snapshot the first book
            BitfinexFixture.WaitFor(() => quote != null && dom != null, "the snapshots");
            Assert.Equal((100.4, 2d, 100.6, 3d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal(new[] { 100.3, 100.4 }, dom.Bids.Select(b => b.Price).ToArray());
            Assert.Equal(3, dom.Asks.Single().Size);

            server.PublishBookLevel(BitfinexFixture.Spot, 100.6, 0, -1);
            BitfinexFixture.WaitFor(() => level != null, "the book update");
            Assert.True(level.Closed);
            Assert.Equal(QuotePriceType.Ask, level.PriceType);

            // snapshot trades are not live ticks: the first Last is the published trade, at its own (ms) time
            var time = DateTime.UtcNow.AddHours(1);
            time = time.AddTicks(-(time.Ticks % TimeSpan.TicksPerMillisecond));
            server.PublishTrade(BitfinexFixture.Spot, 77, new DateTimeOffset(time).ToUnixTimeMilliseconds(), 0.5, 100.7);
            BitfinexFixture.WaitFor(() => last != null, "the trade");
            Assert.Equal((100.7, 0.5, "77", AggressorFlag.Buy), (last.Price, last.Size, last.TradeId, last.AggressorFlag));
            Assert.Equal(time, last.Time);
        }
        finally
        {
            spot.NewQuote -= onQuote;
            spot.NewLast -= onLast;
            spot.NewLevel2 -= onLevel2;
        }
    }

    // The exchange's book moves with its published levels: a later subscriber's snapshot is the book as they left it
    // (a level of count 0 removed, a new one added).
    [Fact]
    public void ANewBookSubscriberGetsTheBookAsThePublishedLevelsLeftIt()
    {
        var server = fixture.Server;
        server.SetBook("tETHUSD", (3000, 1, 1), (3001, 1, -1));
        server.PublishBookLevel("tETHUSD", 3001, 0, -1);
        server.PublishBookLevel("tETHUSD", 3002, 2, -4);
        var eth = fixture.Connection.BusinessObjects.GetSymbol("tETHUSD");
        DOMQuote dom = null;
        Level2Handler onLevel2 = (_, _, book) => dom ??= book;
        eth.NewLevel2 += onLevel2;
        try
        {
            BitfinexFixture.WaitFor(() => dom != null, "the book");
            Assert.Equal((3000d, 3002d, 4d), (dom.Bids.Single().Price, dom.Asks.Single().Price, dom.Asks.Single().Size));
        }
        finally
        {
            eth.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void LoadsTicksAndBarsPageByPageInTimeOrder()
    {
        fixture.Server.PageLimit = 2;
        var spot = fixture.Connection.BusinessObjects.GetSymbol(BitfinexFixture.Spot);
        var ticks = spot.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = BitfinexFixture.HistoryStart,
            ToTime = BitfinexFixture.HistoryStart.AddMinutes(5)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 100d, 104d, 102d, 101d, 99d }, ticks.Select(t => t.Price).ToArray());
        Assert.Equal(BitfinexFixture.HistoryStart.AddSeconds(30), ticks[1].TimeLeft);
        Assert.Equal(2, ticks[1].Volume);

        var bars = spot.GetHistory(Period.MIN1, BitfinexFixture.HistoryStart, BitfinexFixture.HistoryStart.AddMinutes(5))
            .Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { 0d, 1, 4 }, bars.Select(b => (b.TimeLeft - BitfinexFixture.HistoryStart).TotalMinutes).ToArray());
        Assert.Equal((100d, 104d, 100d, 102d, 4d), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
    }

    [Fact]
    public void PerpetualBarsTakeOpenInterestFromTheStatusHistory()
    {
        // a bar without a status of its own (3rd minute) must not use up the status of an older bar
        fixture.Server.PageLimit = 10000;
        fixture.Server.AddTrade(BitfinexFixture.Perp, 6, BitfinexFixture.StartMs + 190_000, 1, 98);
        var perp = fixture.Connection.BusinessObjects.GetSymbol(BitfinexFixture.Perp);
        var bars = perp.GetHistory(Period.MIN1, BitfinexFixture.HistoryStart, BitfinexFixture.HistoryStart.AddMinutes(5))
            .Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { 0d, 1, 3, 4 }, bars.Select(b => (b.TimeLeft - BitfinexFixture.HistoryStart).TotalMinutes).ToArray());
        Assert.Equal(new[] { 500d, 510, 0, 530 }, bars.Select(b => b.OpenInterest).ToArray());
    }

    [Fact]
    public void ConnectFailsWithTheExchangesErrorWhenLabelsCannotBeLoaded()
    {
        using var server = BitfinexFixture.CreateServer();
        server.FailNext("/v2/conf/pub:map:currency:label", 500, 10020, "conf: busy");
        var connection = BitfinexFixture.CreateConnection(server);
        try
        {
            var result = connection.Connect();
            Assert.False(result.Success);
            Assert.Contains("conf: busy", result.Message);
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
