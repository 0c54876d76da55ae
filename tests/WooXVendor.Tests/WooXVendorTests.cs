using TradingPlatform.BusinessLayer;
using WooXVendor;

namespace WooXVendorTests;

[Collection(WooXCollection.Name)]
public sealed class WooXVendorTests
{
    private readonly WooXFixture fixture;

    public WooXVendorTests(WooXFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_ASettingLeftEmptyIsRefusedBeforeAnyRequest()
    {
        Assert.Equal(ConnectionState.Connected, fixture.Connection.State);

        var noSecret = fixture.CreateConnection("app-1", "key-1", string.Empty).Connect();
        Assert.False(noSecret.Success);
        Assert.Contains(Resources.SecretKey, noSecret.Message);
    }

    [Fact]
    public void ListsTheExchangesInstrumentsAsSymbolsWithTheirAssets()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var spot = symbols.Single(s => s.Id == WooXFixture.Spot);
        var perp = symbols.Single(s => s.Id == WooXFixture.Perp);
        Assert.Equal(SymbolType.Crypto, spot.SymbolType);
        Assert.Equal(SymbolType.Swap, perp.SymbolType);
        Assert.Equal((0.0001, 100d, 0.0001), (spot.MinLot, spot.MaxLot, spot.LotStep));
        Assert.Equal(0.5, perp.TickSize);
        Assert.Equal("BTC", spot.Product.Id);
        Assert.Equal("USDT", spot.QuotingCurrency.Id);
    }

    [Fact]
    public void SubscribedSymbolReceivesTradesTickerAndTheBookOverTheStream()
    {
        var spot = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        Last last = null;
        DayBar dayBar = null;
        DayBarHandler onDayBar = (_, d) => dayBar = d;
        DOMQuote dom = null;
        var levels = new List<Level2Quote>();
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onLevel2 = (_, level, book) =>
        {
            if (book != null) dom = book;
            if (level != null) lock (levels) levels.Add(level);
        };
        fixture.Server.SetBook(WooXFixture.Spot, new[] { new[] { 101.0, 2 }, new[] { 102.0, 5 } }, new[] { new[] { 100.0, 3 } }, 1000);
        spot.NewLast += onLast;
        spot.NewLevel2 += onLevel2;
        spot.NewDayBar += onDayBar;
        try
        {
            WooXFixture.WaitFor(() => fixture.Server.SubscribersOf(WooXFixture.Spot, WooXFixture.Protocol.TradeTopic) > 0
                && fixture.Server.SubscribersOf(WooXFixture.Spot, WooXFixture.Protocol.OrderBookTopic) > 0, "the subscriptions");
            fixture.Server.PublishTrade(WooXFixture.Spot, 100.5, 0.25, true);
            WooXFixture.WaitFor(() => last != null, "the trade");
            Assert.Equal((100.5, 0.25, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));

            // the first subscribed topic brings the symbol's ticker with it: the day bar
            fixture.Server.PublishTicker(WooXFixture.Spot, 100, 110, 95, 105, 12);
            WooXFixture.WaitFor(() => dayBar != null, "the ticker");
            Assert.Equal((100d, 110d, 95d, 105d, 12d, 5d), (dayBar.Open, dayBar.High, dayBar.Low, dayBar.Last, dayBar.Volume, dayBar.ChangePercentage));

            // the first update makes the vendor request the book, which it hands on whole; later updates pass as levels
            fixture.Server.PublishBookUpdate(WooXFixture.Spot, 900, 1100, new[] { new[] { 101.0, 0 } }, new double[0][]);
            WooXFixture.WaitFor(() => dom != null, "the book");
            Assert.Equal(new[] { 101.0, 102.0 }, dom.Asks.Select(a => a.Price).OrderBy(p => p).ToArray());
            Assert.Equal(3, dom.Bids.Single().Size);
            fixture.Server.PublishBookUpdate(WooXFixture.Spot, 1100, 1200, new[] { new[] { 101.0, 0 } }, new[] { new[] { 100.5, 7.0 } });
            WooXFixture.WaitFor(() => { lock (levels) return levels.Count == 2; }, "the book's update");
            lock (levels)
            {
                Assert.True(levels.Single(l => l.PriceType == QuotePriceType.Ask).Closed);
                Assert.Equal((100.5, 7d), levels.Where(l => l.PriceType == QuotePriceType.Bid).Select(l => (l.Price, l.Size)).Single());
            }
        }
        finally
        {
            spot.NewLast -= onLast;
            spot.NewLevel2 -= onLevel2;
            spot.NewDayBar -= onDayBar;
        }
    }

    // connections of the fixture's market address, of another and of the same application id, each get the trades of a
    // symbol the fixture's connection doesn't watch; the one of the same id, disconnected, leaves the fixture's its trades
    [Fact]
    public void ConnectionsOfOneMarketAddress_EachGetTheirSymbolsTrades()
    {
        var perp = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Perp);
        Last perpLast = null;
        LastHandler onPerpLast = (_, l) => perpLast = l;
        perp.NewLast += onPerpLast;
        var lasts = new Last[2];
        var connections = new[] { fixture.CreateConnection("app-2", "key-1", "secret-1"), fixture.CreateConnection("app-1", "key-1", "secret-1") };
        try
        {
            for (int i = 0; i < 2; i++)
            {
                int index = i;
                Assert.True(connections[i].Connect().Success);
                connections[i].BusinessObjects.GetSymbol("PERP_ETH_USDT").NewLast += (_, l) => lasts[index] = l;
            }
            WooXFixture.WaitFor(() => fixture.Server.SubscribersOf("PERP_ETH_USDT", WooXFixture.Protocol.TradeTopic) > 0
                && fixture.Server.SubscribersOf(WooXFixture.Perp, WooXFixture.Protocol.TradeTopic) > 0, "the subscriptions");
            fixture.Server.PublishTrade("PERP_ETH_USDT", 250, 1, true);
            WooXFixture.WaitFor(() => lasts[0] != null && lasts[1] != null, "the trades of each connection");
            Assert.Equal((250d, 250d), (lasts[0].Price, lasts[1].Price));

            connections[1].Disconnect();
            fixture.Server.PublishTrade(WooXFixture.Perp, 201, 1, false);
            WooXFixture.WaitFor(() => perpLast?.Price == 201, "the fixture connection's trade");
        }
        finally
        {
            perp.NewLast -= onPerpLast;
            foreach (var connection in connections)
                Core.Instance.Connections.RemoveConnection(connection);
        }
    }

    [Fact]
    public void LoadsMinuteBarsAndTicksOfTheExchangesHistory()
    {
        var spot = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        var bars = spot.GetHistory(Period.MIN1, WooXFixture.HistoryStart, WooXFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(2, bars.Length);
        Assert.Equal(WooXFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((100d, 104d, 100d, 102d, 4d), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal((101d, 3d), (bars[1].Close, bars[1].Volume));

        var ticks = spot.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = WooXFixture.HistoryStart,
            ToTime = WooXFixture.HistoryStart.AddMinutes(5)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 100d, 104d, 102d, 101d }, ticks.Select(t => t.Price).ToArray());
        Assert.True(ticks[2].TicksLeft > ticks[1].TicksLeft);
        Assert.Equal(AggressorFlag.Sell, ticks[1].AggressorFlag);
    }
}
