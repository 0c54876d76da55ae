using System.Text.Json;
using ElraZo.WebSocketApi.Account;
using ElraZo.WebSocketApi.Market;
using TradingPlatform.BusinessLayer;

namespace ElraZo.Tests;

/// <summary>
/// The two sockets of a live connection: market events (quotes, time and sales) and account events (orders). The
/// market events' type field and values are hidden strings (markers in this build): the tests give the server those.
/// </summary>
[Collection(ElraZoCollection.Name)]
public sealed class ElraZoStreamTests
{
    private readonly ElraZoFixture fixture;

    public ElraZoStreamTests(ElraZoFixture fixture)
    {
        this.fixture = fixture;
        fixture.Server.MarketEventTypeField = a.r.냎냝();
        fixture.Server.MarketEventTypes["quote"] = a.r.낒낒();
        fixture.Server.MarketEventTypes["timesale"] = a.r.낒낭();
    }

    [Fact]
    public void StreamEventsOfAnotherType_AreReadAsNull()
    {
        var market = new JsonSerializerOptions { Converters = { new MarketEventJsonConverter() } };
        Assert.Null(JsonSerializer.Deserialize<MessageMarketEventBase>($"{{\"{a.r.냎냝()}\":\"other\",\"symbol\":\"AAPL\"}}", market));

        var account = new JsonSerializerOptions { Converters = { new MessageAccountConverter() } };
        Assert.Null(JsonSerializer.Deserialize<MessageAccountBase>("{\"event\":\"other\",\"id\":1}", account));
    }

    [Fact]
    public void StreamedQuoteAndTimeSaleReachTheSymbol()
    {
        var live = fixture.CreateConnection(ElraZoFixture.Token, ElraZo.CONNECTION_REAL);
        Assert.True(live.Connect().Success);
        try
        {
            var aapl = live.GetSymbol(new GetSymbolRequestParameters { SymbolId = "AAPL" });
            var quotes = new List<Quote>();
            var lasts = new List<Last>();
            QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
            LastHandler onLast = (_, l) => { lock (lasts) lasts.Add(l); };
            aapl.NewQuote += onQuote;
            aapl.NewLast += onLast;
            ElraZoFixture.WaitFor(() => fixture.Server.Sessions.Any(s => s.State.TryGetValue("filter", out var f) && ((string[])f).Contains(a.r.낒낭())), "the subscription");

            // values the REST quote and trades don't hold before the push (170.00/170.30, last 171.00)
            var time = DateTime.UtcNow.AddSeconds(-1);
            fixture.Server.PushQuote("AAPL", 171.11, 11, 171.22, 22, time);
            fixture.Server.PushTrade("AAPL", 171.40, 5, time);
            ElraZoFixture.WaitFor(() => { lock (quotes) return quotes.Any(q => q.Bid == 171.11); }, "the streamed quote");
            ElraZoFixture.WaitFor(() => { lock (lasts) return lasts.Any(l => l.Price == 171.40); }, "the streamed trade");
            var quote = quotes.First(q => q.Bid == 171.11);
            Assert.Equal((11d, 171.22, 22d), (quote.BidSize, quote.Ask, quote.AskSize));
            var last = lasts.First(l => l.Price == 171.40);
            // above the server's ask: a buyer's trade
            Assert.Equal((5d, AggressorFlag.Buy), (last.Size, last.AggressorFlag));
            aapl.NewQuote -= onQuote;
            aapl.NewLast -= onLast;
        }
        finally
        {
            live.Disconnect();
            // the fixture's quote back (a pushed quote is the server's quote)
            fixture.Server.SetQuote("AAPL", 170.00, 200, 170.30, 300, ElraZoFixture.HistoryStart.AddDays(1));
        }
    }

