using BarchartServices;
using DdfplusServer;
using StringResources;
using TradingPlatform.BusinessLayer;

namespace JaldeNor.Tests;

[Collection(JaldeNorCollection.Name)]
public sealed class JaldeNorTests
{
    private readonly JaldeNorFixture fixture;

    public JaldeNorTests(JaldeNorFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Connects_ListsTheAllowedExchangesInstrumentsAsSymbols()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        Assert.Equal(new[] { "ESZ4", "IBM" }, symbols.Select(s => s.Name).OrderBy(n => n).ToArray());
        var es = symbols.Single(s => s.Name == "ESZ4");
        Assert.Equal((SymbolType.Futures, "E-mini S&P 500"), (es.SymbolType, es.Description));
        // tick "A" (0.01) x 25 = 0.25, worth 0.25 x 50 dollars per point
        Assert.Equal((0.25, 12.5), (es.VariableTickList[0].TickSize, es.VariableTickList[0].TickCost));
        Assert.True(File.Exists(Path.Combine(fixture.CacheFolder, "CME" + LocalConstants.ServerStatusFile)));
    }

    [Fact]
    public void LooksUpASymbolByName()
    {
        var nq = BarchartWebServices.GetInstrument("NQZ4");
        Assert.Equal(("NQZ4", "COMEX", "NQ"), (nq.Name, nq.Exchange_channel, nq.UnderlierName));
        Assert.Null(BarchartWebServices.GetInstrument("NOPE"));
    }

    [Fact]
    public void Streams_QuotesTradesRefreshesAndBooks_InUtc()
    {
        var es = fixture.Connection.BusinessObjects.Symbols.Single(s => s.Name == "ESZ4");
        Quote quote = null;
        Last last = null;
        DOMQuote dom = null;
        DayBar dayBar = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onLevel2 = (_, _, d) => dom ??= d;
        DayBarHandler onDayBar = (_, d) => dayBar ??= d;
        es.NewQuote += onQuote;
        es.NewLast += onLast;
        es.NewLevel2 += onLevel2;
        es.NewDayBar += onDayBar;
        try
        {
            JaldeNorFixture.WaitFor(() => fixture.Server.IsStreamed("ESZ4"), "the stream subscription");
            var t = new DateTime(2024, 3, 4, 10, 30, 0); // Central (UTC-6)
            var current = new Dictionary<string, System.Text.Json.Nodes.JsonObject> { [Strings.CurrentSessionKey()] = DdfplusTestServer.Session(t, 5001, 3, open: 4990, high: 5010, low: 0, previous: 4980) };
            JaldeNorFixture.WaitFor(() =>
            {
                fixture.Server.PublishQuote("ESZ4", 'M', "CME", t, 5000.25, 4, 5000.5, 6);
                fixture.Server.PublishQuote("ESZ4", 'M', "CME", t, 0, 0, 0, 0, trade: true, sessions: current);
                fixture.Server.PublishQuote("ESZ4", 'M', "CME", t, 5000.25, 4, 5000.5, 6, refresh: true, sessions: current);
                fixture.Server.PublishBook("ESZ4", t, new[] { (5000.5, 6), (5000.75, 2) }, new[] { (5000.25, 4) });
                Thread.Sleep(200);
                return quote != null && last != null && dom != null && dayBar != null;
            }, "quote, trade, refresh and book");

            var utc = new DateTime(2024, 3, 4, 16, 30, 0, DateTimeKind.Utc);
            Assert.Equal((5000.25, 4d, 5000.5, 6d, utc), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize, quote.Time));
            Assert.Equal((5001d, 3d, utc), (last.Price, last.Size, last.Time));
            Assert.Equal((4990d, double.NaN, 4980d), (dayBar.Open, dayBar.Low, dayBar.PreviousClose));
            Assert.Equal(new[] { 5000.5, 5000.75 }, dom.Asks.Select(a => a.Price).ToArray());
            Assert.Equal(utc, dom.Time);
        }
        finally
        {
            es.NewQuote -= onQuote;
            es.NewLast -= onLast;
            es.NewLevel2 -= onLevel2;
            es.NewDayBar -= onDayBar;
        }
    }

    [Fact]
    public void LoadsTicksMinuteAndDailyBars()
    {
        var es = fixture.Connection.BusinessObjects.Symbols.Single(s => s.Name == "ESZ4");
        var from = new DateTime(2024, 3, 4, 15, 0, 0, DateTimeKind.Utc);
        var ticks = es.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last), FromTime = from, ToTime = from.AddMinutes(10)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { (5000d, 1d), (5004d, 2d), (4998d, 3d) }, ticks.Select(t => (t.Price, t.Volume)).ToArray());
        Assert.Equal(from.AddSeconds(70), ticks[1].TimeLeft);

        var bars = es.GetHistory(Period.MIN5, from, from.AddMinutes(10)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { (from, 5000d, 5004d, 3d), (from.AddMinutes(5), 4998d, 4998d, 3d) }, bars.Select(b => (b.TimeLeft, b.Open, b.Close, b.Volume)).ToArray());

        var days = es.GetHistory(Period.DAY1, from.Date, from.Date.AddDays(2)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { (5000d, 5004d, 4998d, 6d), (5010d, 5010d, 5010d, 4d) }, days.Select(b => (b.Open, b.High, b.Low, b.Volume)).ToArray());
    }

    [Fact]
    public void LoadsOptionSeriesWithStrikesInOrder()
    {
        var serie = Assert.Single(new BarchartWebServices("trader", "secret").GetOptionSeries("ES"));
        Assert.Equal(("ESZ4", new DateTime(2024, 12, 20)), (serie.UnderlyingFuture, serie.ExpirationDate.Date));
        Assert.Equal(new[] { (5000d, false), (5100d, true) }, serie.Strikes.Select(s => (s.Strike, s.IsPut)).ToArray());
    }

    [Fact]
    public void WrongPassword_GivesNoUserSettings()
        => Assert.Null(new BarchartWebServices("trader", "wrong").UserSettings);

    [Fact]
    public void SignsInAndLoadsHistory_WithAPasswordOfQueryCharacters()
    {
        const string password = "p&ss+w=rd %";
        using var server = new DdfplusTestServer("trader", password);
        server.AddTrade("ESZ4", JaldeNorFixture.HistoryStart, 5000, 1);
        var loginServer = Barchart_WebServices_API.LoginServer;
        Barchart_WebServices_API.LoginServer = server.HttpUrl;
        try
        {
            var api = new BarchartWebServices("trader", password);
            Assert.NotNull(api.UserSettings);
            var day = JaldeNorFixture.HistoryStart.Date;
            Assert.Equal(5000d, Assert.Single(api.GetBars("ESZ4", day, day)).Close);
        }
        finally
        {
            Barchart_WebServices_API.LoginServer = loginServer;
        }
    }

    [Fact]
    public void Instruments_AreTakenFromTheDayOldCache()
    {
        var folder = Path.Combine(fixture.CacheFolder, "again");
        int Requests() { lock (fixture.Server.RequestLog) return fixture.Server.RequestLog.Count(p => p == "/instruments/"); }
        BarchartWebServices.LoadInstruments("NYSE", folder);
        var before = Requests();
        Assert.Equal("IBM", Assert.Single(BarchartWebServices.LoadInstruments("NYSE", folder)).Name);
        Assert.Equal(before, Requests());
    }
}
