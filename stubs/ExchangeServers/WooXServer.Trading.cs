// Stands in for: the WOO X exchange's private REST API (account, balances, positions, tickers, orders and algo orders,
// trade and order history, account settings) and its private stream, for the 023 vendor's trading tests. Requests are
// signed (headers x-api-key, x-api-timestamp, x-api-signature = HMAC-SHA256 hex of the query or the JSON body, '|' and
// the timestamp, with the key's secret); the stream authenticates the same way (of '|' and the timestamp) and pushes
// the subscribed topics. The server keeps one account's balances: a resting order reserves what it may spend, a fill
// (a market order at once, against the held book's levels from the best, else at the last price; a resting one when the
// test fills it) moves the balances (spot) or the position and margin (perpetuals), takes the taker fee, is recorded as
// a trade (the trade history's rows in the exchange's snake-case keys) and reported on the stream (executionreport,
// balance, position); a cancel releases the reserve. The paths are the vendor's own (markers), given in WooXProtocol.
using System.Globalization;
using System.Net;
using System.Text.Json.Nodes;

namespace ExchangeServers;

public sealed partial class WooXProtocol
{
    public string AccountInfoPath { get; init; }
    public string BalancesPath { get; init; }
    public string OrdersPath { get; init; }
    public string OrderPath { get; init; }
    public string AlgoOrdersPath { get; init; }
    public string AlgoOrderPath { get; init; }
    public string PositionsPath { get; init; }
    public string TradesPath { get; init; }
    public string TickersPath { get; init; }
    public string AccountModePath { get; init; }
    public string PositionModePath { get; init; }
    public string LeveragePath { get; init; }
    public string StatusParam { get; init; }
    public string OrderIdParam { get; init; }
}

public partial class WooXServer
{
    public const string ApiKeyHeader = "x-api-key";
    public const string PrivateStreamPath = "/v2/ws/private/stream";
    private const string AUTHORIZED = "authorized";
    private const string PRIVATE_TOPICS = "private-topics";

    private sealed class ServerOrder
    {
        public string Id, Symbol, Side, Type, Status, Tag, AlgoType, RootId;
        public double Price, Quantity, Executed, AveragePrice, TriggerPrice, Reserved;
        public bool ReduceOnly;
        public long Time;
        public List<ServerOrder> Children = new();
    }

    private readonly Dictionary<string, string> secrets = new();
    private readonly JsonObject account = new()
    {
        ["account"] = "acc-1", ["alias"] = "main", ["accountMode"] = "FUTURES", ["positionMode"] = "ONE_WAY",
        ["leverage"] = 10.0, ["futuresLeverage"] = 10.0, ["takerFeeRate"] = 5.0, ["makerFeeRate"] = 2.0,
        ["futuresTakerFeeRate"] = 5.0, ["futuresMakerFeeRate"] = 2.0
    };
    private readonly Dictionary<string, (double Holding, double Frozen)> balances = new();
    private readonly Dictionary<string, ServerOrder> orders = new();
    private readonly Dictionary<string, (double Holding, double AveragePrice)> positions = new();
    private readonly Dictionary<string, double> prices = new();
    private readonly List<JsonObject> executions = new();
    private long nextId = 1000;

    public string PrivateStreamUrl => WsUrl(PrivateStreamPath);

    public string AccountId => (string)account["account"];

    public void AddApiKey(string key, string secret)
    {
        lock (locker)
            secrets[key] = secret;
    }

    public void SetBalance(string token, double holding)
    {
        lock (locker)
            balances[token] = (holding, balances.GetValueOrDefault(token).Frozen);
    }

    public (double Holding, double Frozen) BalanceOf(string token)
    {
        lock (locker)
            return balances.GetValueOrDefault(token);
    }

    /// <summary>The symbol's last price: market orders fill at it where no book was fed, the tickers show it.</summary>
    public void SetPrice(string symbol, double price)
    {
        lock (locker)
            prices[symbol] = price;
    }

    public string[] OpenOrderIds
    {
        get { lock (locker) return orders.Values.Where(o => IsOpen(o.Status)).Select(o => o.Id).ToArray(); }
    }

    public int PrivateSubscribers(string topic)
        => Sessions.Count(s => s.Path == PrivateStreamPath && PrivateTopics(s).Contains(topic));

    /// <summary>Fills a resting order whole at its price (as the market would).</summary>
    public void Fill(string orderId)
    {
        lock (locker)
        {
            var order = orders[orderId];
            Release(order);
            Execute(order, order.Price, order.Quantity);
        }
    }

    private static bool IsOpen(string status) => status is "NEW" or "PARTIAL_FILLED";

