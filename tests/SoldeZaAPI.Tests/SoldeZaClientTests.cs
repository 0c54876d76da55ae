using System.Net;
using Refit;
using SoldeZa.API;
using SoldeZa.API.Models;
using SoldeZa.API.Models.Authorization;
using SoldeZa.API.Models.Trading;
using SoldeZaServer;
using Xunit;

namespace SoldeZaAPI.Tests
{
    public class SoldeZaClientTests
    {
        private static readonly TimeSpan Timeout = TimeSpan.FromSeconds(60);

        private static SoldeZaClient CreateClient(SoldeZaExchangeServer server) =>
            new SoldeZaClient(new SoldeZaConfig { BaseRestUrl = server.RestUrl, BaseWebSocketUrl = server.WebSocketUrl })
            {
                DeviceId = "device-1"
            };

        private static SoldeZaSendOrderRequest Order(string buying, double buyingQty, string selling, double sellingQty) =>
            new SoldeZaSendOrderRequest { Type = "limit", BuyingCurrency = buying, BuyingQuantity = buyingQty, SellingCurrency = selling, SellingQuantity = sellingQty };

        [Fact]
        public async Task Login_StoresJwt_AndLaterRequestsCarryIt()
        {
            await using var server = await SoldeZaExchangeServer.StartAsync();
            var client = CreateClient(server);
            using var cts = new CancellationTokenSource(Timeout);

            // Without a JWT the bearer header goes out empty and the server refuses the order.
            var refused = await Assert.ThrowsAsync<ApiException>(() => client.TradingApi.SendOrderAsync(Order("BTC", 2, "EUR", 100000), cts.Token));
            Assert.Equal(HttpStatusCode.Unauthorized, refused.StatusCode);

            var login = await client.AuthenticationApi.LoginAsync(new SoldeZaLoginRequest { Username = "alice", Password = "secret" }, cts.Token);
            Assert.False(string.IsNullOrEmpty(login.Token));
            client.JwtToken = login.Token;

            var order = await client.TradingApi.SendOrderAsync(Order("BTC", 2, "EUR", 100000), cts.Token);
            Assert.False(string.IsNullOrEmpty(order.OrderId));
            Assert.Equal("BTC", order.BuyingCurrency);
            Assert.Equal(100000, order.SellingQuantity);
        }

        [Fact]
        public async Task StreamMessage_BecomesSoldeZaData()
        {
            await using var server = await SoldeZaExchangeServer.StartAsync();
            var client = CreateClient(server);
            using var cts = new CancellationTokenSource(Timeout);
            client.JwtToken = (await client.AuthenticationApi.LoginAsync(new SoldeZaLoginRequest { Username = "bob", Password = "pw" }, cts.Token)).Token;
            await client.TradingApi.SendOrderAsync(Order("BTC", 2, "EUR", 100000), cts.Token); // bid 50000
            await client.TradingApi.SendOrderAsync(Order("EUR", 51000, "BTC", 1), cts.Token);  // ask 51000

            var received = new TaskCompletionSource<SoldeZaData>(TaskCreationOptions.RunContinuationsAsynchronously);
            var stream = client.CreateStream(new[] { "BTCEUR" });
            stream.Message += (_, e) => received.TrySetResult(e.Data);
            stream.Error += (_, e) => received.TrySetException(e.Exception);
            stream.Connect(cts.Token);
            try
            {
                Assert.True(stream.Connected);
                var data = await received.Task.WaitAsync(Timeout);
                Assert.Equal("BTCEUR", data.Tick.Pair);
                Assert.Equal(50000, data.Tick.Bid);
                Assert.Equal(51000, data.Tick.Ask);
            }
            finally
            {
                stream.Disconnect();
            }
        }
    }
}
