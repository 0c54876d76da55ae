// Stands in for: the Hyperliquid DEX API (POST /info, POST /exchange and the WebSocket at /ws), for the 033 vendor's
// tests; built on stubs/ExchangeServers' LocalServer (127.0.0.1, free port).
// /info answers metaAndAssetCtxs and spotMetaAndAssetCtxs (the coins and pairs added to it; the spot reply's token and
// pair lists under the markers of the part's hidden keys, "{냠}" and "{냱}"), candleSnapshot (the
// candles added, by coin, interval and time range), clearinghouseState (the wallet's account value and positions),
// spotClearinghouseState (its spot balances), frontendOpenOrders (the orders resting here) and the wallet's fills of a
// time range, asked for under the part's hidden request type (the marker "{낒낢}" with user, startTime and endTime).
// /exchange takes signed actions ("order" with limit orders, "cancel"): the signer is recovered from the EIP-712 Agent
// signature over the Keccak hash of the MessagePack-packed action, the nonce and a zero vault byte, and must be the
// wallet; an order crossing the book last published for its coin fills against it at once (levels taken from the best,
// reduced; an IOC's rest cancelled, an IOC that crosses nothing refused), others and a GTC's rest rest here until
// cancelled or filled (Fill: a fill of a perpetual is booked into the wallet's position in
// the coin and its account value, less the fee and with the PnL of the part it closes). The order reply's response, data, statuses, resting, filled,
// oid and error are the part's hidden keys, so markers ("{낓}", "{냇}", "{냐}", "{냝}", "{냂}", "{냜}", "{냻}").
// The stream answers ping and subscribe/unsubscribe (trades, l2Book per coin; orderUpdates, userFills, clearinghouseState per user: userFills first sends the fills so far as a snapshot), pushes what
// the tests publish to the subscribed sessions, and the wallet's order status changes, new fills and its account after a fill.
using System.Globalization;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.Signer;
using Nethereum.Util;

namespace HyperliquidServer;

public class HyperliquidTestServer : LocalServer
{
    private const string SUBSCRIPTIONS = "subscriptions";
    private readonly object locker = new();
    private readonly List<(string Name, int SzDecimals, int MaxLeverage, double Mid)> perps = new();
    private readonly List<(string Name, int Index, int SzDecimals)> tokens = new();
    private readonly List<(string Name, int Base, int Quote, double Mid)> pairs = new();
    private readonly List<(string Coin, string Interval, long Time, double O, double H, double L, double C, double V)> candles = new();
    private readonly Dictionary<long, JsonObject> orders = new();
    private readonly List<(string Coin, double Size, double EntryPrice)> positions = new();
    private readonly List<(string Coin, int Token, double Total, double Hold)> spotBalances = new();
    private readonly List<JsonObject> fills = new();
    private readonly Dictionary<string, List<(double Price, double Size)>[]> books = new();
    private long nextOrderId = 5000;

    public HyperliquidTestServer(string wallet, double accountValue, bool mainnet = true)
    {
        Wallet = wallet;
        AccountValue = accountValue;
        Mainnet = mainnet;
    }

    public string Wallet { get; }
    public double AccountValue { get; set; }
    public bool Mainnet { get; }

    /// <summary>The REST base (routes are appended to it: "info", "exchange") and the stream address.</summary>
    public string RestUrl => HttpUrl + "/";
    public string StreamUrl => WsUrl("/ws");

    public int OrderCount { get { lock (locker) return orders.Count; } }
    public bool IsReduceOnly(long oid) { lock (locker) return (bool)orders[oid]["reduceOnly"]; }

    public void AddPerpetual(string name, int szDecimals, int maxLeverage, double mid) { lock (locker) perps.Add((name, szDecimals, maxLeverage, mid)); }
    public void AddToken(string name, int index, int szDecimals) { lock (locker) tokens.Add((name, index, szDecimals)); }
    public void AddPair(string name, int baseToken, int quoteToken, double mid) { lock (locker) pairs.Add((name, baseToken, quoteToken, mid)); }
    public void AddCandle(string coin, string interval, DateTime time, double o, double h, double l, double c, double v)
    {
        lock (locker)
            candles.Add((coin, interval, new DateTimeOffset(time).ToUnixTimeMilliseconds(), o, h, l, c, v));
    }
    public void AddPosition(string coin, double size, double entryPrice) { lock (locker) positions.Add((coin, size, entryPrice)); }
    public void AddSpotBalance(string coin, int token, double total, double hold) { lock (locker) spotBalances.Add((coin, token, total, hold)); }