    private bool IsPerpetual(string symbol) => symbol.StartsWith("PERP_", StringComparison.Ordinal);

    private static (string Base, string Quote) Assets(string symbol)
    {
        var parts = symbol.Split('_');
        return (parts[1], parts[2]);
    }

    // ---- REST ----

    private HttpResponseData OnPrivateHttp(HttpRequestData request)
    {
        var key = request.Header(ApiKeyHeader);
        var timestamp = request.Header("x-api-timestamp");
        string secret;
        lock (locker)
            secret = secrets.GetValueOrDefault(key);
        var signed = (request.Method == "POST" ? request.Body : request.Query ?? string.Empty) + "|" + timestamp;
        if (secret == null || timestamp == null || request.Header("x-api-signature") != Hmac(secret, signed))
            return Error(401, "the signature is invalid");

        var path = WebUtility.UrlDecode(request.Path).TrimStart('/');
        var query = request.QueryParameters.ToDictionary(p => WebUtility.UrlDecode(p.Key), p => p.Value);
        var body = request.Method == "POST" && !string.IsNullOrEmpty(request.Body) ? JsonNode.Parse(request.Body)!.AsObject() : new JsonObject();
        var p = protocol;
        lock (locker)
        {
            switch (request.Method)
            {
                case "GET" when path == p.AccountInfoPath:
                    return Ok(account.DeepClone());
                case "GET" when path == p.BalancesPath:
                    return Ok(new JsonObject { ["balances"] = new JsonObject(balances.Select(b => KeyValuePair.Create(b.Key, (JsonNode)new JsonObject { ["holding"] = b.Value.Holding, ["frozen"] = b.Value.Frozen }))) });
                case "GET" when path == p.PositionsPath:
                    return Ok(new JsonArray(positions.Where(x => x.Value.Holding != 0).Select(x => (JsonNode)PositionJson(x.Key)).ToArray()));
                case "GET" when path == p.TickersPath:
                    return Ok(new JsonArray(prices.Select(x => (JsonNode)new JsonObject { ["symbol"] = x.Key, ["24h_close"] = x.Value, ["mark_price"] = x.Value }).ToArray()));
                case "GET" when path == p.OrdersPath || path == p.AlgoOrdersPath:
                {
                    var algo = path == p.AlgoOrdersPath;
                    var list = orders.Values.Where(o => (o.AlgoType != null) == algo && o.RootId == null);
                    if (query.GetValueOrDefault(p.StatusParam) == "INCOMPLETE")
                        return Ok(new JsonArray(list.Where(o => IsOpen(o.Status)).Select(o => (JsonNode)OrderJson(o)).ToArray()));
                    return Page(InRange(list.Select(OrderJson), query), query);
                }
                case "GET" when path == p.TradesPath:
                    return Page(InRange(executions.Select(e => (JsonObject)e.DeepClone()), query, r => (long)Math.Round((double)r["executed_timestamp"] * 1000)), query);
                case "POST" when path == p.OrderPath || path == p.AlgoOrderPath:
                    return Place(body, path == p.AlgoOrderPath);
                case "DELETE" when path == p.OrderPath || path == p.AlgoOrderPath:
                {
                    var id = query.GetValueOrDefault(p.OrderIdParam);
                    if (id == null || !orders.TryGetValue(id, out var order) || !IsOpen(order.Status) || order.Symbol != query.GetValueOrDefault(p.SymbolParam))
                        return Error(400, "the order is not open: " + id);
                    Cancel(order);
                    return Ok(new JsonObject { ["status"] = "CANCEL_SENT" });
                }
                case "DELETE" when path == p.OrdersPath || path == p.AlgoOrdersPath:
                {
                    var algo = path == p.AlgoOrdersPath;
                    var symbol = query.GetValueOrDefault(p.SymbolParam);
                    foreach (var order in orders.Values.Where(o => o.Symbol == symbol && (o.AlgoType != null) == algo && o.RootId == null && IsOpen(o.Status)).ToList())
                        Cancel(order);
                    return Ok(new JsonObject { ["status"] = "CANCEL_ALL_SENT" });
                }
                case "POST" when path == p.AccountModePath || path == p.PositionModePath || path == p.LeveragePath:
                {
                    var (name, value) = path == p.AccountModePath ? ("accountMode", body["accountMode"])
                        : path == p.PositionModePath ? ("positionMode", body["positionMode"]) : ("leverage", body["leverage"]);
                    if (value == null)
                        return Error(400, name + " missing");
                    account[name] = value.DeepClone();
                    PushPrivate("accountinfo", (JsonObject)account.DeepClone());
                    return Ok(new JsonObject());
                }
            }
        }
        return Error(404, "not found");
    }

