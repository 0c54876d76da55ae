using System.Collections.Concurrent;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PolygonVendor.Helpers;
using PolygonVendor.RestApi;
using PolygonVendor.RestApi.Internal;
using PolygonServer;
using TradingPlatform.BusinessLayer;

namespace PolygonVendor.Tests;

[Collection(PolygonCollection.Name)]
public sealed class PolygonVendorTests
{
    private readonly PolygonFixture fixture;

    public PolygonVendorTests(PolygonFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void StreamAuthentication_SendsTheKeyUnderTheAuthAction()
    {
        using var socket = fixture.OpenStream();
        WebSocketExtensions.SendMessage(socket, new PolygonAuthRequest { Params = PolygonFixture.ApiKey });

        PolygonFixture.WaitFor(() => fixture.Server.ReceivedFrames.Any(f => f.Contains(PolygonFixture.ApiKey)), "the authentication");
        var frame = JObject.Parse(fixture.Server.ReceivedFrames.Last(f => f.Contains(PolygonFixture.ApiKey)));
        Assert.Equal(PolygonStrings.AuthAction(), (string)frame["action"]);
        Assert.Equal(PolygonFixture.ApiKey, (string)frame["params"]);
        socket.Close();
    }

    [Fact]
    public void SubscribedStream_DeliversStockQuotesAndTrades_UnsubscribeStopsThem()
    {
        using var socket = fixture.OpenStream();
        var received = new ConcurrentQueue<PolygonMessage>();
        // as the vendor's OnMessageReceived reads a frame
        socket.MessageReceived += (_, e) =>
        {
            foreach (var message in JsonConvert.DeserializeObject<PolygonMessage[]>(e.Message, new JsonSerializerSettings { Converters = { new PolygonMessageConverter() } }))
                received.Enqueue(message);
        };
        WebSocketExtensions.SendMessage(socket, new PolygonAuthRequest { Params = PolygonFixture.ApiKey });
        var quotes = a.g.넉() + "AAPL";
        var trades = a.g.낥() + "AAPL";
        WebSocketExtensions.SendMessage(socket, new PolygonSubscribeRequest { Params = quotes + "," + trades });
        PolygonFixture.WaitFor(() => fixture.Server.SubscribersOf(quotes) == 1 && fixture.Server.SubscribersOf(trades) == 1, "the subscription");

        var key = PolygonStrings.EventKey();
        var frame = new JArray(
            new JObject { [key] = "Q", ["sym"] = "AAPL", ["bp"] = 170.25, ["bs"] = 3, ["ap"] = 170.3, ["as"] = 5, ["bx"] = 12, ["ax"] = 11, ["t"] = 1709562600123, ["c"] = 1 },
            new JObject { [key] = "T", ["sym"] = "AAPL", ["p"] = 170.28, ["s"] = 100, ["x"] = 4, ["i"] = "52983525029461", ["z"] = 3, ["t"] = 1709562600200, ["c"] = new JArray(14, 37) },
            new JObject { [key] = "unknown", ["sym"] = "AAPL" });
        Assert.Equal(1, fixture.Server.Publish(quotes, frame.ToString(Formatting.None)));
        PolygonFixture.WaitFor(() => received.Count == 3, "the frame");

        var messages = received.ToArray();
        var quote = Assert.IsType<PolygonStockQuote>(messages[0]);
        Assert.Equal(("AAPL", 170.25, 3, 170.3, 5, 1709562600123L), (quote.Symbol, quote.BidPrice, quote.BidSize, quote.AskPrice, quote.AskSize, quote.TradeTimestamp));
        var trade = Assert.IsType<PolygonStockTrade>(messages[1]);
        Assert.Equal((170.28, 100, "52983525029461"), (trade.Price, trade.Size, trade.TradeId));
        Assert.Equal(new[] { 14, 37 }, trade.TradeConditions);
        Assert.Null(messages[2]); // an unknown event code is skipped

        WebSocketExtensions.SendMessage(socket, new PolygonUnsubscribeRequest { Params = quotes });
        PolygonFixture.WaitFor(() => fixture.Server.SubscribersOf(quotes) == 0, "the unsubscription");
        Assert.Equal(1, fixture.Server.SubscribersOf(trades));
        socket.Close();
    }

    [Fact]
    public void SymbolSearch_FollowsTheNextPages_AndNeedsTheKey()
    {
        var first = PolygonRestClient.GetTickers(PolygonFixture.ApiKey, "AA", string.Empty, string.Empty, string.Empty, 2);
        Assert.Equal(new[] { "AA", "AAL" }, first.Results.Select(s => s.Ticker));
        Assert.False(string.IsNullOrEmpty(first.NextUrl));

        var second = PolygonRestClient.GetFromUri<SymbolsResponse>(first.NextUrl, PolygonFixture.ApiKey);
        var apple = Assert.Single(second.Results);
        Assert.Equal(("AAPL", "Apple Inc.", "stocks", "CS", "XNAS"), (apple.Ticker, apple.Name, apple.Market, apple.Type, apple.PrimaryExchange));
        Assert.Null(second.NextUrl);

        var refused = Assert.Throws<Exception>(() => PolygonRestClient.GetTickers("other-key", "AA", string.Empty, string.Empty, string.Empty, 2));
        Assert.Equal("Unauthorized", refused.Message);
    }

    [Fact]
    public void History_LoadsBarsOfTheAskedPeriod_AndStockTicksFromTheirNanosecondCursor()
    {
        var from = new DateTimeOffset(PolygonFixture.HistoryStart).ToUnixTimeMilliseconds();
        var to = new DateTimeOffset(PolygonFixture.HistoryStart.AddMinutes(9)).ToUnixTimeMilliseconds();
        // the vendor's bar request: multiplier, lower-cased base period, range in Unix milliseconds
        var bars = PolygonRestClient.GetAggregates(PolygonFixture.ApiKey, "AAPL", 5, "minute", from.ToString(), to.ToString()).Results;
        Assert.Equal(2, bars.Length);
        Assert.Equal(PolygonFixture.HistoryStart, DateTimeOffset.FromUnixTimeMilliseconds(bars[0].Time).UtcDateTime);
        Assert.Equal((170d, 175d, 169d, 174.5d, 500d, 50), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume, bars[0].TicksCount));
        Assert.Equal((175d, 179.5d), (bars[1].Open, bars[1].Close));

        var start = new DateTimeOffset(PolygonFixture.HistoryStart).ToUnixTimeMilliseconds() * 1_000_000;
        fixture.Server.AddStockTrade(new StockTradeRow("MSFT", start + 1_500_000_000, 410.5, 10, null));
        fixture.Server.AddStockTrade(new StockTradeRow("MSFT", start + 2_500_000_000, 410.75, 20, new[] { 37 }));
        var ticks = PolygonRestClient.GetStockTrades(PolygonFixture.ApiKey, "MSFT", PolygonFixture.HistoryStart.ToString("yyyy-MM-dd"), start + 1_500_000_001).Ticks;
        var tick = Assert.Single(ticks);
        Assert.Equal((410.75, 20), (tick.Price, tick.Size));
        Assert.Equal(new[] { 37 }, tick.Conditions);
        Assert.Equal(PolygonFixture.HistoryStart.AddSeconds(2.5), WebSocketExtensions.FromUnixNanoseconds(tick.SIPTime).UtcDateTime);
    }

