using BybitV5API.API;
using BybitV5API.API.Models;
using BybitV5API.Market;
using BybitV5API.Trading;
using BybitV5API.Utils;
using ExchangeServers;

namespace StreamClients.Tests;

/// <summary>
/// 024: the Bybit V5 clients against the replacement Bybit server.
/// </summary>
public class BybitV5ApiTests
{
    private const string API_KEY = "test-key";
    private const string SECRET = "test-secret";

    private static BybitClientSettings Settings(BybitServer server, string secret = SECRET) =>
        new("auto", "classic", "classic", "auto", false, false, string.Empty)
        {
            Rest = server.HttpUrl,
            ServerTimeRest = server.HttpUrl,
            SpotWss = server.SpotWss,
            UseSpot = true,
            ApiKey = API_KEY,
            SecretKey = secret
        };

    [Fact]
    public void InstrumentsAndCandles_ComeBackAsModels()
    {
        using var server = new BybitServer(API_KEY, SECRET);
        server.AddSpotInstrument("BTCUSDT", "BTC", "USDT", "0.01");
        server.AddSpotInstrument("ETHUSDT", "ETH", "USDT", "0.05");
        server.AddSpotInstrument("OLDUSDT", "OLD", "USDT", "0.1", status: "Closed");
        var client = new BybitMarketClient(Settings(server));

        var symbols = client.GetSpotSymbols(CancellationToken.None, out var error);

        Assert.True(string.IsNullOrEmpty(error), error);
        Assert.Equal(["BTCUSDT", "ETHUSDT"], symbols.Select(s => s.BybitSymbolId));
        Assert.Equal(0.05, symbols[1].Price!.Step);
        Assert.Equal(BybitCategory.Spot, symbols[0].Category);

        var to = new DateTime(2024, 1, 2, 0, 10, 0, DateTimeKind.Utc);
        var candles = client.GetLastHistoryCandles(symbols[0], to.AddMinutes(-10), to, BybitCandlePeriod.Min1, CancellationToken.None, out error);

        Assert.True(string.IsNullOrEmpty(error), error);
        Assert.Equal(11, candles.Length);
        Assert.Equal(to, candles[0].Time);
        var k = new DateTimeOffset(to).ToUnixTimeMilliseconds() / 60_000;
        Assert.Equal(100 + k % 50, candles[0].Open);
        Assert.Equal(candles[0].Open + 1, candles[0].Close);
        Assert.Equal(1 + k % 7, candles[0].Volume);
    }

    // 1501 minutes come back in two pages (1000 + 501); the page boundary's candle only once.
    [Fact]
    public void CandlesOverMoreThanOnePage_ComeBackOnceEach()
    {
        using var server = new BybitServer(API_KEY, SECRET);
        server.AddSpotInstrument("BTCUSDT", "BTC", "USDT", "0.01");
        var client = new BybitMarketClient(Settings(server));
        var btc = client.GetSpotSymbols(CancellationToken.None, out _).Single();

        var to = new DateTime(2024, 1, 2, 0, 0, 0, DateTimeKind.Utc);
        var candles = client.GetLastHistoryCandles(btc, to.AddMinutes(-1500), to, BybitCandlePeriod.Min1, CancellationToken.None, out var error);

        Assert.True(string.IsNullOrEmpty(error), error);
        Assert.Equal(1501, candles.Length);
        Assert.Equal(1501, candles.Select(c => c.Time).Distinct().Count());
    }

    [Fact]
    public void SignedRequest_CarriesTheBuildersHmacSignature()
    {
        using var server = new BybitServer(API_KEY, SECRET);
        var client = new BybitTradingClient(Settings(server));
        var forged = new BybitTradingClient(Settings(server, secret: "other-secret"));
        try
        {
            var balances = client.GetWalletBalance(BybitAccountType.UNIFIED, CancellationToken.None, out var error);

            Assert.Null(error);
            var wallet = Assert.Single(balances);
            Assert.Equal(BybitAccountType.UNIFIED, wallet.AccountType);
            Assert.Equal(1500.5, wallet.TotalEquity);
            Assert.Equal("USDT", Assert.Single(wallet.Coins).Coin);

            // The same request signed with another secret is refused by the server.
            Assert.Empty(forged.GetWalletBalance(BybitAccountType.UNIFIED, CancellationToken.None, out error));
            Assert.Equal("[10004] error sign!.", error);
        }
        finally
        {
            client.Disconnect();
            forged.Disconnect();
        }
    }

    [Fact]
    public void SubscribedQuoteTopic_DeliversQuotesToTheListener()
    {
        using var server = new BybitServer(API_KEY, SECRET);
        server.AddSpotInstrument("BTCUSDT", "BTC", "USDT", "0.01");
        var client = new BybitMarketClient(Settings(server));
        var quotes = new List<(BybitSymbol Symbol, BybitRealtimeMarketQuote Quote)>();
        client.OnMarketQuote += (symbol, quote) => { lock (quotes) quotes.Add((symbol, quote)); };

        Assert.True(client.Connect(CancellationToken.None, "test-" + Guid.NewGuid(), out var error), error);
        try
        {
            var btc = client.GetSpotSymbols(CancellationToken.None, out _).Single();
            client.SubscribeQuote(btc, CancellationToken.None);

            Assert.True(Wait.Until(() => server.SubscribersOf("orderbook.1.BTCUSDT").Length == 1));
            server.PublishOrderBook1("BTCUSDT", 42000.5, 1.25, 42001, 0.75);

            Assert.True(Wait.Until(() => { lock (quotes) return quotes.Count > 0; }));
            var (symbol, quote) = quotes[0];
            Assert.Same(btc, symbol);
            Assert.Equal((42000.5, 1.25, 42001.0, 0.75), (quote.BidPrice, quote.BidSize, quote.AskPrice, quote.AskSize));
        }
        finally
        {
            client.Disconnect();
        }
    }

    [Fact]
    public void DisconnectedClient_IsNoLongerConnected()
    {
        using var server = new BybitServer(API_KEY, SECRET);
        var client = new BybitMarketClient(Settings(server));
        Assert.True(client.Connect(CancellationToken.None, "test-" + Guid.NewGuid(), out var error), error);

        client.Disconnect();

        Assert.False(client.IsConnected);
    }
}
