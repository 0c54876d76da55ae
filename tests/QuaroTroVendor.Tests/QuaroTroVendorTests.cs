using System.Collections.Concurrent;
using System.Net;
using System.Text.Json.Nodes;
using QuaroTro;
using QuaroTroServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QuaroTroVendor.Tests;

/// <summary>The vendor behind QuaroTro's guard: QuaroTroInternal, which QuaroTro.Connect creates from the connection's
/// credentials (the Demo choice, its addresses pointed at the local exchange).</summary>
public class QuaroTroVendorTests
{
    private const string Token = "public-jwt";

    private static QuavaBexTestServer Server()
    {
        var server = new QuavaBexTestServer(Token, "key", "00ff", "private-jwt");
        server.AddMarket("BTC-USD", "BTC", "USD", "perpetual", 0.001, 0.5);
        return server;
    }

    /// <summary>QuaroTroInternal as QuaroTro.Connect creates it, connected. WebSocket4Net's OpenAsync now and then never
    /// completes an open (its connect stays Connecting; the part's client gives up as cancelled after 10 s): such a
    /// connect is tried again with a new vendor.</summary>
    private static QuaroTroInternal Connected(QuavaBexTestServer server, out ConnectionResult result, ConcurrentQueue<Message> messages = null, string token = Token)
    {
        for (var attempt = 1; ; attempt++)
        {
            var vendor = new QuaroTroInternal(new Credentials(VendorCredentialsProvider.CreateTestnet("key", "00ff", "QuavaBex", token, "private-jwt")
                with { Rest = server.RestUrl, Ws = server.StreamUrl }));
            result = vendor.Connect(new ConnectRequestParameters { CancellationToken = CancellationToken.None });
            if (result.Success || attempt == 3 || result.Message != OpenHung)
            {
                if (messages != null)
                    vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
                return vendor;
            }
            vendor.Disconnect();
        }
    }

    internal static readonly string OpenHung = new OperationCanceledException().Message;

    [Fact]
    public void Connect_LoadsMarketsAsSymbols()
    {
        using var server = Server();
        var vendor = Connected(server, out var result);
        Assert.True(result.Success, result.Message);
        Assert.Equal(PingEnum.Connected, vendor.Ping().State);
        var symbol = Assert.Single(vendor.GetSymbols(CancellationToken.None));
        Assert.Equal(("BTC-USD", SymbolType.DerivativeCurrencies, "BTC", "USD", 0.001), (symbol.Id, symbol.SymbolType, symbol.ProductAssetId, symbol.QuotingCurrencyAssetID, symbol.MinLot));
        Assert.Equal(new[] { "BTC", "USD" }, vendor.GetAssets(CancellationToken.None).Select(a => a.Id).OrderBy(a => a));
        vendor.Disconnect();
    }

    [Fact]
    public void Connect_WrongToken_FailsWithServerError()
    {
        using var server = Server();
        Connected(server, out var result, token: "other");
        Assert.False(result.Success);
        Assert.Equal("invalid token", result.Message);
    }

    [Fact]
    public void TradeStream_PushesLast()
    {
        using var server = Server();
        var messages = new ConcurrentQueue<Message>();
        var vendor = Connected(server, out _, messages);
        vendor.OnConnected(CancellationToken.None);
        vendor.SubscribeSymbol(new SubscribeQuotesParameters("BTC-USD", SubscribeQuoteType.Last) { CancellationToken = CancellationToken.None });
        var trade = new JsonObject { ["data"] = new JsonArray(new JsonObject { ["id"] = "t1", ["price"] = 101.5, ["size"] = 2.0, ["timestamp"] = 1_700_000_000_000_000L, ["taker_side"] = "short" }) };
        for (var i = 0; i < 100 && server.Publish("{냇}:BTC-USD", trade) == 0; i++)
            Thread.Sleep(20);
        for (var i = 0; i < 100 && messages.IsEmpty; i++)
            Thread.Sleep(20);
        var last = Assert.IsType<Last>(Assert.Single(messages));
        Assert.Equal(("BTC-USD", 101.5, 2.0, AggressorFlag.Sell, "t1"), (last.SymbolId, last.Price, last.Size, last.AggressorFlag, last.TradeId));
        vendor.Disconnect();
    }

    /// <summary>Quotes come from the market statistics channel: a change of its best bid or ask is a quote.</summary>
    [Fact]
    public void QuoteStream_StatisticsBestBidAskPushQuote()
    {
        using var server = Server();
        var messages = new ConcurrentQueue<Message>();
        var vendor = Connected(server, out _, messages);
        vendor.OnConnected(CancellationToken.None);
        vendor.SubscribeSymbol(new SubscribeQuotesParameters("BTC-USD", SubscribeQuoteType.Quote) { CancellationToken = CancellationToken.None });
        var stats = JsonNode.Parse("{\"data\":{\"best_bid\":100.5,\"best_ask\":101,\"last_update_time\":1700000000000000}}");
        for (var i = 0; i < 3000 && server.Publish("{냚}:BTC-USD", stats) == 0; i++)
            Thread.Sleep(20);
        for (var i = 0; i < 3000 && messages.OfType<Quote>().FirstOrDefault() == null; i++)
            Thread.Sleep(20);
        var quote = messages.OfType<Quote>().First();
        Assert.Equal(("BTC-USD", 100.5, 101.0), (quote.SymbolId, quote.Bid, quote.Ask));
        vendor.Disconnect();
    }

