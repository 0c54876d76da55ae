// Stands in for: the Kraken exchange's public REST API (GET /0/public/Assets, AssetPairs, Spread, Trades, OHLC, Depth;
// JSON replies in the {"error":[...],"result":{...}} envelope). A small server on 127.0.0.1 (free port) that holds
// assets, asset pairs, trades, bid/ask rows and order books: trades and bid/ask rows are cut by "since", OHLC bars are
// built from the held trades in the asked interval, the book is cut to "count". An unknown pair or path answers with an
// error in the envelope, as the exchange does.
using System.Collections.Concurrent;
using System.Globalization;
using ExchangeServers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace KrakenServer;

public sealed class KrakenTestServer : LocalServer
{
    public sealed record Trade(decimal Time, decimal Price, decimal Volume, bool Buy, bool Market);
    public sealed record BidAsk(long Time, decimal Bid, decimal Ask);
    public sealed record BookLevel(decimal Price, decimal Volume, long Time);

    private sealed class Pair
    {
        public JObject Info;
        public readonly List<Trade> Trades = new();
        public readonly List<BidAsk> Spreads = new();
        public BookLevel[] Bids = Array.Empty<BookLevel>();
        public BookLevel[] Asks = Array.Empty<BookLevel>();
    }

    private readonly ConcurrentDictionary<string, JObject> assets = new();
    private readonly ConcurrentDictionary<string, Pair> pairs = new();
    private int requests;

    /// <summary>The base address the client is pointed at.</summary>
    public string BaseUrl => HttpUrl;

    /// <summary>How many API requests the server answered.</summary>
    public int Requests => requests;

    public void AddAsset(string key, string altName, int decimals)
        => assets[key] = new JObject { ["aclass"] = "currency", ["altname"] = altName, ["decimals"] = decimals, ["display_decimals"] = Math.Min(decimals, 5) };

    public void AddPair(string key, string altName, string baseAsset, string quoteAsset, int pairDecimals, int lotDecimals)
        => pairs[key] = new Pair
        {
            Info = new JObject
            {
                ["altname"] = altName, ["aclass_base"] = "currency", ["base"] = baseAsset, ["aclass_quote"] = "currency",
                ["quote"] = quoteAsset, ["lot"] = "unit", ["pair_decimals"] = pairDecimals, ["lot_decimals"] = lotDecimals,
                ["lot_multiplier"] = 1, ["leverage_buy"] = new JArray(2, 3), ["leverage_sell"] = new JArray(2, 3),
                ["fees"] = new JArray(new JArray(0, 0.26), new JArray(50000, 0.24)), ["fees_maker"] = new JArray { new JArray(0, 0.16) },
                ["fee_volume_currency"] = "ZUSD", ["margin_call"] = 80, ["margin_stop"] = 40
            }
        };

    public void AddTrade(string pair, DateTime time, decimal price, decimal volume, bool buy, bool market = true)
    {
        var p = pairs[pair];
        lock (p)
            p.Trades.Add(new Trade(ToUnix(time), price, volume, buy, market));
    }

    public void AddBidAsk(string pair, DateTime time, decimal bid, decimal ask)
    {
        var p = pairs[pair];
        lock (p)
            p.Spreads.Add(new BidAsk((long)ToUnix(time), bid, ask));
    }

    public void SetBook(string pair, DateTime time, (decimal Price, decimal Volume)[] bids, (decimal Price, decimal Volume)[] asks)
    {
        var p = pairs[pair];
        var t = (long)ToUnix(time);
        lock (p)
        {
            p.Bids = bids.Select(b => new BookLevel(b.Price, b.Volume, t)).ToArray();
            p.Asks = asks.Select(a => new BookLevel(a.Price, a.Volume, t)).ToArray();
        }
    }

    private static decimal ToUnix(DateTime time) => (decimal)(time.ToUniversalTime() - DateTime.UnixEpoch).Ticks / TimeSpan.TicksPerSecond;

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        Interlocked.Increment(ref requests);
        if (request.Method == "HEAD")
            return new HttpResponseData(200, string.Empty);

        var query = request.QueryParameters;
        var parts = request.Path.Trim('/').Split('/');
        if (parts.Length != 3 || parts[0] != "0" || parts[1] != "public")
            return Error("EGeneral:Unknown method");