    private HttpResponseData Place(JsonObject body, bool algo)
    {
        var symbol = (string)body["symbol"];
        // a positional TP/SL names its sides on its legs only
        var side = (string)body["side"] ?? (algo ? (string)body["childOrders"]?.AsArray().FirstOrDefault()?["side"] : null);
        var type = (string)body["type"] ?? "LIMIT";
        var quantity = (double?)body["quantity"] ?? 0;
        var price = (double?)body["price"] ?? 0;
        if (symbol == null || !symbols.Any(s => (string)s["symbol"] == symbol))
            return Error(400, "unknown symbol " + symbol);
        if (side is not ("BUY" or "SELL"))
            return Error(400, "invalid side");
        var order = new ServerOrder
        {
            Id = (nextId++).ToString(CultureInfo.InvariantCulture), Symbol = symbol, Side = side, Type = type, Price = price,
            Quantity = quantity, Tag = (string)body["orderTag"] ?? "default", ReduceOnly = (bool?)body["reduceOnly"] ?? false,
            Status = "NEW", Time = Millis(DateTime.UtcNow), AlgoType = algo ? (string)body["algoType"] : null,
            TriggerPrice = (double?)body["triggerPrice"] ?? 0
        };
        if (algo)
        {
            // an algo order rests until it is cancelled (its trigger is not watched here); a positional TP/SL keeps its legs as
            // children, which close the position
            foreach (var child in body["childOrders"]?.AsArray() ?? new JsonArray())
                order.Children.Add(new ServerOrder
                {
                    Id = (nextId++).ToString(CultureInfo.InvariantCulture), RootId = order.Id, Symbol = symbol, Side = (string)child["side"],
                    Type = (string)child["type"] ?? "CLOSE_POSITION", AlgoType = (string)child["algoType"], TriggerPrice = (double?)child["triggerPrice"] ?? 0,
                    ReduceOnly = true, Status = "NEW", Time = order.Time, Tag = order.Tag
                });
            orders[order.Id] = order;
            foreach (var child in order.Children)
                orders[child.Id] = child;
            foreach (var report in order.Children.Count > 0 ? order.Children : new List<ServerOrder> { order })
                PushPrivate("algoexecutionreportv2", OrderJson(report));
            return Ok(new JsonObject { ["orderId"] = order.Id });
        }

        // a market order takes the held book's levels from the best (a buy the asks, a sell the bids) up to its quantity (or
        // its quote amount), reducing them; where no book was fed it fills whole at the last price
        var fills = new List<(double Price, double Quantity)>();
        (double[][] Asks, double[][] Bids, long Ts)? left = null;
        if (type == "MARKET")
        {
            var amount = (double?)body["amount"];
            if (books.TryGetValue(symbol, out var book))
            {
                var buy = side == "BUY";
                var levels = (buy ? book.Asks.OrderBy(l => l[0]) : book.Bids.OrderByDescending(l => l[0])).Where(l => l[1] > 0).Select(l => (double[])l.Clone()).ToList();
                for (var rest = amount ?? quantity; rest > 0 && levels.Count > 0;)
                {
                    var want = amount.HasValue ? rest / levels[0][0] : rest;
                    fills.Add((levels[0][0], Math.Min(want, levels[0][1])));
                    rest = want > levels[0][1] ? rest - (amount.HasValue ? levels[0][1] * levels[0][0] : levels[0][1]) : 0;
                    if ((levels[0][1] -= fills[^1].Quantity) <= 0)
                        levels.RemoveAt(0);
                }
                left = buy ? (levels.ToArray(), book.Bids, book.Ts) : (book.Asks, levels.ToArray(), book.Ts);
            }
            else if (prices.TryGetValue(symbol, out var last))
                fills.Add((last, amount.HasValue ? amount.Value / last : quantity));
            else
                return Error(400, "no market price for " + symbol);
            order.Quantity = quantity = fills.Sum(f => f.Quantity);
            order.Price = price = fills.Sum(f => f.Price * f.Quantity) / quantity;
        }
        if (quantity <= 0 || price <= 0)
            return Error(400, "invalid quantity or price");
        var (asset, need) = Requirement(order);
        var held = balances.GetValueOrDefault(asset);
        if (held.Holding - held.Frozen < need)
            return Error(400, "insufficient balance of " + asset);

        orders[order.Id] = order;
        PushPrivate("executionreport", OrderJson(order));
        if (type == "MARKET")
        {
            if (left.HasValue)
                books[symbol] = left.Value;
            foreach (var (fillPrice, fillQuantity) in fills)
                Execute(order, fillPrice, fillQuantity);
            PushBbo(symbol);
        }
        else
        {
            order.Reserved = need;
            balances[asset] = (held.Holding, held.Frozen + need);
            PushBalances();
        }
        return Ok(new JsonObject { ["orderId"] = order.Id });
    }

