using TradingPlatform.BusinessLayer;

namespace KrakenVendor.Tests;

[Collection(KrakenCollection.Name)]
public sealed class KrakenVendorTests
{
    private readonly KrakenFixture fixture;

    public KrakenVendorTests(KrakenFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_ListsTheExchangesPairsAsSymbols()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        // the ".d" pairs are left out
        Assert.Equal(new[] { "XETHZUSD", "XXBTZUSD" }, symbols.Select(s => s.Id).OrderBy(id => id).ToArray());
        var btc = symbols.Single(s => s.Id == "XXBTZUSD");
        Assert.Equal(("BTCUSD", "XXBT-ZUSD", SymbolType.Crypto), (btc.Name, btc.Description, btc.SymbolType));
        Assert.Equal(1e-8, btc.LotStep, 12);
    }

    [Fact]
    public void Polling_BringsQuotesBookAndTradesWithTheAggressorSide()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("XXBTZUSD");
        Quote quote = null;
        Last last = null;
        DOMQuote dom = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onLevel2 = (_, _, d) => dom ??= d;
        btc.NewQuote += onQuote;
        btc.NewLast += onLast;
        btc.NewLevel2 += onLevel2;
        try
        {
            // the exchange goes on quoting and trading: a bid/ask row and a trade at the ask every 200 ms
            KrakenFixture.WaitFor(() =>
            {
                var now = DateTime.UtcNow;
                fixture.Server.AddBidAsk("XXBTZUSD", now, 200, 201);
                fixture.Server.AddTrade("XXBTZUSD", now.AddMilliseconds(1), 201, 0.5m, true);
                Thread.Sleep(200);
                return quote != null && last != null && dom != null;
            }, "the quote, the trade and the book");

            Assert.Equal((200d, 201d), (quote.Bid, quote.Ask));
            Assert.Equal((201d, 0.5, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));
            Assert.Equal(new[] { 100.5, 100 }, dom.Bids.Select(b => b.Price).ToArray());
            Assert.Equal(new[] { 1d, 3d }, dom.Asks.Select(a => a.Size).ToArray());
        }
        finally
        {
            btc.NewQuote -= onQuote;
            btc.NewLast -= onLast;
            btc.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void LoadsMinuteBarsAndTicksFromTheExchangesHistory()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("XXBTZUSD");
        var bars = btc.GetHistory(Period.MIN1, KrakenFixture.HistoryStart, KrakenFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(2, bars.Length);
        Assert.Equal(KrakenFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((100d, 105d, 100d, 105d, 3d, 2L), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume, bars[0].Ticks));
        Assert.Equal((103d, 103d, 1d), (bars[1].Open, bars[1].Close, bars[1].Volume));

        var ticks = btc.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = KrakenFixture.HistoryStart,
            ToTime = KrakenFixture.HistoryStart.AddSeconds(50)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { (100d, 1d), (105d, 2d) }, ticks.Select(t => (t.Price, t.Volume)).ToArray());
        Assert.Equal(KrakenFixture.HistoryStart.AddSeconds(40), ticks[1].TimeLeft);
    }
}
