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

            // values the REST quote and trades don't hold (170.00/170.30, last 171.00), so only the stream brings them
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