    /// <summary>What an order may spend: the base quantity (spot sell), the quote amount (spot buy) or the margin (perpetual).</summary>
    private (string Asset, double Amount) Requirement(ServerOrder order)
    {
        var (baseAsset, quoteAsset) = Assets(order.Symbol);
        if (IsPerpetual(order.Symbol))
            return (quoteAsset, order.ReduceOnly ? 0 : order.Quantity * order.Price / (double)account["futuresLeverage"]);
        return order.Side == "SELL" ? (baseAsset, order.Quantity) : (quoteAsset, order.Quantity * order.Price);
    }

    private void Release(ServerOrder order)
    {
        if (order.Reserved == 0)
            return;
        var asset = Requirement(order).Asset;
        var held = balances.GetValueOrDefault(asset);
        balances[asset] = (held.Holding, Math.Max(0, held.Frozen - order.Reserved));
        order.Reserved = 0;
    }

    private void Cancel(ServerOrder order)
    {
        Release(order);
        order.Status = "CANCELLED";
        order.Time = Millis(DateTime.UtcNow);
        foreach (var child in order.Children.Where(c => IsOpen(c.Status)))
        {
            child.Status = "CANCELLED";
            PushPrivate("algoexecutionreportv2", OrderJson(child));
        }
        if (order.AlgoType != null)
        {
            if (order.Children.Count == 0)
                PushPrivate("algoexecutionreportv2", OrderJson(order));
        }
        else
            PushPrivate("executionreport", OrderJson(order));
        PushBalances();
    }

    /// <summary>Fills the quantity of the order at the price: balances or position, the fee (taker rate in basis points, in the quote asset), the trade and its reports.</summary>
    private void Execute(ServerOrder order, double price, double quantity)
    {
        var (baseAsset, quoteAsset) = Assets(order.Symbol);
        var notional = quantity * price;
        var perpetual = IsPerpetual(order.Symbol);
        var fee = notional * (double)account[perpetual ? "futuresTakerFeeRate" : "takerFeeRate"] / 10000;
        var sign = order.Side == "BUY" ? 1 : -1;
        if (perpetual)
        {
            var (holding, average) = positions.GetValueOrDefault(order.Symbol);
            var newHolding = holding + sign * quantity;
            double realized = 0;
            if (holding != 0 && Math.Sign(holding) != sign)
                realized = Math.Min(Math.Abs(holding), quantity) * (price - average) * Math.Sign(holding);
            var newAverage = newHolding == 0 ? 0 : Math.Sign(newHolding) == Math.Sign(holding) && Math.Abs(newHolding) < Math.Abs(holding) ? average
                : Math.Sign(newHolding) != Math.Sign(holding) && holding != 0 ? price
                : (Math.Abs(holding) * average + quantity * price) / Math.Abs(newHolding);
            positions[order.Symbol] = (newHolding, newAverage);
            Move(quoteAsset, realized - fee);
            PushPrivate("position", PositionJson(order.Symbol));
        }
        else
        {
            Move(baseAsset, sign * quantity);
            Move(quoteAsset, -sign * notional - fee);
        }
        order.Executed += quantity;
        order.AveragePrice += (price - order.AveragePrice) * (quantity / order.Executed);
        order.Status = order.Executed < order.Quantity ? "PARTIAL_FILLED" : "FILLED";
        order.Time = Millis(DateTime.UtcNow);
        var report = OrderJson(order);
        report["tradeId"] = (nextId++).ToString(CultureInfo.InvariantCulture);
        report["executedPrice"] = price;
        report["executedQuantity"] = quantity;
        report["fee"] = fee;
        report["feeAsset"] = quoteAsset;
        // a trade history row in the exchange's keys (its time in Unix seconds with their fraction)
        executions.Add(new JsonObject
        {
            ["id"] = (string)report["tradeId"], ["symbol"] = order.Symbol, ["order_id"] = order.Id, ["side"] = order.Side,
            ["executed_price"] = price, ["executed_quantity"] = quantity, ["order_tag"] = order.Tag, ["fee"] = fee, ["fee_asset"] = quoteAsset,
            ["executed_timestamp"] = order.Time / 1000.0
        });
        PushPrivate("executionreport", report);
        PushBalances();
    }

    private void Move(string asset, double amount)
    {
        var held = balances.GetValueOrDefault(asset);
        balances[asset] = (held.Holding + amount, held.Frozen);
    }

