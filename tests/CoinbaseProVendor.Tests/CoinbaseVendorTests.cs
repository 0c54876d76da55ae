using TradingPlatform.BusinessLayer;

namespace CoinbaseProVendor.Tests;

[Collection(CoinbaseCollection.Name)]
public sealed class CoinbaseVendorTests
{
    private readonly CoinbaseFixture fixture;

    public CoinbaseVendorTests(CoinbaseFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void ConnectsWithProductsAndCurrencies_PartListsNoConnectionOfItsOwn()
    {
        // The part's GetVendorMetaData names nothing, so the core lists no connection from its assembly.
        Assert.DoesNotContain(Core.Instance.Connections.ConnectionsInfo, i => i.VendorAssembly == typeof(global::CoinbaseProVendor.CoinbaseVendor).Assembly);

        var btc = fixture.Connection.BusinessObjects.GetSymbol("BTC-USD");
        Assert.Equal("BTC/USD", btc.Name);
        Assert.Equal("BTC{msg_description_divider}USD", btc.Description);
        Assert.Equal(SymbolType.Crypto, btc.SymbolType);
        Assert.Equal(0.0001, btc.MinLot);
        Assert.Equal(280, btc.MaxLot);
        Assert.Equal(0.01, btc.VariableTickList.Single().TickSize);
        Assert.Equal("BTC", btc.Product.Id);
        Assert.Equal("USD", btc.QuotingCurrency.Id);
        Assert.NotNull(fixture.Connection.BusinessObjects.GetSymbol("ETH-USD"));
        Assert.Contains(fixture.Connection.BusinessObjects.Assets, a => a.Id == "USD" && a.Name == "United States Dollar");

        Assert.Equal(new[] { HistoryAggregationIds.Time, HistoryAggregationIds.Tick }, fixture.Connection.HistoryMetaData.AllowedAggregations);
    }

    [Fact]
    public void PingsTheServiceHost()
    {
        // The vendor pings (ICMP) the REST base's host: 127.0.0.1 here.
        var result = fixture.Connection.Ping();
        Assert.Equal(PingEnum.Connected, result.State);
        Assert.NotNull(result.PingTime);
    }

    [Fact]
    public void RefusedProductListFailsTheConnection()
    {
        fixture.Server.ThrottleNextRequests(1);
        var connection = ListedCoinbaseVendor.CreateConnection();
        var result = connection.Connect();
        Assert.False(result.Success);
        // The service's reason phrase of a 429 (this server writes it without spaces).
        Assert.Equal("TooManyRequests", result.Message.Replace(" ", string.Empty));
        Assert.NotEqual(ConnectionState.Connected, connection.State);
        connection.Disconnect();
    }

    [Fact]
    public async Task TickerBringsDayBarThenQuotesAndTrades()
    {
        const string product = "BTC-USD";
        var symbol = fixture.Connection.BusinessObjects.GetSymbol(product);
        var dayBar = new TaskCompletionSource<DayBar>(TaskCreationOptions.RunContinuationsAsynchronously);
        var quote = new TaskCompletionSource<Quote>(TaskCreationOptions.RunContinuationsAsynchronously);
        var last = new TaskCompletionSource<Last>(TaskCreationOptions.RunContinuationsAsynchronously);
        DayBarHandler onDayBar = (_, d) => dayBar.TrySetResult(d);
        QuoteHandler onQuote = (_, q) => quote.TrySetResult(q);
        LastHandler onLast = (_, l) => last.TrySetResult(l);
        symbol.NewDayBar += onDayBar;
        symbol.NewQuote += onQuote;
        symbol.NewLast += onLast;
        try
        {
            Wait(() => fixture.Server.SubscribersOf("ticker", product).Length == 1, "the ticker subscription");
            var time = DateTime.UtcNow;

            // The first ticker only seeds the day bar.
            fixture.Server.PublishTicker(product, time, 500, 42000, 0.5, "buy", 41999, 42001, 41000, 42500, 40500, 1234);
            var bar = await dayBar.Task.WaitAsync(TimeSpan.FromSeconds(60));
            Assert.Equal(41000, bar.Open);
            Assert.Equal(42500, bar.High);
            Assert.Equal(40500, bar.Low);
            Assert.Equal(1234, bar.Volume);
            Assert.Equal(42000, bar.Last);
            Assert.False(quote.Task.IsCompleted || last.Task.IsCompleted);

            fixture.Server.PublishTicker(product, time.AddSeconds(1), 501, 42010, 0.25, "sell", 42009, 42011, 41000, 42500, 40500, 1234.25);
            var q = await quote.Task.WaitAsync(TimeSpan.FromSeconds(60));
            Assert.Equal((42009.0, 42011.0), (q.Bid, q.Ask));
            var l = await last.Task.WaitAsync(TimeSpan.FromSeconds(60));
            Assert.Equal((42010.0, 0.25), (l.Price, l.Size));
            // The maker sold, so the buyer was the aggressor.
            Assert.Equal(AggressorFlag.Buy, l.AggressorFlag);
        }
        finally
        {
            symbol.NewDayBar -= onDayBar;
            symbol.NewQuote -= onQuote;
            symbol.NewLast -= onLast;
        }
        Wait(() => fixture.Server.SubscribersOf("ticker", product).Length == 0, "the ticker unsubscription");
    }

    // The service gives a new ticker subscriber the product's current ticker (which the vendor takes as the day bar's
    // seed), so the next ticker is already a quote.
    [Fact]
    public async Task ANewTickerSubscriberGetsTheCurrentTickerFirst()
    {
        const string product = "ETH-USD";
        var time = DateTime.UtcNow;
        fixture.Server.PublishTicker(product, time, 900, 2001, 0.1, "buy", 2000, 2000.5, 1990, 2010, 1980, 50);
        var symbol = fixture.Connection.BusinessObjects.GetSymbol(product);
        var dayBar = new TaskCompletionSource<DayBar>(TaskCreationOptions.RunContinuationsAsynchronously);
        var quote = new TaskCompletionSource<Quote>(TaskCreationOptions.RunContinuationsAsynchronously);
        DayBarHandler onDayBar = (_, d) => dayBar.TrySetResult(d);
        QuoteHandler onQuote = (_, q) => quote.TrySetResult(q);
        symbol.NewDayBar += onDayBar;
        symbol.NewQuote += onQuote;
        try
        {
            Assert.Equal(2001, (await dayBar.Task.WaitAsync(TimeSpan.FromSeconds(60))).Last);

            fixture.Server.PublishTicker(product, time.AddSeconds(1), 901, 2002, 0.2, "sell", 2001, 2001.5, 1990, 2010, 1980, 50.2);
            var q = await quote.Task.WaitAsync(TimeSpan.FromSeconds(60));
            Assert.Equal((2001.0, 2001.5), (q.Bid, q.Ask));
        }
        finally
        {
            symbol.NewDayBar -= onDayBar;
            symbol.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void Level2SnapshotThenChanges()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("ETH-USD");
        var doms = new List<DOMQuote>();
        var changes = new List<Level2Quote>();
        Level2Handler handler = (_, level2, dom) =>
        {
            lock (changes)
            {
                if (dom != null)
                    doms.Add(dom);
                if (level2 != null)
                    changes.Add(level2);
            }
        };
        symbol.NewLevel2 += handler;
        try
        {
            Wait(() => { lock (changes) return doms.Count == 1; }, "the book snapshot");
            Assert.Equal(new[] { (2000.0, 1.5), (1999.5, 4.0) }, doms[0].Bids.Select(b => (b.Price, b.Size)).ToArray());
            Assert.Equal((2000.5, 2.0), (doms[0].Asks.Single().Price, doms[0].Asks.Single().Size));
            Assert.All(doms[0].Bids, b => Assert.Equal(QuotePriceType.Bid, b.PriceType));

            fixture.Server.PublishLevel2Change("ETH-USD", "buy", 2000, 3);
            fixture.Server.PublishLevel2Change("ETH-USD", "sell", 2000.5, 0);
            Wait(() => { lock (changes) return changes.Count == 2; }, "the book changes");
            Assert.Equal((QuotePriceType.Bid, 2000.0, 3.0, false), (changes[0].PriceType, changes[0].Price, changes[0].Size, changes[0].Closed));
            Assert.Equal((QuotePriceType.Ask, 2000.5, true), (changes[1].PriceType, changes[1].Price, changes[1].Closed));
            // A change addresses the snapshot's level of that side and price.
            Assert.Equal(doms[0].Bids[0].Id, changes[0].Id);
        }
        finally
        {
            symbol.NewLevel2 -= handler;
        }
    }

    [Fact]
    public void LoadsMinuteBarsFromCandles()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTC-USD");
        var bars = symbol.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last),
            FromTime = CoinbaseFixture.HistoryStart,
            ToTime = CoinbaseFixture.HistoryStart.AddMinutes(5)
        }).Cast<HistoryItemBar>().ToList();

        Assert.Equal(new[] { 0, 1, 3 }, bars.Select(b => (int)(b.TimeLeft - CoinbaseFixture.HistoryStart).TotalMinutes).ToArray());
        Assert.Equal((100.0, 104.0, 100.0, 102.0, 3.5), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal((103.0, 101.0, 4.0), (bars[1].Open, bars[1].Close, bars[1].Volume));
    }

    [Fact]
    public void LoadsTicksPageByPage_RetriesWhenThrottled()
    {
        const string product = "ETH-USD";
        var start = new DateTime(2024, 2, 1, 0, 0, 0, DateTimeKind.Utc);
        // 150 trades, one per second, except that the two newest share one time stamp.
        for (int i = 0; i < 150; i++)
            fixture.Server.AddTrade(product, start.AddSeconds(Math.Min(i, 148)), 2000 + i, 1, i % 2 == 0 ? "buy" : "sell");

        fixture.Server.ThrottleNextRequests(1);
        var symbol = fixture.Connection.BusinessObjects.GetSymbol(product);
        var ticks = symbol.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = start.AddSeconds(10),
            ToTime = start.AddMinutes(10)
        }).Cast<HistoryItemLast>().ToList();

        Assert.Equal(140, ticks.Count);
        Assert.Equal(2010, ticks[0].Price);
        Assert.Equal(2149, ticks[^1].Price);
        Assert.Equal(AggressorFlag.Sell, ticks[0].AggressorFlag);
        Assert.Equal(AggressorFlag.Buy, ticks[1].AggressorFlag);
        // Equal time stamps are moved apart by one tick, oldest first.
        Assert.Equal(ticks[^2].TicksLeft + 1, ticks[^1].TicksLeft);
        Assert.True(ticks.Zip(ticks.Skip(1)).All(p => p.First.TicksLeft < p.Second.TicksLeft));
    }

    private static void Wait(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);
}