    /// <summary>A limit order resting here (as one placed before the vendor connected); returns its id.</summary>
    public long AddOrder(string coin, bool isBuy, double price, double size)
    {
        lock (locker)
        {
            var oid = nextOrderId++;
            orders[oid] = new JsonObject
            {
                ["coin"] = coin, ["side"] = isBuy ? "B" : "A", ["limitPx"] = N(price), ["sz"] = N(size), ["origSz"] = N(size), ["oid"] = oid,
                ["timestamp"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["orderType"] = "Limit", ["tif"] = "Gtc", ["reduceOnly"] = false, ["isTrigger"] = false, ["triggerPx"] = "0.0"
            };
            return oid;
        }
    }

    /// <summary>
    /// Fills a resting order at its limit price (or the given one), in part or whole (a taker fee of 0.035%): the fill is recorded and
    /// pushed, with the order's new status (open with the rest, or filled: it leaves). A perpetual's fill is booked into
    /// the wallet's position (the entry price averaged while it grows, kept while it shrinks, the fill's price when it
    /// opens or turns) and into the account value (less the fee, plus the PnL of the part closed), which is pushed.
    /// </summary>
    public void Fill(long oid, double size, DateTime time, double? px = null)
    {
        lock (locker)
        {
            var order = orders[oid];
            double price = px ?? double.Parse((string)order["limitPx"], CultureInfo.InvariantCulture), left = double.Parse((string)order["sz"], CultureInfo.InvariantCulture) - size;
            long ms = new DateTimeOffset(time).ToUnixTimeMilliseconds();
            string coin = (string)order["coin"];
            bool perp = perps.Any(p => p.Name == coin);
            int at = positions.FindIndex(p => p.Coin == coin);
            double start = at < 0 ? 0 : positions[at].Size, entry = at < 0 ? 0 : positions[at].EntryPrice;
            double signed = (string)order["side"] == "B" ? size : -size, end = Math.Round(start + signed, 8);
            double closed = start * signed < 0 ? Math.Min(Math.Abs(start), size) : 0, pnl = perp ? Math.Round(closed * (price - entry) * Math.Sign(start), 6) : 0;
            double fee = Math.Round(price * size * 0.00035, 6);
            var fill = new JsonObject
            {
                ["coin"] = coin, ["px"] = N(price), ["sz"] = N(size), ["side"] = (string)order["side"], ["time"] = ms, ["startPosition"] = N(perp ? start : 0),
                ["dir"] = !perp || closed == 0 ? (signed > 0 ? "Open Long" : "Open Short") : start * end < 0 ? (start > 0 ? "Long > Short" : "Short > Long") : (start > 0 ? "Close Long" : "Close Short"),
                ["closedPnl"] = N(pnl), ["hash"] = "0x0", ["oid"] = oid, ["crossed"] = false,
                ["fee"] = N(fee), ["tid"] = 900000 + fills.Count, ["feeToken"] = "USDC"
            };
            fills.Add(fill);
            order["sz"] = N(Math.Round(left, 8));
            if (left <= 0)
                orders.Remove(oid);
            PushOrder(order, left <= 0 ? "filled" : "open", ms);
            Publish("userFills", Wallet, new JsonObject { ["user"] = Wallet, ["fills"] = new JsonArray(fill.DeepClone()) });
            if (!perp)
                return;
            if (at >= 0)
                positions.RemoveAt(at);
            if (end != 0)
                positions.Insert(Math.Max(at, 0), (coin, end, start * end <= 0 ? price : closed > 0 ? entry : Math.Round((start * entry + signed * price) / end, 8)));
            AccountValue = Math.Round(AccountValue - fee + pnl, 8);
            Publish("clearinghouseState", Wallet, new JsonObject { ["user"] = Wallet, ["clearinghouseState"] = AccountState() });
        }
    }

    private void PushOrder(JsonObject order, string status, long time)
        => Publish("orderUpdates", Wallet, new JsonArray(new JsonObject
        {
            ["order"] = new JsonObject
            {
                ["coin"] = order["coin"]?.DeepClone(), ["side"] = order["side"]?.DeepClone(), ["limitPx"] = order["limitPx"]?.DeepClone(), ["sz"] = order["sz"]?.DeepClone(),
                ["oid"] = order["oid"]?.DeepClone(), ["timestamp"] = order["timestamp"]?.DeepClone(), ["origSz"] = order["origSz"]?.DeepClone()
            },
            ["status"] = status, ["statusTimestamp"] = time
        }));

    private static string N(double v) => v.ToString(CultureInfo.InvariantCulture);

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        if (request.Method != "POST")
            return new(405, "{}");
        JsonObject body;
        try { body = JsonNode.Parse(request.Body)?.AsObject(); }
        catch (Exception) { return new(400, "Failed to deserialize the JSON body"); }
        if (body == null)
            return new(400, "Failed to deserialize the JSON body");
        lock (locker)
        {
            return request.Path.TrimEnd('/') switch
            {
                "/info" => Info(body),
                "/exchange" => Exchange(body),
                _ => new(404, "{}")
            };
        }
    }

