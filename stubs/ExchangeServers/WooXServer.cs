// Stands in for: the WOO X exchange's public REST API (instruments, tokens, kline and trade history) and its public
// market stream, for the 023 vendor's tests. The names the vendor uses on the wire (paths, parameter names, the
// stream's keys, events and topics) come from the vendor's own string tables, whose texts are not in the repository;
// the server is given them (WooXProtocol) and speaks whatever they are. REST answers are {"success":true,"data":...};
// the history answers are pages ({"rows":[...],"meta":{"total","records_per_page","current_page"}}) of the held
// trades (klines are aggregated from them per the requested type). The stream answers ping with pong, keeps each
// session's subscribed topics, answers the order book request with the held book, pushes the held book's best bid and
// offer (bbo) when the book is set or taken by a market order and to a new subscriber of the bbo topic, and pushes what
// the tests publish (trades, tickers, book updates) to the sessions subscribed to the topic.
using System.Globalization;
using System.Net;
using System.Text.Json.Nodes;

namespace ExchangeServers;

/// <summary>The vendor's wire names the server speaks (REST paths relative to the base address, parameter names, stream texts).</summary>
public sealed partial class WooXProtocol
{
    public string SymbolsPath { get; init; }
    public string AssetsPath { get; init; }
    public string KlineHistoryPath { get; init; }
    public string TradeHistoryPath { get; init; }
    public string SymbolParam { get; init; }
    public string TypeParam { get; init; }
    public string StartTimeParam { get; init; }
    public string EndTimeParam { get; init; }
    public string PageParam { get; init; }
    public string SizeParam { get; init; }

    public string IdKey { get; init; }
    /// <summary>The key a request (the order book's) carries its id under, where not IdKey; the answer carries it under IdKey.</summary>
    public string RequestIdKey { get; init; }
    public string DataKey { get; init; }
    public string TimestampKey { get; init; }
    public string SubscribeEvent { get; init; }
    public string UnsubscribeEvent { get; init; }
    public string RequestEvent { get; init; }
    public string ReplyEvent { get; init; }
    public string OrderBookRequestType { get; init; }
    public string TopicSeparator { get; init; }
    public string TradeTopic { get; init; }
    public string TickerTopic { get; init; }
    public string OrderBookTopic { get; init; }
    public string QuoteTopic { get; init; }
}

public partial class WooXServer : LocalServer
{
    private const string TOPICS = "topics";

    private readonly WooXProtocol protocol;
    private readonly object locker = new();
    private readonly List<JsonObject> symbols = new();
    private readonly List<JsonObject> tokens = new();
    private readonly List<(string Symbol, long Millis, double Price, double Size, string Side)> trades = new();
    private readonly Dictionary<string, (double[][] Asks, double[][] Bids, long Ts)> books = new();

    public WooXServer(WooXProtocol protocol)
    {
        this.protocol = protocol;
    }

    /// <summary>The REST base (paths are appended to it) and the market stream's address.</summary>
    public string RestUrl => HttpUrl + "/";
    public string StreamUrl => WsUrl("/ws/stream");

    /// <summary>Order book requests answered so far.</summary>
    public int BookRequests;

    public void AddSymbol(string symbol, double quoteTick, double baseTick, double baseMin, double baseMax)
    {
        lock (locker)
            symbols.Add(new JsonObject
            {
                ["symbol"] = symbol,
                ["quote_tick"] = quoteTick,
                ["base_tick"] = baseTick,
                ["base_min"] = baseMin,
                ["base_max"] = baseMax,
                ["quote_min"] = 0,
                ["quote_max"] = 1000000,
                ["min_notional"] = 1
            });
    }

    public void AddToken(string token, int decimals)
    {
        lock (locker)
            tokens.Add(new JsonObject { ["token"] = token, ["balance_token"] = token, ["fullname"] = token, ["decimals"] = decimals });
    }

    /// <summary>Holds a market trade (its history and klines come from these).</summary>
    public void AddTrade(string symbol, DateTime time, double price, double size, bool buy)
    {
        lock (locker)
            trades.Add((symbol, Millis(time), price, size, buy ? "BUY" : "SELL"));
    }

    /// <summary>The book the order book request answers with, taken at ts; its best bid and offer go out on the quote (bbo) topic.</summary>
    public void SetBook(string symbol, double[][] asks, double[][] bids, long ts)
    {
        lock (locker)
            books[symbol] = (asks, bids, ts);
        PushBbo(symbol);
    }

