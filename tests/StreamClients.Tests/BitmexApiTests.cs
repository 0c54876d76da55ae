using System.Collections.Concurrent;
using Bitmex.Api;
using Bitmex.Api.Business;
using Bitmex.Api.Business.Commands;
using Bitmex.Api.Business.Commands.Arguments;
using Bitmex.Api.Business.Requests;
using Bitmex.Api.Models;
using ExchangeServers;
using Mitano.Utilities.ResponseWaiter;

namespace StreamClients.Tests;

/// <summary>
/// 071: the BitMEX client against the replacement BitMEX server.
/// </summary>
public class BitmexApiTests
{
    private const string API_KEY = "bitmex-key";
    private const string SECRET = "bitmex-secret";

    private static BitmexClient Client(BitmexServer server, string secret = SECRET) => new(new BitmexConfig
    {
        BaseRestUrl = server.HttpUrl,
        BaseSocketUrl = server.RealtimeUrl,
        ApiKey = API_KEY,
        ApiSecret = secret
    });

    [Fact]
    public void AuthorisationAndTopicSubscription_AreAnsweredAndMatched()
    {
        using var server = new BitmexServer(API_KEY, SECRET);
        var client = Client(server);
        var forged = Client(server, secret: "other-secret");
        var late = Client(server);
        var messages = new ConcurrentQueue<BitmexDataMessage>();
        var lateMessages = new ConcurrentQueue<BitmexDataMessage>();
        client.NewDataMessage += (_, e) => messages.Enqueue(e.DataMessage);
        late.NewDataMessage += (_, e) => lateMessages.Enqueue(e.DataMessage);
        try
        {
            client.Connect();
            Assert.True(client.IsConnected);

            var auth = client.Authorize(CancellationToken.None);
            Assert.True(auth.Success);
            Assert.Equal(BitmexCommandType.Authorize, ((IResponse<BitmexCommand>)auth).Key.Type);
            Assert.True(server.IsAuthorised(server.Sessions.Single()));

            var topic = new BitmexTopicArgumentContainer { Type = BitmexTopicType.Quote, Value = "XBTUSD" };
            var subscribed = client.SubscribeTopic(CancellationToken.None, topic);
            Assert.True(subscribed.Success);
            Assert.Equal(new BitmexCommand { Type = BitmexCommandType.Subscribe, Arguments = [topic] }, ((IResponse<BitmexCommand>)subscribed).Key);

            server.PublishQuote("XBTUSD", 42000.5, 10, 42001, 20);
            Assert.True(Wait.Until(() => !messages.IsEmpty));
            var quote = Assert.Single(Assert.IsType<BitmexDataMessage<BitmexQuote>>(messages.Single()).Data);
            Assert.Equal(("XBTUSD", 42000.5, 42001.0), (quote.Symbol, quote.BidPrice, quote.AskPrice));

            // a later subscriber gets the current quote at once
            late.Connect();
            Assert.True(late.SubscribeTopic(CancellationToken.None, topic).Success);
            Assert.True(Wait.Until(() => !lateMessages.IsEmpty));
            Assert.Equal(42001.0, Assert.Single(Assert.IsType<BitmexDataMessage<BitmexQuote>>(lateMessages.Single()).Data).AskPrice);

            // A signature made with another secret is refused, and the refusal is matched too.
            forged.Connect();
            var refused = forged.Authorize(CancellationToken.None);
            Assert.False(refused.Success);
            Assert.Equal("Signature not valid.", refused.Error);
        }
        finally
        {
            client.Disconnect();
            forged.Disconnect();
            late.Disconnect();
        }
    }

    [Fact]
    public void ConnectAfterDisconnect_OpensTheSocketAgain()
    {
        using var server = new BitmexServer(API_KEY, SECRET);
        var client = Client(server);
        try
        {
            client.Connect();
            var socket = (WebSocket4Net.WebSocket)typeof(BitmexClient).GetField("webSocket", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.GetValue(client);
            client.Disconnect();
            Assert.True(Wait.Until(() => socket.State == WebSocket4Net.WebSocketState.Closed));

            client.Connect();
            Assert.True(client.IsConnected);
            Assert.True(client.Authorize(CancellationToken.None).Success);
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void RestOrderPlacement_IsSigned()
    {
        using var server = new BitmexServer(API_KEY, SECRET);

        BitmexResponse<BitmexOrder> Place(BitmexClient client)
        {
            var request = BitmexRequest.CreatePlaceOrder();
            request.Symbol = "XBTUSD";
            request.Side = BitmexSide.Buy;
            request.OrderType = BitmexOrderType.Limit;
            request.OrderQuantity = 100;
            request.Price = 42000.5;
            request.Text = "from test";
            return client.PlaceOrder(request, CancellationToken.None);
        }

        var placed = Place(Client(server));
        Assert.Null(placed.Error);
        Assert.False(string.IsNullOrEmpty(placed.Result.OrderId));
        Assert.Equal(("XBTUSD", BitmexSide.Buy, 100.0, 42000.5), (placed.Result.Symbol, placed.Result.Side.Value, placed.Result.OrderQuantity.Value, placed.Result.Price.Value));

        var refused = Place(Client(server, secret: "other-secret"));
        Assert.Null(refused.Result);
        Assert.Equal("Signature not valid.", refused.Error);

        // a market buy fills at once at the quote's offer
        server.PublishQuote("XBTUSD", 42000.5, 10, 42001, 20);
        var market = BitmexRequest.CreatePlaceOrder();
        market.Symbol = "XBTUSD";
        market.Side = BitmexSide.Buy;
        market.OrderType = BitmexOrderType.Market;
        market.OrderQuantity = 100;
        var filled = Client(server).PlaceOrder(market, CancellationToken.None).Result;
        Assert.Equal((BitmexOrderStatus.Filled, 0.0, 42001.0), (filled.Status.Value, filled.LeavesQuantity.Value, filled.FillPrice.Value));
    }
}
