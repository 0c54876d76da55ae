using System.Collections.Concurrent;
using BinanceAPI.Business;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Constants;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using BinanceServer;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using Xunit;

namespace BinanceAPI.Tests;

/// <summary>
/// The adapters as the program uses them: under 002's stream connection manager, over a real
/// WebSocket to the local server.
/// </summary>
public class StreamAdapterTests : IAsyncLifetime
{
    private BinanceTestServer server;

    public async Task InitializeAsync()
    {
        TestSetup.Init();
        server = await BinanceTestServer.StartAsync();
        server.Trading.AddAccount(TestSetup.ApiKey, TestSetup.SecretKey, new Dictionary<string, decimal> { ["USDT"] = 10000m });
    }

    public async Task DisposeAsync() => await server.DisposeAsync();

    private sealed class Listener : IStreamListener
    {
        public string Id { get; } = Guid.NewGuid().ToString();
        public StreamConnectionManagerKey ManagerKey { get; } = new(Guid.NewGuid().ToString(), StreamConnectionLibrary.NativeDotNet);
        public BlockingCollection<object> Messages { get; } = new();
        public void OnMessage(StreamMetadata streamMetadata, object message) => Messages.Add(message);
        public void OnStreamReconnected(StreamConnectionKey streamConnectionKey) { }

        public List<object> Take(int count)
        {
            var taken = new List<object>();
            using var timeout = new CancellationTokenSource(TimeSpan.FromSeconds(15));
            while (taken.Count < count)
                taken.Add(Messages.Take(timeout.Token));
            return taken;
        }
    }

    private static List<object> Receive(string endpoint, StreamAdapterFactory adapterFactory, StreamMetadata[] streams, int count)
    {
        var listener = new Listener();
        var manager = StreamConnectionManagerFactory.RegisterListener(listener, new StreamConnectionManagerConfig
        {
            Endpoint = endpoint,
            StreamAdapterFactory = adapterFactory,
            Limits = new StreamConnectionManagerLimits(10, 100, 10),
        });
        try
        {
            manager.Subscribe(listener, streams);
            return listener.Take(count);
        }
        finally
        {
            StreamConnectionManagerFactory.UnregisterListener(listener);
        }
    }

    [Fact]
    public void MarketStreams_BecomeTheirModels()
    {
        var messages = Receive(server.StreamAddress,
            _ => new BinanceStreamConnectionAdapter("market", null, TestSetup.SerializerSettings),
            [
                new StreamMetadata { Name = "btcusdt@bookTicker", Topic = "bookTicker" },
                new StreamMetadata { Name = "btcusdt@trade", Topic = "trade" },
                new StreamMetadata { Name = "ethusdt@kline_1m", Topic = "kline_1m" },
            ], 3);

        var ticker = Assert.Single(messages.OfType<BinanceOrderBookTicker>());
        Assert.Equal(("BTCUSDT", 29999.99m, 30000.01m), (ticker.Symbol, ticker.BidPrice, ticker.AskPrice));
        var trade = Assert.Single(messages.OfType<BinanceTrade>());
        Assert.Equal(("BTCUSDT", 30000.01m), (trade.Symbol, trade.Price));
        var bar = Assert.Single(messages.OfType<BinanceBar>());
        Assert.Equal("ETHUSDT", bar.Symbol);
        Assert.Equal(bar.OpenTime + 59_999, bar.CloseTime);
        Assert.False(bar.IsClosed);
    }

    [Fact]
    public async Task SignedAccountStream_ExecutionReportBecomesBinanceExecution()
    {
        var trading = new BinanceSpotTradingClient(TestSetup.Config(server.BaseAddress), BinanceApiLimiter.Create("acc" + Guid.NewGuid(), BinanceApiLimitsRule.Spot), null);
        var placed = await trading.NewOrderAsync(new BinanceNewOrderQueryParams
        {
            Symbol = "BTCUSDT", Side = BinanceSide.BUY, OrderType = BinanceOrderType.LIMIT, TimeInForce = BinanceTimeInForce.GTC, Quantity = 0.1m, Price = 25000m,
        }, BinanceRequestPriority.High, default);
        Assert.Null(placed.Error);

        // The server only answers a subscription whose HMAC signature matches the account's secret.
        var messages = Receive(server.WsApiAddress,
            _ => new BinanceAccountStreamConnectionAdapter("account", TestSetup.SecretKey, null, TestSetup.SerializerSettings),
            [new StreamMetadata { Name = TestSetup.ApiKey, Topic = "userData" }], 1);

        var execution = Assert.IsType<BinanceExecution>(Assert.Single(messages));
        Assert.Equal(placed.Content.OrderId, execution.OrderId);
        Assert.Equal(("BTCUSDT", "NEW", "NEW", "LIMIT"), (execution.Symbol, execution.ExecutionType, execution.Status, execution.OrderType));
        Assert.Equal(25000m, execution.Price);
    }
}
