// Stand-in for the exchange's market data (replacement server for tests): a few symbols with a
// mid price, tick and step, from which book, klines and stream messages are computed.
using System.Globalization;

namespace BinanceServer;

public sealed record SymbolInfo(string Symbol, string BaseAsset, string QuoteAsset, decimal Mid, decimal Tick, decimal Step);

public sealed class MarketState
{
    public IReadOnlyDictionary<string, SymbolInfo> Symbols { get; }

    public MarketState(IEnumerable<SymbolInfo> symbols)
    {
        Symbols = symbols.ToDictionary(s => s.Symbol, StringComparer.Ordinal);
    }

    public static MarketState Default => new(
    [
        new SymbolInfo("BTCUSDT", "BTC", "USDT", 30000m, 0.01m, 0.00001m),
        new SymbolInfo("ETHUSDT", "ETH", "USDT", 2000m, 0.01m, 0.0001m),
        new SymbolInfo("BTCUSD_PERP", "BTC", "USD", 30000m, 0.1m, 1m),
    ]);

    public decimal BestBid(SymbolInfo s) => s.Mid - s.Tick;
    public decimal BestAsk(SymbolInfo s) => s.Mid + s.Tick;

    /// <summary>Level i (0-based) of a side: one tick further from the mid per level, quantity i+1 steps x 100.</summary>
    public (decimal Price, decimal Quantity) Level(SymbolInfo s, bool bid, int i)
        => (bid ? s.Mid - s.Tick * (i + 1) : s.Mid + s.Tick * (i + 1), s.Step * 100 * (i + 1));

    /// <summary>Interval text ("1m", "5m", "1h", "1d", "1w") in milliseconds; 0 when unknown.</summary>
    public static long IntervalMs(string interval)
    {
        if (string.IsNullOrEmpty(interval) || interval.Length < 2 || !long.TryParse(interval[..^1], out var n) || n <= 0)
            return 0;
        return interval[^1] switch
        {
            'm' => n * 60_000L,
            'h' => n * 3_600_000L,
            'd' => n * 86_400_000L,
            'w' => n * 604_800_000L,
            _ => 0
        };
    }

    /// <summary>
    /// Price at a time: the mid moved by (bar number mod 10) ticks, so consecutive bars differ and the
    /// same time always gives the same price.
    /// </summary>
    public decimal PriceAt(SymbolInfo s, long timeMs, long intervalMs) => s.Mid + s.Tick * ((timeMs / intervalMs) % 10);

    public sealed record Bar(long OpenTime, decimal Open, decimal High, decimal Low, decimal Close, decimal Volume, long CloseTime, int Trades);

    public Bar BarAt(SymbolInfo s, long openTime, long intervalMs)
    {
        var open = PriceAt(s, openTime, intervalMs);
        var close = PriceAt(s, openTime + intervalMs, intervalMs);
        var volume = s.Step * 1000 * (1 + (openTime / intervalMs) % 5);
        return new Bar(openTime, open, Math.Max(open, close) + s.Tick, Math.Min(open, close) - s.Tick, close, volume, openTime + intervalMs - 1, (int)(1 + (openTime / intervalMs) % 7));
    }

    /// <summary>Bars from the first interval boundary at or after start up to end, at most limit.</summary>
    public List<Bar> Bars(SymbolInfo s, long intervalMs, long start, long end, int limit)
    {
        var bars = new List<Bar>();
        var t = (start + intervalMs - 1) / intervalMs * intervalMs;
        for (; t <= end && bars.Count < limit; t += intervalMs)
            bars.Add(BarAt(s, t, intervalMs));
        return bars;
    }

    public static string D(decimal value) => value.ToString(CultureInfo.InvariantCulture);
}