    [Fact]
    public void News_FollowsTheNextPages()
    {
        var published = new DateTime(2024, 3, 4, 12, 0, 0, DateTimeKind.Utc);
        fixture.Server.AddArticle(new PolygonArticle("n1", "Earlier", published, "http://127.0.0.1/n1", "first text", new[] { "AAPL" }));
        fixture.Server.AddArticle(new PolygonArticle("n2", "Middle", published.AddHours(1), "http://127.0.0.1/n2", "second text", new[] { "MSFT" }));
        fixture.Server.AddArticle(new PolygonArticle("n3", "Latest", published.AddHours(2), "http://127.0.0.1/n3", "third text", new[] { "AAPL", "MSFT" }));

        var page = PolygonRestClient.GetNews(PolygonFixture.ApiKey, published, published.AddDays(1), string.Empty, 2);
        var articles = page.Results.ToList();
        Assert.False(string.IsNullOrEmpty(page.NextUrl));
        articles.AddRange(PolygonRestClient.GetFromUri<NewsResponse>(page.NextUrl, PolygonFixture.ApiKey).Results);

        Assert.Equal(new[] { "n3", "n2", "n1" }, articles.Select(n => n.id));
        var latest = articles[0];
        Assert.Equal(("Latest", "third text", "http://127.0.0.1/n3"), (latest.title, latest.description, latest.article_url));
        Assert.Equal(new[] { "AAPL", "MSFT" }, latest.tickers);
        Assert.Equal(published.AddHours(2), latest.published_utc.ToUniversalTime());
    }

    [Fact]
    public void AFailedDayBarRequest_KeepsTheBar_SoTicksStillWidenIt()
    {
        // The server has no snapshots: the request fails and is logged.
        var updater = new SymbolDayBarUpdater("AAPL")
        {
            OHLCUpdateType = HistoryType.Last,
            ApiKey = PolygonFixture.ApiKey,
            GetSymbolAction = id => id == "AAPL" ? new PolygonSymbol { Ticker = "AAPL", Market = StringTable.StocksMarket() } : null
        };
        Assert.Null(updater.RequestDayBar());

        Assert.Equal("AAPL", updater.SymbolId);
        Assert.Equal(171.5, updater.ProcessLast(new Last("AAPL", 171.5, 10, PolygonFixture.HistoryStart))?.High);
    }
}