    private JsonObject OrderJson(ServerOrder o)
    {
        var json = new JsonObject
        {
            ["symbol"] = o.Symbol, ["orderId"] = o.Id, ["type"] = o.Type, ["side"] = o.Side, ["price"] = o.Price, ["quantity"] = o.Quantity,
            ["executed"] = o.Executed, ["averagePrice"] = o.AveragePrice, ["status"] = o.Status, ["orderTag"] = o.Tag,
            ["reduceOnly"] = o.ReduceOnly, ["timestamp"] = o.Time
        };
        if (o.AlgoType != null)
        {
            // an algo order answers under the exchange's algo keys: its id, status and average price
            foreach (var (key, algoKey) in new[] { ("orderId", "algoOrderId"), ("status", "algoStatus"), ("averagePrice", "averageExecutedPrice") })
            {
                var value = json[key];
                json.Remove(key);
                json[algoKey] = value;
            }
            json["algoType"] = o.AlgoType;
            json["triggerPrice"] = o.TriggerPrice;
            if (o.RootId != null)
                json["rootAlgoOrderId"] = o.RootId;
            if (o.Children.Count > 0)
                json["childOrders"] = new JsonArray(o.Children.Select(c => (JsonNode)OrderJson(c)).ToArray());
        }
        return json;
    }

    private JsonObject PositionJson(string symbol)
    {
        var (holding, average) = positions.GetValueOrDefault(symbol);
        return new JsonObject
        {
            ["symbol"] = symbol, ["holding"] = holding, ["averageOpenPrice"] = average,
            ["markPrice"] = prices.TryGetValue(symbol, out var mark) ? mark : average, ["timestamp"] = Millis(DateTime.UtcNow) / 1000.0
        };
    }

    private IEnumerable<JsonNode> InRange(IEnumerable<JsonObject> rows, IReadOnlyDictionary<string, string> query, Func<JsonObject, long> time = null)
    {
        time ??= r => (long)r["timestamp"];
        var start = long.Parse(query.GetValueOrDefault(protocol.StartTimeParam) ?? "0", CultureInfo.InvariantCulture);
        var end = long.Parse(query.GetValueOrDefault(protocol.EndTimeParam) ?? long.MaxValue.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
        return rows.Where(r => time(r) >= start && time(r) <= end).OrderBy(time);
    }

    private HttpResponseData Page(IEnumerable<JsonNode> rows, IReadOnlyDictionary<string, string> query) => Page(rows.ToList(), query);

    // ---- private stream ----

    /// <summary>The private stream's client asks for its own (hidden, so marker) subprotocol: it is answered.</summary>
    protected override string SubProtocol(string requested) => requested;

    private void OnPrivateMessage(WebSocketSession session, JsonObject message)
    {
        var eventName = (string)message["event"];
        var reply = new JsonObject { ["id"] = message["id"]?.DeepClone(), ["event"] = eventName };
        if (eventName == "auth")
        {
            var parameters = message["params"]?.AsObject();
            string secret;
            lock (locker)
                secret = secrets.GetValueOrDefault((string)parameters?["apikey"] ?? string.Empty);
            var ok = secret != null && (string)parameters["sign"] == Hmac(secret, "|" + (string)parameters["timestamp"]);
            if (ok)
                session.State[AUTHORIZED] = true;
            reply["success"] = ok;
        }
        else if (eventName == "subscribe" && session.State.ContainsKey(AUTHORIZED))
        {
            lock (PrivateTopics(session))
                PrivateTopics(session).Add((string)message["topic"]);
            reply["success"] = true;
        }
        else
        {
            reply["success"] = false;
            reply["errorMsg"] = "not authorized";
        }
        session.Send(reply.ToJsonString());
    }

    private void PushBalances()
        => PushPrivate("balance", new JsonObject { ["balances"] = new JsonObject(balances.Select(b => KeyValuePair.Create(b.Key, (JsonNode)new JsonObject { ["holding"] = b.Value.Holding, ["frozen"] = b.Value.Frozen }))) });

    private void PushPrivate(string topic, JsonObject data)
    {
        var text = new JsonObject { ["topic"] = topic, ["ts"] = Millis(DateTime.UtcNow), ["data"] = data }.ToJsonString();
        foreach (var session in Sessions.Where(s => s.Path == PrivateStreamPath && PrivateTopics(s).Contains(topic)))
            session.Send(text);
    }

    private static HashSet<string> PrivateTopics(WebSocketSession session)
        => (HashSet<string>)session.State.GetOrAdd(PRIVATE_TOPICS, _ => new HashSet<string>());
}
