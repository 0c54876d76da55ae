using BinanceAPI.Clients;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Constants;
using BinanceAPI.QueryParams;
using BinanceServer;
using Xunit;

namespace BinanceAPI.Tests;

public class RestClientTests : IAsyncLifetime
{
    private BinanceTestServer server;

    public async Task InitializeAsync()
    {
        TestSetup.Init();
        server = await BinanceTestServer.StartAsync();
        server.Trading.AddAccount(TestSetup.ApiKey, TestSetup.SecretKey, new Dictionary<string, decimal> { ["USDT"] = 10000m, ["BTC"] = 1m });
    }

    public async Task DisposeAsync() => await server.DisposeAsync();

    private static BinanceApiLimiter Limiter(string name) => BinanceApiLimiter.Create(name + Guid.NewGuid(), BinanceApiLimitsRule.Spot, BinanceApiLimitsRule.PortfolioMargin);

    [Fact]
    public async Task SpotMarketData_ExchangeInfoKlinesAndOrderBook_ComeBackAsModels()
    {
        var client = new BinanceSpotMarketDataClient(TestSetup.Config(server.BaseAddress), Limiter("md"), null);

        var info = await client.GetExchangeInfoAsync(BinanceRequestPriority.Medium, default);
        Assert.Null(info.Error);
        var btc = Assert.Single(info.Content.Symbols, s => s.Name == "BTCUSDT");
        Assert.Equal("USDT", btc.QuoteAsset);
        Assert.Equal(0.01, btc.Filters.Single(f => f.Type == BinanceAPI.Models.MarketData.BinanceSymbolFilter.FilterTypeForPrice).TickSize);

        // 3 one-minute bars from a minute whose number ends in 3: the server moves the price one tick per bar.
        const long minute = 60_000;
        var start = 28_000_003 * minute;
        var bars = await client.GetCandlestickDataAsync("BTCUSDT", BinanceBarInterval.MINUTE1, start, start + 2 * minute, BinanceRequestPriority.Medium, default);
        Assert.Null(bars.Error);
        Assert.Equal(3, bars.Content.Length);
        Assert.Equal(start, bars.Content[0].OpenTime);
        Assert.Equal(30000.03m, bars.Content[0].Open);
        Assert.Equal(30000.04m, bars.Content[0].Close);
        Assert.Equal(start + minute - 1, bars.Content[0].CloseTime);

        var book = await client.GetOrderBookAsync("BTCUSDT", 5, BinanceRequestPriority.Medium, default);
        Assert.Null(book.Error);
        Assert.Equal(5, book.Content.Bids.Count);
        Assert.Equal(29999.99m, book.Content.Bids.Keys.Max());
        Assert.Equal(30000.01m, book.Content.Asks.Keys.Min());
    }

    [Fact]
    public async Task SignedTrading_NewOrderAccountAndCancel_AreAcceptedAndRead()
    {
        var client = new BinanceSpotTradingClient(TestSetup.Config(server.BaseAddress), Limiter("trade"), null);

        var placed = await client.NewOrderAsync(new BinanceNewOrderQueryParams
        {
            Symbol = "BTCUSDT", Side = BinanceSide.BUY, OrderType = BinanceOrderType.LIMIT, TimeInForce = BinanceTimeInForce.GTC,
            Quantity = 0.01m, Price = 29000m, NewClientOrderId = "my-order-1",
        }, BinanceRequestPriority.High, default);
        Assert.Null(placed.Error);
        Assert.Equal("NEW", placed.Content.Status);
        Assert.Equal("my-order-1", placed.Content.ClientOrderId);
        Assert.Equal(0.01m, placed.Content.OriginQuantity);

        var account = await client.GetAccountInformationAsync(BinanceRequestPriority.High, default);
        Assert.Null(account.Error);
        Assert.True(account.Content.TryGetBalance("USDT", out var usdt));
        Assert.Equal(9710m, usdt.Free);
        Assert.Equal(290m, usdt.Locked);

        var cancelled = await client.CancelOrderAsync(new BinanceCancelOrderQueryParams { Symbol = "BTCUSDT", OrderId = placed.Content.OrderId }, BinanceRequestPriority.High, default);
        Assert.Null(cancelled.Error);
        Assert.Equal("CANCELED", cancelled.Content.Status);
        Assert.Equal(placed.Content.OrderId, cancelled.Content.OrderId);
    }

    [Fact]
    public async Task ErrorReply_BecomesBinanceErrorWithCodeAndMessage()
    {
        // A wrong secret gives a signature the server refuses.
        var client = new BinanceSpotTradingClient(TestSetup.Config(server.BaseAddress, "wrong-secret"), Limiter("err"), null);

        var account = await client.GetAccountInformationAsync(BinanceRequestPriority.High, default);

        Assert.Null(account.Content);
        Assert.Equal(-1022, account.Error.Code);
        Assert.Equal("Signature for this request is not valid.", account.Error.Message);
    }