    private HttpResponseData Info(JsonObject body)
    {
        switch ((string)body["type"])
        {
            case "metaAndAssetCtxs":
                return Json(new JsonArray(
                    new JsonObject { ["universe"] = new JsonArray(perps.Select(p => (JsonNode)new JsonObject { ["name"] = p.Name, ["szDecimals"] = p.SzDecimals, ["maxLeverage"] = p.MaxLeverage }).ToArray()) },
                    new JsonArray(perps.Select(p => (JsonNode)new JsonObject { ["midPx"] = N(p.Mid), ["markPx"] = N(p.Mid), ["funding"] = "0.0000125" }).ToArray())));
            case "spotMetaAndAssetCtxs":
                return Json(new JsonArray(
                    new JsonObject
                    {
                        ["{냠}"] = new JsonArray(tokens.Select(t => (JsonNode)new JsonObject { ["name"] = t.Name, ["index"] = t.Index, ["szDecimals"] = t.SzDecimals, ["weiDecimals"] = 8 }).ToArray()),
                        ["{냱}"] = new JsonArray(pairs.Select((p, i) => (JsonNode)new JsonObject { ["name"] = p.Name, ["tokens"] = new JsonArray(p.Base, p.Quote), ["index"] = i }).ToArray())
                    },
                    new JsonArray(pairs.Select(p => (JsonNode)new JsonObject { ["midPx"] = N(p.Mid), ["markPx"] = N(p.Mid) }).ToArray())));
            case "candleSnapshot":
                var req = body["req"];
                string coin = (string)req?["coin"], interval = (string)req?["interval"];
                long start = (long?)req?["startTime"] ?? 0, end = (long?)req?["endTime"] ?? long.MaxValue;
                if (!perps.Any(p => p.Name == coin) && !pairs.Any(p => p.Name == coin))
                    return new(500, "null");
                return Json(new JsonArray(candles.Where(c => c.Coin == coin && c.Interval == interval && c.Time >= start && c.Time <= end)
                    .Select(c => (JsonNode)new JsonObject { ["t"] = c.Time, ["s"] = c.Coin, ["i"] = c.Interval, ["o"] = N(c.O), ["h"] = N(c.H), ["l"] = N(c.L), ["c"] = N(c.C), ["v"] = N(c.V) }).ToArray()));
            case "clearinghouseState":
                if (!string.Equals((string)body["user"], Wallet, StringComparison.OrdinalIgnoreCase))
                    return new(422, "Failed to deserialize the JSON body into the target type");
                return Json(AccountState());
            case "spotClearinghouseState":
                if (!string.Equals((string)body["user"], Wallet, StringComparison.OrdinalIgnoreCase))
                    return new(422, "Failed to deserialize the JSON body into the target type");
                return Json(new JsonObject
                {
                    ["balances"] = new JsonArray(spotBalances.Select(b => (JsonNode)new JsonObject { ["coin"] = b.Coin, ["token"] = b.Token, ["hold"] = N(b.Hold), ["total"] = N(b.Total), ["entryNtl"] = "0.0" }).ToArray())
                });
            case "{낒낢}":
                if (!string.Equals((string)body["user"], Wallet, StringComparison.OrdinalIgnoreCase))
                    return new(422, "Failed to deserialize the JSON body into the target type");
                long from = (long?)body["startTime"] ?? 0, to = (long?)body["endTime"] ?? long.MaxValue;
                return Json(new JsonArray(fills.Where(f => (long)f["time"] >= from && (long)f["time"] <= to).Select(f => f.DeepClone()).ToArray()));
            case "frontendOpenOrders":
                return Json(new JsonArray(orders.Values.Select(o => o.DeepClone()).ToArray()));
            default:
                return new(422, "Failed to deserialize the JSON body into the target type");
        }
    }