    /// <summary>Pushes the held book's best bid and offer on the quote (bbo) topic to the session given, else to its subscribers.</summary>
    private void PushBbo(string symbol, WebSocketSession to = null)
    {
        (double[][] Asks, double[][] Bids, long Ts) book;
        lock (locker)
            if (!books.TryGetValue(symbol, out book))
                return;
        var ask = book.Asks.Where(l => l[1] > 0).MinBy(l => l[0]);
        var bid = book.Bids.Where(l => l[1] > 0).MaxBy(l => l[0]);
        Publish(symbol, protocol.QuoteTopic, new JsonObject { ["symbol"] = symbol, ["ask"] = ask?[0], ["askSize"] = ask?[1], ["bid"] = bid?[0], ["bidSize"] = bid?[1] }, to);
    }

    public int SubscribersOf(string symbol, string topic)
        => Sessions.Count(s => Topics(s).Contains(symbol + protocol.TopicSeparator + topic));

    public void PublishTrade(string symbol, double price, double size, bool buy)
        => Publish(symbol, protocol.TradeTopic, new JsonObject { ["symbol"] = symbol, ["price"] = price, ["size"] = size, ["side"] = buy ? "BUY" : "SELL" });

    public void PublishTicker(string symbol, double open, double high, double low, double close, double volume)
        => Publish(symbol, protocol.TickerTopic, new JsonObject { ["symbol"] = symbol, ["open"] = open, ["high"] = high, ["low"] = low, ["close"] = close, ["volume"] = volume, ["amount"] = volume * close });

    public void PublishBookUpdate(string symbol, long prevTs, long ts, double[][] asks, double[][] bids)
        => Publish(symbol, protocol.OrderBookTopic, new JsonObject { ["symbol"] = symbol, ["prevTs"] = prevTs, ["ts"] = ts, ["asks"] = Levels(asks), ["bids"] = Levels(bids) });

    private void Publish(string symbol, string topic, JsonObject data, WebSocketSession to = null)
    {
        var name = symbol + protocol.TopicSeparator + topic;
        var text = new JsonObject { ["topic"] = name, [protocol.TimestampKey] = Millis(DateTime.UtcNow), [protocol.DataKey] = data }.ToJsonString();
        foreach (var session in to != null ? new[] { to } : Sessions.Where(s => Topics(s).Contains(name)))
            session.Send(text);
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        if (request.Header(ApiKeyHeader) != null)
            return OnPrivateHttp(request);
        if (request.Method != "GET")
            return Error(404, "not found");
        var path = WebUtility.UrlDecode(request.Path).TrimStart('/');
        var query = request.QueryParameters.ToDictionary(p => WebUtility.UrlDecode(p.Key), p => p.Value);

        if (path == protocol.SymbolsPath)
        {
            lock (locker)
                return Ok(new JsonArray(symbols.Select(s => (JsonNode)s.DeepClone()).ToArray()));
        }
        if (path == protocol.AssetsPath)
        {
            lock (locker)
                return Ok(new JsonArray(tokens.Select(t => (JsonNode)t.DeepClone()).ToArray()));
        }
        if (path == protocol.KlineHistoryPath)
            return Klines(query);
        if (path == protocol.TradeHistoryPath)
            return TradeHistory(query);
        return Error(404, "not found");
    }

    /// <summary>The klines of the symbol's held trades in [start, end) for the type (1m, 5m, 15m, 30m, 1h, 4h, 12h, 1d, 1w), one page of them.</summary>
    private HttpResponseData Klines(IReadOnlyDictionary<string, string> query)
    {
        var step = query.GetValueOrDefault(protocol.TypeParam) switch
        {
            "1m" => 60_000L, "5m" => 300_000L, "15m" => 900_000L, "30m" => 1_800_000L, "1h" => 3_600_000L,
            "4h" => 14_400_000L, "12h" => 43_200_000L, "1d" => 86_400_000L, "1w" => 604_800_000L, _ => 0L
        };
        if (step == 0 || !query.TryGetValue(protocol.SymbolParam, out var symbol))
            return Error(400, "invalid kline type or symbol");
        var start = long.Parse(query[protocol.StartTimeParam], CultureInfo.InvariantCulture);
        var end = long.Parse(query[protocol.EndTimeParam], CultureInfo.InvariantCulture);
        List<JsonNode> rows;
        lock (locker)
        {
            rows = trades.Where(t => t.Symbol == symbol && t.Millis >= start && t.Millis < end)
                .OrderBy(t => t.Millis)
                .GroupBy(t => t.Millis - t.Millis % step)
                .Select(g => (JsonNode)new JsonObject
                {
                    ["symbol"] = symbol,
                    ["type"] = query[protocol.TypeParam],
                    ["open"] = g.First().Price,
                    ["close"] = g.Last().Price,
                    ["high"] = g.Max(t => t.Price),
                    ["low"] = g.Min(t => t.Price),
                    ["volume"] = g.Sum(t => t.Size),
                    ["amount"] = g.Sum(t => t.Size * t.Price),
                    ["start_timestamp"] = g.Key,
                    ["end_timestamp"] = g.Key + step
                }).ToList();
        }
        return Page(rows, query);
    }