    /// <summary>The book's snapshot (the subscription's answer) is the DOM, its updates are Level 2 quotes.</summary>
    [Fact]
    public void BookStream_SnapshotPushesDom_UpdatePushesClosedLevels()
    {
        using var server = Server();
        var messages = new ConcurrentQueue<Message>();
        var vendor = Connected(server, out _, messages);
        vendor.OnConnected(CancellationToken.None);
        var book = JsonNode.Parse("{\"data\":{\"timestamp\":1700000000000000,\"sequence\":1,\"bids\":[[100,1],[99,2]],\"asks\":[[101,3]]}}");
        server.Publish("{넁}:BTC-USD", book);
        vendor.SubscribeSymbol(new SubscribeQuotesParameters("BTC-USD", SubscribeQuoteType.Level2) { CancellationToken = CancellationToken.None });
        for (var i = 0; i < 3000 && messages.IsEmpty; i++)
            Thread.Sleep(20);
        var dom = Assert.IsType<DOMQuote>(Assert.Single(messages));
        Assert.Equal((2, 1), (dom.Bids.Count, dom.Asks.Count));
        var update = JsonNode.Parse("{\"data\":{\"timestamp\":1700000000001000,\"sequence\":2,\"bids\":[[100,1],[99,0]],\"asks\":[[101,3]]}}");
        server.Publish("{넁}:BTC-USD", update);
        for (var i = 0; i < 3000 && messages.Count < 4; i++)
            Thread.Sleep(20);
        var levels = messages.OfType<Level2Quote>().ToArray();
        Assert.Equal(3, levels.Length);
        Assert.True(levels.Single(l => l.Price == 99).Closed);
        vendor.Disconnect();
    }

    [Fact]
    public void LoadHistory_HourBars_AscendingAndToTimeExclusive()
    {
        using var server = Server();
        var t0 = new DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        for (var h = 0; h < 3; h++)
            server.AddCandle("BTC-USD", "60", t0.AddHours(h), 10 + h, 12 + h, 9 + h, 11 + h, 5);
        var vendor = Connected(server, out _);
        var bars = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "BTC-USD", Aggregation = new HistoryAggregationTime(Period.HOUR1), FromTime = t0, ToTime = t0.AddHours(2), CancellationToken = CancellationToken.None
        }).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { (t0.Ticks, 10.0), (t0.AddHours(1).Ticks, 11.0) }, bars.Select(b => (b.TicksLeft, b.Open)));
        vendor.Disconnect();
    }

    [Fact]
    public void LoadHistory_Ticks_SameTimeTradesGetRisingTimes()
    {
        using var server = Server();
        var t0 = new DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        server.AddTrade("BTC-USD", "a", t0, 100, 1, "long");
        server.AddTrade("BTC-USD", "b", t0, 101, 1, "short");
        var vendor = Connected(server, out _);
        var ticks = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "BTC-USD", Aggregation = new HistoryAggregationTick(HistoryType.Last), FromTime = t0, ToTime = t0.AddMinutes(1), CancellationToken = CancellationToken.None
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { t0.Ticks, t0.Ticks + 1 }, ticks.Select(t => t.TicksLeft));
        vendor.Disconnect();
    }

    [Fact]
    public void LoadHistory_Ticks_MoreThanOnePage_AllTradesInRange()
    {
        using var server = Server();
        var t0 = new DateTime(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        for (var i = 0; i < 1500; i++)
            server.AddTrade("BTC-USD", "t" + i, t0.AddSeconds(i), 100 + i, 1, "long");
        var vendor = Connected(server, out _);
        var ticks = vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "BTC-USD", Aggregation = new HistoryAggregationTick(HistoryType.Last), FromTime = t0, ToTime = t0.AddHours(1), CancellationToken = CancellationToken.None
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(1500, ticks.Length);
        Assert.Equal((t0.Ticks, 100.0), (ticks[0].TicksLeft, ticks[0].Price));
        vendor.Disconnect();
    }
}

public class QuaroTroSigningTests
{
    [Fact]
    public void PrivateGet_SignatureAcceptedByServer_TamperedQueryRefused()
    {
        using var server = new QuavaBexTestServer("t", "key", "a1b2c3");
        var builder = new QuaroTro.API.RequestBuilders.QuavaBexPrivateRequestBuilder(server.HttpUrl, "/account", HttpMethod.Get, "0xa1b2c3")
            .AddOrUpdateParameter("market_id", "BTC-USD");
        var ts = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        var signature = builder.GenerateSignature(ts);
        using var http = new HttpClient();
        HttpStatusCode Send(string url)
        {
            var request = new HttpRequestMessage(HttpMethod.Get, url);
            request.Headers.Add("RBT-API-KEY", "key");
            request.Headers.Add("RBT-TS", ts.ToString());
            request.Headers.Add("RBT-SIGNATURE", signature);
            return http.Send(request).StatusCode;
        }
        Assert.Equal(HttpStatusCode.OK, Send(builder.UrlAndQuery));
        Assert.Equal(HttpStatusCode.Unauthorized, Send(builder.UrlAndQuery.Replace("BTC-USD", "ETH-USD")));
    }
}