    /// <summary>The wallet's account value and positions, as the info request and the account stream give them.</summary>
    private JsonObject AccountState() => new()
    {
        ["marginSummary"] = new JsonObject { ["accountValue"] = N(AccountValue), ["totalMarginUsed"] = "0.0" },
        ["withdrawable"] = N(AccountValue),
        ["assetPositions"] = new JsonArray(positions.Select(p => (JsonNode)new JsonObject
        {
            ["type"] = "oneWay",
            ["position"] = new JsonObject { ["coin"] = p.Coin, ["szi"] = N(p.Size), ["entryPx"] = N(p.EntryPrice), ["unrealizedPnl"] = "0.0", ["liquidationPx"] = null, ["leverage"] = new JsonObject { ["type"] = "cross", ["value"] = 10 } }
        }).ToArray()),
        ["time"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
    };

    private HttpResponseData Exchange(JsonObject body)
    {
        var action = body["action"]?.AsObject();
        long nonce = (long?)body["nonce"] ?? 0;
        var signature = body["signature"];
        if (action == null || signature == null)
            return new(422, "Failed to deserialize the JSON body into the target type");

        string signer;
        try { signer = RecoverSigner(action, nonce, signature); }
        catch (Exception ex) { return Err("Invalid signature: " + ex.Message); }
        if (!string.Equals(signer, Wallet, StringComparison.OrdinalIgnoreCase))
            return Err($"User or API Wallet {signer.ToLowerInvariant()} does not exist.");

        var statuses = new JsonArray();
        switch ((string)action["type"])
        {
            case "order":
                foreach (var order in action["orders"]?.AsArray() ?? new JsonArray())
                {
                    int asset = (int)order["a"];
                    var coin = asset >= 10000 ? (asset - 10000 < pairs.Count ? pairs[asset - 10000].Name : null) : (asset < perps.Count ? perps[asset].Name : null);
                    if (coin == null)
                    {
                        statuses.Add(new JsonObject { ["{냻}"] = "Invalid asset." });
                        continue;
                    }
                    var tif = (string)order["t"]?["limit"]?["tif"];
                    // The held book's opposite side, levels that the limit crosses taken from the best.
                    bool buy = (bool)order["b"];
                    double limit = double.Parse((string)order["p"], CultureInfo.InvariantCulture), size = double.Parse((string)order["s"], CultureInfo.InvariantCulture), filled = 0;
                    var levels = books.TryGetValue(coin, out var book) ? book[buy ? 1 : 0] : new();
                    var takes = new List<(double Price, double Size)>();
                    for (int i = 0; i < levels.Count && filled < size && (buy ? levels[i].Price <= limit : levels[i].Price >= limit); i++)
                    {
                        takes.Add((levels[i].Price, Math.Min(levels[i].Size, Math.Round(size - filled, 8))));
                        filled = Math.Round(filled + takes[i].Size, 8);
                    }
                    if (tif == "Ioc" && filled == 0)
                    {
                        statuses.Add(new JsonObject { ["{냻}"] = "Order could not immediately match against any resting orders." });
                        continue;
                    }
                    var oid = nextOrderId++;
                    orders[oid] = new JsonObject
                    {
                        ["coin"] = coin, ["side"] = buy ? "B" : "A", ["limitPx"] = (string)order["p"], ["sz"] = (string)order["s"], ["origSz"] = (string)order["s"],
                        ["oid"] = oid, ["timestamp"] = nonce, ["orderType"] = "Limit", ["tif"] = tif, ["reduceOnly"] = (bool)order["r"], ["isTrigger"] = false, ["triggerPx"] = "0.0"
                    };
                    if (filled == 0)
                        PushOrder(orders[oid], "open", nonce);
                    for (int i = 0; i < takes.Count; i++)
                    {
                        levels[i] = (levels[i].Price, Math.Round(levels[i].Size - takes[i].Size, 8));
                        Fill(oid, takes[i].Size, DateTime.UtcNow, takes[i].Price);
                    }
                    levels.RemoveAll(l => l.Size <= 0);
                    if (filled < size && tif != "Ioc")
                        statuses.Add(new JsonObject { ["{냝}"] = new JsonObject { ["{냜}"] = oid } });
                    else
                        statuses.Add(new JsonObject { ["{냂}"] = new JsonObject { ["totalSz"] = N(filled), ["avgPx"] = N(Math.Round(takes.Sum(t => t.Price * t.Size) / filled, 8)), ["{냜}"] = oid } });
                    if (filled < size && tif == "Ioc" && orders.Remove(oid, out var rest))
                        PushOrder(rest, "canceled", nonce);
                }
                return Json(new JsonObject { ["status"] = "ok", ["{낓}"] = new JsonObject { ["{낻}"] = "order", ["{냇}"] = new JsonObject { ["{냐}"] = statuses } } });
            case "cancel":
                foreach (var cancel in action["cancels"]?.AsArray() ?? new JsonArray())
                {
                    if (orders.Remove((long)cancel["o"], out var cancelled))
                    {
                        statuses.Add("success");
                        PushOrder(cancelled, "canceled", nonce);
                    }
                    else
                        statuses.Add(new JsonObject { ["error"] = "Order was never placed, already canceled, or filled." });
                }
                return Ok("cancel", statuses);
            default:
                return Err("Unknown action");
        }
    }

    private static HttpResponseData Json(JsonNode node) => new(200, node.ToJsonString());
    private static HttpResponseData Err(string text) => Json(new JsonObject { ["status"] = "err", ["response"] = text });
    private static HttpResponseData Ok(string type, JsonArray statuses)
        => Json(new JsonObject { ["status"] = "ok", ["response"] = new JsonObject { ["type"] = type, ["data"] = new JsonObject { ["statuses"] = statuses } } });

    #region Signature check

    private string RecoverSigner(JsonObject action, long nonce, JsonNode signature)
    {
        var keccak = Sha3Keccack.Current;
        using var packed = new MemoryStream();
        Pack(packed, action);
        packed.Write(BitConverter.GetBytes(nonce).Reverse().ToArray());
        packed.WriteByte(0);
        var connectionId = keccak.CalculateHash(packed.ToArray());

        byte[] H(string s) => keccak.CalculateHash(Encoding.UTF8.GetBytes(s));
        var chain = new byte[32];
        chain[30] = 1337 >> 8;
        chain[31] = 1337 & 0xff;
        var domain = keccak.CalculateHash(H("EIP712Domain(string name,string version,uint256 chainId,address verifyingContract)").Concat(H("Exchange")).Concat(H("1")).Concat(chain).Concat(new byte[32]).ToArray());
        var agent = keccak.CalculateHash(H("Agent(string source,bytes32 connectionId)").Concat(H(Mainnet ? "a" : "b")).Concat(connectionId).ToArray());
        var digest = keccak.CalculateHash(new byte[] { 0x19, 0x01 }.Concat(domain).Concat(agent).ToArray());

        var sig = EthECDSASignatureFactory.FromComponents(((string)signature["r"]).HexToByteArray(), ((string)signature["s"]).HexToByteArray(), (byte)(int)signature["v"]);
        return EthECKey.RecoverFromSignature(sig, digest).GetPublicAddress();
    }

    /// <summary>MessagePack of a JSON value, keys in the order they were sent.</summary>
    private static void Pack(Stream s, JsonNode node)
    {
        void Big(ulong v, int size) { for (int i = size - 1; i >= 0; i--) s.WriteByte((byte)(v >> (8 * i))); }
        void Header(int count, int fix, byte code16) { if (count < 16) s.WriteByte((byte)(fix | count)); else { s.WriteByte(code16); Big((ulong)count, 2); } }
        switch (node)
        {
            case null: s.WriteByte(0xc0); break;
            case JsonObject o:
                Header(o.Count, 0x80, 0xde);
                foreach (var (key, value) in o) { Pack(s, JsonValue.Create(key)); Pack(s, value); }
                break;
            case JsonArray a:
                Header(a.Count, 0x90, 0xdc);
                foreach (var item in a) Pack(s, item);
                break;
            case JsonValue v when v.TryGetValue(out bool b): s.WriteByte(b ? (byte)0xc3 : (byte)0xc2); break;
            case JsonValue v when v.TryGetValue(out string text):
                var bytes = Encoding.UTF8.GetBytes(text);
                if (bytes.Length < 32) s.WriteByte((byte)(0xa0 | bytes.Length));
                else if (bytes.Length < 256) { s.WriteByte(0xd9); s.WriteByte((byte)bytes.Length); }
                else { s.WriteByte(0xda); Big((ulong)bytes.Length, 2); }
                s.Write(bytes);
                break;
            case JsonValue v when v.TryGetValue(out long n):
                if (n >= 0 && n < 128) s.WriteByte((byte)n);
                else if (n < 0 && n >= -32) s.WriteByte((byte)(sbyte)n);
                else if (n >= 0 && n <= byte.MaxValue) { s.WriteByte(0xcc); s.WriteByte((byte)n); }
                else if (n >= 0 && n <= ushort.MaxValue) { s.WriteByte(0xcd); Big((ulong)n, 2); }
                else if (n >= 0 && n <= uint.MaxValue) { s.WriteByte(0xce); Big((ulong)n, 4); }
                else if (n >= 0) { s.WriteByte(0xcf); Big((ulong)n, 8); }
                else { s.WriteByte(0xd3); Big((ulong)n, 8); }
                break;
            default: throw new NotSupportedException("value " + node.ToJsonString());
        }
    }

    #endregion

    #region Stream

    protected override void OnMessage(WebSocketSession session, string text)
    {
        JsonNode message;
        try { message = JsonNode.Parse(text); }
        catch (Exception) { return; }
        var subscriptions = (HashSet<string>)session.State.GetOrAdd(SUBSCRIPTIONS, _ => new HashSet<string>());
        switch ((string)message?["method"])
        {
            case "ping":
                session.Send("{\"channel\":\"pong\"}");
                break;
            case "subscribe":
            case "unsubscribe":
                var sub = message["subscription"];
                var key = (string)sub?["type"] + ":" + ((string)sub?["coin"] ?? ((string)sub?["user"])?.ToLowerInvariant());
                lock (subscriptions)
                {
                    if ((string)message["method"] == "subscribe") subscriptions.Add(key);
                    else subscriptions.Remove(key);
                }
                session.Send(new JsonObject { ["channel"] = "subscriptionResponse", ["data"] = new JsonObject { ["method"] = (string)message["method"], ["subscription"] = sub?.DeepClone() } }.ToJsonString());
                if ((string)message["method"] == "subscribe" && (string)sub?["type"] == "userFills")
                    lock (locker)
                        session.Send(new JsonObject { ["channel"] = "userFills", ["data"] = new JsonObject { ["isSnapshot"] = true, ["user"] = (string)sub["user"], ["fills"] = new JsonArray(fills.Select(f => f.DeepClone()).ToArray()) } }.ToJsonString());
                break;
        }
    }

    public bool IsSubscribed(string type, string coin)
        => Sessions.Any(s => s.State.TryGetValue(SUBSCRIPTIONS, out var v) && Holds(v, type + ":" + coin));

    /// <summary>A session's subscriptions are read under the lock that its messages add them under.</summary>
    private static bool Holds(object subscriptions, string key)
    {
        lock (subscriptions)
            return ((HashSet<string>)subscriptions).Contains(key);
    }

    /// <summary>To the sessions subscribed to the stream of a coin, or of a user (wallet).</summary>
    private void Publish(string type, string coin, JsonNode data)
    {
        var text = new JsonObject { ["channel"] = type, ["data"] = data }.ToJsonString();
        if (coin.StartsWith("0x"))
            coin = coin.ToLowerInvariant();
        foreach (var session in Sessions.Where(s => s.State.TryGetValue(SUBSCRIPTIONS, out var v) && Holds(v, type + ":" + coin)))
            session.Send(text);
    }

    public void PublishTrade(string coin, double price, double size, bool buyAggressor, DateTime time)
        => Publish("trades", coin, new JsonArray(new JsonObject
        {
            ["coin"] = coin, ["side"] = buyAggressor ? "B" : "A", ["px"] = N(price), ["sz"] = N(size), ["time"] = new DateTimeOffset(time).ToUnixTimeMilliseconds(),
            ["hash"] = "0x0", ["tid"] = 1, ["users"] = new JsonArray("0xbuyer", "0xseller")
        }));

    public void PublishBook(string coin, DateTime time, (double Price, double Size, int Orders)[] bids, (double Price, double Size, int Orders)[] asks)
    {
        lock (locker)
            books[coin] = new[] { bids.Select(l => (l.Price, l.Size)).ToList(), asks.Select(l => (l.Price, l.Size)).ToList() };
        JsonArray Side((double Price, double Size, int Orders)[] levels) => new(levels.Select(l => (JsonNode)new JsonObject { ["px"] = N(l.Price), ["sz"] = N(l.Size), ["n"] = l.Orders }).ToArray());
        Publish("l2Book", coin, new JsonObject { ["coin"] = coin, ["time"] = new DateTimeOffset(time).ToUnixTimeMilliseconds(), ["levels"] = new JsonArray(Side(bids), Side(asks)) });
    }

    #endregion
}