    /// <summary>The symbol's held trades from the start time on, oldest first, one page of them.</summary>
    private HttpResponseData TradeHistory(IReadOnlyDictionary<string, string> query)
    {
        if (!query.TryGetValue(protocol.SymbolParam, out var symbol))
            return Error(400, "symbol missing");
        var start = long.Parse(query[protocol.StartTimeParam], CultureInfo.InvariantCulture);
        List<JsonNode> rows;
        lock (locker)
        {
            rows = trades.Where(t => t.Symbol == symbol && t.Millis >= start).OrderBy(t => t.Millis)
                .Select(t => (JsonNode)new JsonObject
                {
                    ["symbol"] = t.Symbol, ["side"] = t.Side, ["executed_price"] = t.Price, ["executed_quantity"] = t.Size, ["executed_timestamp"] = t.Millis / 1000.0
                }).ToList();
        }
        return Page(rows, query);
    }

    private HttpResponseData Page(List<JsonNode> rows, IReadOnlyDictionary<string, string> query)
    {
        var page = int.Parse(query.GetValueOrDefault(protocol.PageParam) ?? "1", CultureInfo.InvariantCulture);
        var size = int.Parse(query.GetValueOrDefault(protocol.SizeParam) ?? "100", CultureInfo.InvariantCulture);
        var pageRows = rows.Skip((page - 1) * size).Take(size).ToArray();
        return Ok(new JsonObject
        {
            ["rows"] = new JsonArray(pageRows),
            ["meta"] = new JsonObject { ["total"] = rows.Count, ["records_per_page"] = size, ["current_page"] = page }
        });
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var eventName = (string)message["event"];
        if (session.Path == PrivateStreamPath && eventName != "ping")
        {
            OnPrivateMessage(session, message);
            return;
        }
        if (eventName == "ping")
        {
            session.Send("{\"event\":\"pong\"}");
            return;
        }
        if (eventName == protocol.SubscribeEvent || eventName == protocol.UnsubscribeEvent)
        {
            var topic = (string)message["topic"];
            lock (Topics(session))
            {
                if (eventName == protocol.SubscribeEvent)
                    Topics(session).Add(topic);
                else
                    Topics(session).Remove(topic);
            }
            session.Send(new JsonObject { [protocol.IdKey] = message[protocol.IdKey]?.DeepClone(), ["event"] = eventName, ["success"] = true }.ToJsonString());
            // a new quote subscriber gets the held best bid and offer at once (the exchange pushes it continuously)
            var quoteSuffix = protocol.TopicSeparator + protocol.QuoteTopic;
            if (eventName == protocol.SubscribeEvent && topic.EndsWith(quoteSuffix, StringComparison.Ordinal))
                PushBbo(topic[..^quoteSuffix.Length], session);
            return;
        }
        if (eventName == protocol.RequestEvent)
        {
            var parameters = message["params"]!.AsObject();
            var symbol = (string)parameters[protocol.SymbolParam];
            var reply = new JsonObject { [protocol.IdKey] = message[protocol.RequestIdKey ?? protocol.IdKey]?.DeepClone(), ["event"] = protocol.ReplyEvent };
            lock (locker)
            {
                if ((string)parameters[protocol.TypeParam] == protocol.OrderBookRequestType && symbol != null && books.TryGetValue(symbol, out var book))
                {
                    reply["success"] = true;
                    reply[protocol.DataKey] = new JsonObject { ["symbol"] = symbol, ["asks"] = Levels(book.Asks), ["bids"] = Levels(book.Bids), ["ts"] = book.Ts };
                }
                else
                {
                    reply["success"] = false;
                    reply["errorMsg"] = "no book for " + symbol;
                }
            }
            Interlocked.Increment(ref BookRequests);
            session.Send(reply.ToJsonString());
        }
    }

    private static HashSet<string> Topics(WebSocketSession session)
        => (HashSet<string>)session.State.GetOrAdd(TOPICS, _ => new HashSet<string>());

    private static JsonArray Levels(double[][] levels)
        => new(levels.Select(l => (JsonNode)new JsonArray(l[0], l[1])).ToArray());

    private static long Millis(DateTime time) => new DateTimeOffset(DateTime.SpecifyKind(time, DateTimeKind.Utc)).ToUnixTimeMilliseconds();

    private static HttpResponseData Ok(JsonNode data)
        => new(200, new JsonObject { ["success"] = true, ["data"] = data }.ToJsonString());

    private static HttpResponseData Error(int status, string message)
        => new(status, new JsonObject { ["success"] = false, ["code"] = -status, ["message"] = message }.ToJsonString());
}