    [Fact]
    public async Task WeightLimiter_QueuesPast80PercentAndNotifies()
    {
        // A fixed clock at second 59: the server's weight minute never turns, and the limiter's wait
        // for the next minute lasts one second.
        var now = new DateTime(2024, 1, 1, 12, 0, 59, DateTimeKind.Utc);
        server.Clock = () => now;
        BinanceApiLimiter.UtcTimeFunc = () => now;
        try
        {
            var limiter = BinanceApiLimiter.Create("weight" + Guid.NewGuid(), new BinanceApiLimitsRule(BinanceApiLimitsKey.Spot, "x-mbx-used-weight-1m", 10));
            var notices = new List<BinanceApiLimiterEventArgs>();
            limiter.Notification += (_, e) => notices.Add(e);
            var client = new BinanceSpotMarketDataClient(TestSetup.Config(server.BaseAddress), limiter, null);

            // Each ping weighs 1: after 8 (80% of 10) the calls go through the queue, which checks
            // them at High; at 10 used the next call waits for the next minute and is announced.
            for (var i = 0; i < 10; i++)
                Assert.Null((await client.TestConnectivityAsync(BinanceRequestPriority.Medium, default)).Error);
            Assert.Empty(notices);

            var watch = System.Diagnostics.Stopwatch.StartNew();
            Assert.Null((await client.TestConnectivityAsync(BinanceRequestPriority.Medium, default)).Error);

            var notice = Assert.Single(notices);
            Assert.Equal(BinanceApiLimiterNotificationType.LimitReached, notice.Type);
            Assert.Equal(BinanceRequestPriority.High, notice.Priority);
            Assert.True(watch.ElapsedMilliseconds >= 900, $"waited {watch.ElapsedMilliseconds} ms");
            Assert.Equal(11, server.Requests.Count(r => r == "GET /api/v3/ping"));
        }
        finally
        {
            BinanceApiLimiter.UtcTimeFunc = null;
        }
    }

    [Fact]
    public async Task TooManyRequests_CallerCancelledDuringThePause_LaterCallsStillGoThrough()
    {
        // At second 59 the shared pause after a too-many-requests reply lasts one second.
        BinanceApiLimiter.UtcTimeFunc = () => new DateTime(2024, 1, 1, 12, 0, 59, DateTimeKind.Utc);
        try
        {
            var limiter = Limiter("pause");
            var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.Spot, BinanceRequestPriority.Medium);
            Task<Refit.ApiResponse<string>> Reply(System.Net.HttpStatusCode status, string content) => Task.FromResult(new Refit.ApiResponse<string>(
                new HttpResponseMessage(status) { RequestMessage = new HttpRequestMessage(HttpMethod.Get, server.BaseAddress + "/api/v3/ping") },
                content, new Refit.RefitSettings()));

            // The caller whose call met the reply cancels while the pause runs.
            using var cancellation = new CancellationTokenSource();
            var first = await limiter.ApiCall(() => { cancellation.Cancel(); return Reply(System.Net.HttpStatusCode.TooManyRequests, null); }, metadata, cancellation.Token);
            Assert.Null(first.Content);

            var next = await limiter.ApiCall(() => Reply(System.Net.HttpStatusCode.OK, "pong"), metadata, default);
            Assert.Null(next.Error);
            Assert.Equal("pong", next.Content);
        }
        finally
        {
            BinanceApiLimiter.UtcTimeFunc = null;
        }
    }

    [Fact]
    public async Task PortfolioMarginCoinM_RoutesByOrderType_AndMergesOpenOrders()
    {
        var client = new BinanceCoinMFuturesPortfolioTradingClient(TestSetup.Config(server.BaseAddress), Limiter("pm"), null);

        var limit = await client.NewOrderAsync(new BinanceNewOrderQueryParams
        {
            Symbol = "BTCUSD_PERP", Side = BinanceSide.BUY, OrderType = BinanceOrderType.LIMIT, TimeInForce = BinanceTimeInForce.GTC, Quantity = 1, Price = 29000m,
        }, BinanceRequestPriority.High, default);
        var stop = await client.NewOrderAsync(new BinanceNewOrderQueryParams
        {
            Symbol = "BTCUSD_PERP", Side = BinanceSide.SELL, OrderType = BinanceOrderType.STOP_MARKET, Quantity = 1, StopPrice = 28000m, NewClientOrderId = "stop-1",
        }, BinanceRequestPriority.High, default);

        Assert.Null(limit.Error);
        Assert.Null(stop.Error);
        Assert.Equal(["POST /papi/v1/cm/order", "POST /papi/v1/cm/conditional/order"], server.Requests.ToArray());
        Assert.Equal("STOP_MARKET", stop.Content.OrderType);
        Assert.Equal("stop-1", stop.Content.ClientOrderId);

        var open = await client.GetCurrentOpenOrdersAsync("BTCUSD_PERP", null, BinanceRequestPriority.High, default);

        Assert.Null(open.Error);
        Assert.Equal(
            new[] { (limit.Content.OrderId, "LIMIT"), (stop.Content.OrderId, "STOP_MARKET") },
            open.Content.Select(o => (o.OrderId, o.OrderType)).OrderBy(o => o.OrderId).ToArray());
    }

    [Fact]
    public async Task CancelOcoByClientListId_SendsNoListId()
    {
        var handler = new RecordingHandler();
        var api = Refit.RestService.For<IBinancePortfolioMarginApi>(new HttpClient(handler) { BaseAddress = new Uri(server.BaseAddress) });

        await api.CancelMarginOcoAsync(new BinanceCancelOCOQueryParams { Symbol = "BTCUSDT", ListClientOrderId = "list-1" }, default);

        Assert.Contains("listClientOrderId=list-1", handler.Query);
        Assert.DoesNotContain("orderListId", handler.Query);
    }

    private class RecordingHandler : HttpMessageHandler
    {
        public string Query;

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            Query = request.RequestUri.Query;
            return Task.FromResult(new HttpResponseMessage(System.Net.HttpStatusCode.OK) { Content = new StringContent("{}") });
        }
    }
}
