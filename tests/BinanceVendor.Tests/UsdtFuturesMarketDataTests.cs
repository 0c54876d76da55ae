using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

[Collection(UsdtFuturesCollection.Name)]
public sealed class UsdtFuturesMarketDataTests
{
    private readonly UsdtFuturesFixture fixture;

    public UsdtFuturesMarketDataTests(UsdtFuturesFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_and_lists_the_usdt_contracts()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        Assert.Equal(new[] { "BTCUSDT", "ETHUSDT" }, symbols.Select(s => s.Id).OrderBy(id => id).ToArray());

        var btc = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT");
        Assert.Equal((0.01, 0.001), (btc.TickSize, btc.LotStep));
        // Mark prices and funding are read before the symbols; ping asks the futures connectivity test.
        Assert.Contains("GET /fapi/v1/premiumIndex", fixture.Server.Requests);
        Assert.Equal(PingEnum.Connected, fixture.Connection.Ping().State);
        Assert.Contains("GET /fapi/v1/ping", fixture.Server.Requests);
    }

    [Fact]
    public void Subscribing_brings_the_contracts_day_statistics()
    {
        var eth = fixture.Connection.BusinessObjects.GetSymbol("ETHUSDT");
        DayBar dayBar = null;
        DayBarHandler onDayBar = (_, d) => dayBar ??= d;
        eth.NewDayBar += onDayBar;
        try
        {
            SpotFixture.WaitFor(() => dayBar != null, "the day bar");
            Assert.Equal((1999.99, 2000.01), (eth.Bid, eth.Ask));
        }
        finally
        {
            eth.NewDayBar -= onDayBar;
        }
    }

    [Fact]
    public void Loads_history_bars_with_the_funding_rates()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT");
        var to = new DateTime(2026, 12, 1, 8, 0, 0, DateTimeKind.Utc);
        var from = to.AddHours(-16);

        var bars = btc.GetHistory(Period.HOUR4, from, to).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(5, bars.Length);
        Assert.Contains("GET /fapi/v1/klines", fixture.Server.Requests);
        // Funding settles at 0, 8 and 16 h: each bar takes the rate settled after its start within its span.
        Assert.Contains("GET /fapi/v1/fundingRate", fixture.Server.Requests);
        Assert.Contains(bars, b => b.FundingRate == 0.0001);
    }

    // The top-of-book keeper (diff-driven level 1): a diff whose first bid lies below the best bid 100 and whose second
    // removes it moves the best bid to 99, so a quote of 99 comes out.
    [Fact]
    public void A_diff_removing_the_best_bid_behind_a_lower_level_yields_the_new_best_bid()
    {
        var tracker = new global::BinanceVendor.Business.BinanceTopOfBookTracker();
        tracker.Load(new BinanceAPI.Models.MarketData.BinanceOrderBook { BidsArray = [[99m, 1m], [100m, 1m]], AsksArray = [[101m, 1m]] });

        var ticker = tracker.Update(new BinanceAPI.Models.MarketData.BinanceDiffDepth { Symbol = "BTCUSDT", BidsArray = [[99m, 2m], [100m, 0m]], AsksArray = [] });

        Assert.NotNull(ticker);
        Assert.Equal((99m, 2m, 101m), (ticker.BidPrice, ticker.BidQuantity, ticker.AskPrice));
    }
}