    [Fact]
    public void StreamedQuoteIsTheOneMarketOrdersFillAtAndPollsAnswer()
    {
        // a streamed quote once changed nothing on the server: fills and polls kept the older quote (400.50 ask)
        var live = fixture.CreateConnection(ElraZoFixture.Token, ElraZo.CONNECTION_REAL);
        Assert.True(live.Connect().Success);
        var msft = live.GetSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
        var polled = fixture.Symbol("MSFT");
        var streamed = false;
        var polledAsk = double.NaN;
        QuoteHandler onStream = (_, q) => streamed |= q.Ask == 402.20;
        QuoteHandler onPoll = (_, q) => polledAsk = q.Ask;
        msft.NewQuote += onStream;
        try
        {
            ElraZoFixture.WaitFor(() => fixture.Server.Sessions.Any(s => s.State.TryGetValue("symbols", out var x) && ((string[])x).Contains("MSFT")), "the subscription");
            fixture.Server.PushQuote("MSFT", 402.10, 3, 402.20, 4, DateTime.UtcNow);
            ElraZoFixture.WaitFor(() => streamed, "the streamed quote");
            var account = live.BusinessObjects.GetAccount(ElraZoFixture.AccountId);
            foreach (var side in new[] { Side.Buy, Side.Sell })
                Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = msft, Account = account, Side = side, OrderTypeId = OrderType.Market, Quantity = 5, TimeInForce = TimeInForce.GoodForDay });
            var trades = live.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddDays(-1), To = DateTime.UtcNow.AddDays(1) });
            Assert.Equal(new[] { 402.20, 402.10 }, trades.Where(t => t.Symbol?.Name == "MSFT" && Math.Abs(t.Quantity) == 5).OrderBy(t => t.Side).Select(t => t.Price));

            polled.NewQuote += onPoll;
            ElraZoFixture.WaitFor(() => polledAsk == 402.20, "the polled quote to be the streamed one");
        }
        finally
        {
            polled.NewQuote -= onPoll;
            msft.NewQuote -= onStream;
            live.Disconnect();
            fixture.Server.SetQuote("MSFT", 399.50, 5, 400.50, 7, ElraZoFixture.HistoryStart.AddDays(1));
        }
    }

    [Fact]
    public void OrderEventsOnTheAccountStreamUpdateOrdersAndPositions()
    {
        var live = fixture.CreateConnection(ElraZoFixture.Token, ElraZo.CONNECTION_REAL);
        Assert.True(live.Connect().Success);
        try
        {
            var msft = live.GetSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
            ElraZoFixture.WaitFor(() => fixture.Server.Sessions.Any(s => s.Path.Contains("accounts") && s.State.ContainsKey("events")), "the account subscription");

            // an order placed elsewhere appears through its event (whose "event" key was once looked up as "Event", so no
            // order event was read)
            var reply = fixture.Server.SubmitOrder(ElraZoFixture.AccountId, new() { ["class"] = "equity", ["symbol"] = "MSFT", ["side"] = "buy", ["quantity"] = "1", ["type"] = "limit", ["duration"] = "gtc", ["price"] = "300" });
            var id = System.Text.Json.Nodes.JsonNode.Parse(reply)!["order"]!["id"]!.ToString();
            ElraZoFixture.WaitFor(() => Core.Instance.GetOrderById(id, live.Id) != null, "the open order");

            // a cancel's event removes it
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = Core.Instance.GetOrderById(id, live.Id) }).Status);
            ElraZoFixture.WaitFor(() => Core.Instance.GetOrderById(id, live.Id) == null, "the cancelled order to go");

            // a fill reloads the positions
            fixture.Server.SubmitOrder(ElraZoFixture.AccountId, new() { ["class"] = "equity", ["symbol"] = "MSFT", ["side"] = "buy", ["quantity"] = "3", ["type"] = "market", ["duration"] = "day" });
            ElraZoFixture.WaitFor(() => live.BusinessObjects.Positions.Any(p => p.Symbol == msft && p.Quantity == 3), "the MSFT position");
        }
        finally
        {
            live.Disconnect();
        }
    }
}