        switch (parts[2])
        {
            case "Assets":
                return Result(new JObject(assets.OrderBy(a => a.Key).Select(a => new JProperty(a.Key, a.Value))));
            case "AssetPairs":
                return Result(new JObject(pairs.OrderBy(p => p.Key).Select(p => new JProperty(p.Key, p.Value.Info))));
        }

        if (!query.TryGetValue("pair", out var name) || FindPair(name) is not { } found)
            return Error("EQuery:Unknown asset pair");
        var (key, pair) = found;

        lock (pair)
        {
            switch (parts[2])
            {
                case "Trades":
                {
                    // "since" is the id of the last trade seen: the nanoseconds of its time.
                    var since = query.TryGetValue("since", out var s) ? decimal.Parse(s, CultureInfo.InvariantCulture) / 1_000_000_000m : decimal.MinValue;
                    var trades = pair.Trades.Where(t => t.Time > since).OrderBy(t => t.Time).TakeLast(1000).ToList();
                    var rows = new JArray(trades.Select(t => new JArray(Num(t.Price), Num(t.Volume), t.Time, t.Buy ? "b" : "s", t.Market ? "m" : "l", string.Empty)));
                    var last = (trades.Count > 0 ? trades[^1].Time : 0m) * 1_000_000_000m;
                    return Result(new JObject { [key] = rows, ["last"] = decimal.Truncate(last).ToString(CultureInfo.InvariantCulture) });
                }
                case "Spread":
                {
                    var since = query.TryGetValue("since", out var s) ? long.Parse(s, CultureInfo.InvariantCulture) : long.MinValue;
                    var spreads = pair.Spreads.Where(r => r.Time > since).OrderBy(r => r.Time).ToList();
                    var rows = new JArray(spreads.Select(r => new JArray(r.Time, Num(r.Bid), Num(r.Ask))));
                    return Result(new JObject { [key] = rows, ["last"] = spreads.Count > 0 ? spreads[^1].Time : 0 });
                }
                case "OHLC":
                    return Result(Ohlc(key, pair, query.TryGetValue("interval", out var i) ? int.Parse(i, CultureInfo.InvariantCulture) : 1));
                case "Depth":
                {
                    var count = query.TryGetValue("count", out var c) ? int.Parse(c, CultureInfo.InvariantCulture) : 100;
                    JArray Levels(IEnumerable<BookLevel> levels) => new(levels.Take(count).Select(l => new JArray(Num(l.Price), Num(l.Volume), l.Time)));
                    return Result(new JObject { [key] = new JObject { ["asks"] = Levels(pair.Asks), ["bids"] = Levels(pair.Bids) } });
                }
                default:
                    return Error("EGeneral:Unknown method");
            }
        }
    }

    /// <summary>The held trades grouped into bars of the interval (minutes): time, open, high, low, close, vwap, volume, count.</summary>
    private static JObject Ohlc(string key, Pair pair, int interval)
    {
        var seconds = interval * 60L;
        var bars = pair.Trades.OrderBy(t => t.Time)
            .GroupBy(t => (long)Math.Floor(t.Time / seconds) * seconds)
            .Select(g =>
            {
                var volume = g.Sum(t => t.Volume);
                var vwap = volume == 0 ? 0 : g.Sum(t => t.Price * t.Volume) / volume;
                return new JArray(g.Key, Num(g.First().Price), Num(g.Max(t => t.Price)), Num(g.Min(t => t.Price)), Num(g.Last().Price),
                    Num(vwap), Num(volume), g.Count());
            }).TakeLast(720).ToList();
        return new JObject { [key] = new JArray(bars), ["last"] = bars.Count > 0 ? (long)bars[^1][0] : 0 };
    }

    private (string Key, Pair Pair)? FindPair(string name)
    {
        if (pairs.TryGetValue(name, out var pair))
            return (name, pair);
        var byAlt = pairs.FirstOrDefault(p => (string)p.Value.Info["altname"] == name);
        return byAlt.Value == null ? null : (byAlt.Key, byAlt.Value);
    }

    private static string Num(decimal value) => value.ToString(CultureInfo.InvariantCulture);

    private static HttpResponseData Result(JToken result)
        => new(200, new JObject { ["error"] = new JArray(), ["result"] = result }.ToString(Formatting.None));

    private static HttpResponseData Error(string error)
        => new(200, new JObject { ["error"] = new JArray(error) }.ToString(Formatting.None));
}
