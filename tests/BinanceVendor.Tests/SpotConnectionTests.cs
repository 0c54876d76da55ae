using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

[Collection(SpotCollection.Name)]
public sealed class SpotConnectionTests
{
    private readonly SpotFixture fixture;

    public SpotConnectionTests(SpotFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_and_lists_the_exchanges_symbols_with_their_filters()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        Assert.Equal(new[] { "BTCUSD_PERP", "BTCUSDT", "ETHUSDT" }, symbols.Select(s => s.Id).OrderBy(id => id).ToArray());

        var eth = fixture.Connection.BusinessObjects.GetSymbol("ETHUSDT");
        Assert.Equal((SymbolType.Crypto, 0.01, 0.0001), (eth.SymbolType, eth.TickSize, eth.LotStep));
        Assert.Contains(fixture.Connection.BusinessObjects.Assets, a => a.Id == "USDT");
        Assert.Contains("GET /api/v3/exchangeInfo", fixture.Server.Requests);

        // Ping asks the exchange's connectivity test.
        Assert.Equal(PingEnum.Connected, fixture.Connection.Ping().State);
        Assert.Contains("GET /api/v3/ping", fixture.Server.Requests);
    }

    [Fact]
    public void Subscribing_brings_the_days_statistics_to_the_symbol()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT");
        DayBar dayBar = null;
        DayBarHandler onDayBar = (_, d) => dayBar = d;
        btc.NewDayBar += onDayBar;
        try
        {
            SpotFixture.WaitFor(() => dayBar != null, "the day bar");
            Assert.Equal((29999.99, 30000.01, 30000d), (btc.Bid, btc.Ask, btc.Last));
            Assert.True(btc.Volume > 0);
        }
        finally
        {
            btc.NewDayBar -= onDayBar;
        }
    }

    [Fact]
    public void Loads_history_bars_from_the_candles()
    {
        var eth = fixture.Connection.BusinessObjects.GetSymbol("ETHUSDT");
        var to = new DateTime(DateTime.UtcNow.Year, DateTime.UtcNow.Month, DateTime.UtcNow.Day, DateTime.UtcNow.Hour, 0, 0, DateTimeKind.Utc).AddHours(-1);
        var from = to.AddHours(-3);

        var bars = eth.GetHistory(Period.HOUR1, from, to).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(new[] { from, from.AddHours(1), from.AddHours(2), to }, bars.Select(b => b.TimeLeft).ToArray());
        // The server's price moves one tick per bar number (mod 10): each bar closes where the next opens.
        Assert.Equal(bars[1].Open, bars[0].Close);
        Assert.True(bars.All(b => b.Volume > 0 && b.High >= Math.Max(b.Open, b.Close)));
    }
}
