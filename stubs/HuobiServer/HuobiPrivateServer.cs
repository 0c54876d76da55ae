// Stands in for: the Huobi Global exchange's account side, for 041's vendor in advanced mode (the rest of the server
// is HuobiTestServer.cs). The spot private WebSocket /ws/v2: {"action":"ping"} on connect, a signed "req auth" (the
// Base64 HMAC-SHA256 of GET, host, path and the sorted accessKey/signatureMethod/signatureVersion/timestamp joined by
// SignatureSeparator), "sub" of orders#* or orders#{symbol} and of accounts.update#1 or #2 after it, then the account's
// order events as the orders are worked: a fill of a resting limit order (Fill) moves its funds, adds a match result
// and pushes a "trade" event; a cancel (REST or the exchange's own, ExchangeCancel) pushes a "cancellation"; each
// currency whose funds an order's place, fill or cancel moved is pushed on accounts.update (its balance and available
// amount after the change, with the change type). The derivative markets' signed
// private routes (POST, JSON body) under /api/v1/contract_, /linear-swap-api/v1/swap_ and /swap-api/v1/swap_:
// account_info, position_info, openorders, order, cancel, hisorders and matchresults (paged, over the last create_date
// days; a filled or partly filled order is one fill). Margin accounts per coin (futures) or per contract (swaps) hold
// a balance; a limit order freezes its margin and rests; an "opponent" (market) order fills against the best bid/ask
// last published for the contract (a buy the ask, a sell the bid), reducing the level, what it can't fill cancelled
// (where none was published: all at the last trade), into a long or short position; a close order reduces the
// position and books its profit; the leverage must be the held position's.
// The vendor's code names some of these through the part's hidden-string accessors, which return markers made from
// their names ("{낭낟}", "{SignatureMethodValue}"...). As with SignatureSeparator, the server answers them too: the
// marker routes of the linear swaps (all seven) and the coin-margined swaps (open orders, place, cancel, histories), the
// marker body fields (contract code, order id, lever rate, page size and index, trade type, days), and a sign-in
// whose parameter names, method and values are markers.
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace HuobiServer;

public sealed partial class HuobiTestServer
{
    private const string PRIVATE_PATH = "/ws/v2";
    private const string AUTHED = "authed";
    private static readonly Dictionary<string, string> DerivativeRoutes = new()
    {
        ["/api/v1/contract_"] = "futures",
        ["/linear-swap-api/v1/swap_"] = "linear",
        ["/swap-api/v1/swap_"] = "inverse"
    };

    /// <summary>The derivative routes as the vendor names them through the part's hidden accessors (markers).</summary>
    private static readonly Dictionary<string, (string Market, string Route)> DerivativeMarkerRoutes = new()
    {
        ["/{낭낟}"] = ("linear", "account_info"),
        ["/{낭냘}"] = ("linear", "position_info"),
        ["/{낭낚}"] = ("linear", "openorders"),
        ["/{낭낲}"] = ("linear", "order"),
        ["/{낭낢}"] = ("linear", "cancel"),
        ["/{낭넉}"] = ("inverse", "openorders"),
        ["/{낭낝}"] = ("inverse", "order"),
        ["/{낭낹}"] = ("inverse", "cancel"),
        ["/{낭냪}"] = ("linear", "hisorders"),
        ["/{낭냥}"] = ("inverse", "hisorders"),
        ["/{낭냚}"] = ("linear", "matchresults"),
        ["/{낭낼}"] = ("inverse", "matchresults")
    };

    /// <summary>The derivative body fields as the vendor names them through the part's hidden accessors (markers).</summary>
    private static readonly Dictionary<string, string> DerivativeMarkerFields = new()
    {
        ["{낭냴}"] = "contract_code",
        ["{낭낕}"] = "order_id",
        ["{낭냖}"] = "lever_rate",
        ["{낭남}"] = "page_size",
        ["{낭낽}"] = "trade_type",
        ["{낭냵}"] = "create_date",
        ["{낭낺}"] = "page_index"
    };

    /// <summary>The spot sign-in's names and values: plain, or the markers of the part's Literals accessors.</summary>
    private static readonly (string AccessKey, string Method, string Version, string Timestamp, string MethodValue, string VersionValue, string AuthType, string Verb)[] SignInForms =
    {
        ("accessKey", "signatureMethod", "signatureVersion", "timestamp", "HmacSHA256", "2.1", "api", "GET"),
        ("{AccessKeyIdParam}", "{SignatureMethodParam}", "{SignatureVersionParam}", "{TimestampParam}", "{SignatureMethodValue}", "{SignatureVersionValue}", "{AuthTypeValue}", "{SignHttpMethod}")
    };

    private readonly Dictionary<(string Market, string Key), double> margins = new();
    private readonly Dictionary<(string Market, string Contract, string Direction), (double Volume, double Cost, int Lever)> positions = new();
    private readonly Dictionary<long, JsonObject> derivativeOrders = new();

    public string SpotPrivateStreamUrl => WsUrl(PRIVATE_PATH);

    #region Spot private stream

    /// <summary>Fills part or all of a resting spot limit order at its price, as a taker's trade would.</summary>
    public void Fill(long orderId, double amount)
    {
        lock (sync)
        {
            var order = orders[orderId];
            var symbol = spotSymbols.First(s => (string)s["symbol"] == (string)order["symbol"]);
            var price = double.Parse((string)order["price"], CultureInfo.InvariantCulture);
            var filled = double.Parse((string)order["filled-amount"], CultureInfo.InvariantCulture) + amount;
            var size = double.Parse((string)order["amount"], CultureInfo.InvariantCulture);
            if ((string)order["state"] is not ("submitted" or "partial-filled") || filled > size)
                throw new InvalidOperationException("the order cannot fill that much");
            var isBuy = ((string)order["type"]).StartsWith("buy-");
            var (paid, cost, got, gain) = isBuy
                ? ((string)symbol["quote-currency"], amount * price, (string)symbol["base-currency"], amount)
                : ((string)symbol["base-currency"], amount, (string)symbol["quote-currency"], amount * price);
            balances[(paid, "frozen")] -= cost;
            balances[(got, "trade")] = balances.GetValueOrDefault((got, "trade")) + gain;
            PushAccountUpdate(paid, "order.match");
            PushAccountUpdate(got, "order.match");
            order["filled-amount"] = filled.ToString(CultureInfo.InvariantCulture);
            order["state"] = filled == size ? "filled" : "partial-filled";
            var tradeId = ++nextOrderId;
            var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            fills.Add(new JsonObject
            {
                ["id"] = tradeId * 10, ["trade-id"] = tradeId, ["order-id"] = orderId, ["symbol"] = (string)order["symbol"], ["type"] = (string)order["type"],
                ["price"] = price.ToString(CultureInfo.InvariantCulture), ["filled-amount"] = amount.ToString(CultureInfo.InvariantCulture),
                ["created-at"] = now, ["role"] = "maker"
            });
            PushOrderEvent(order, new JsonObject
            {
                ["eventType"] = "trade", ["tradePrice"] = price.ToString(CultureInfo.InvariantCulture), ["tradeVolume"] = amount.ToString(CultureInfo.InvariantCulture),
                ["tradeId"] = tradeId, ["tradeTime"] = now, ["aggressor"] = false
            });
        }
    }

    /// <summary>The exchange cancels a resting order by itself (as on a delisting or self-trade prevention).</summary>
    public bool ExchangeCancel(long orderId)
    {
        lock (sync)
            return Cancel(orderId.ToString()).Body.Contains("\"ok\"");
    }

    /// <summary>Sends an order's event to the private sessions signed in and subscribed to its orders. Returns how many got it.</summary>
    private int PushOrderEvent(JsonObject order, JsonObject data)
    {
        var symbol = (string)order["symbol"];
        var size = double.Parse((string)order["amount"], CultureInfo.InvariantCulture);
        var filled = double.Parse((string)order["filled-amount"], CultureInfo.InvariantCulture);
        data["symbol"] = symbol;
        data["orderId"] = (long)order["id"];
        data["orderType"] = (string)order["type"];
        data["orderSide"] = ((string)order["type"]).Split('-')[0];
        data["orderPrice"] = (string)order["price"];
        data["orderSize"] = (string)order["amount"];
        data["execAmt"] = filled.ToString(CultureInfo.InvariantCulture);
        data["remainAmt"] = (size - filled).ToString(CultureInfo.InvariantCulture);
        data["orderStatus"] = (string)order["state"];
        return PushPrivate(topics => topics.Contains("orders#*") || topics.Contains("orders#" + symbol) ? "orders#" + symbol : null, data);
    }

    /// <summary>Sends data to the private sessions signed in, on the channel their topics give (none: not sent). Returns how many got it.</summary>
    private int PushPrivate(Func<HashSet<string>, string> channelOf, JsonObject data)
    {
        var sent = 0;
        foreach (var session in Sessions.Where(s => s.Path == PRIVATE_PATH && s.State.ContainsKey(AUTHED)))
        {
            var topics = (HashSet<string>)session.State[TOPICS];
            string channel;
            lock (topics)
                channel = channelOf(topics);
            if (channel == null)
                continue;
            session.Send(new JsonObject { ["action"] = "push", ["ch"] = channel, ["data"] = data.DeepClone() }.ToJsonString());
            sent++;
        }
        return sent;
    }

    /// <summary>Sends a currency's funds after a change to the private sessions signed in and subscribed to the account updates.</summary>
    private void PushAccountUpdate(string currency, string changeType)
    {
        var available = balances.GetValueOrDefault((currency, "trade"));
        var data = new JsonObject
        {
            ["currency"] = currency, ["accountId"] = AccountId, ["balance"] = (available + balances.GetValueOrDefault((currency, "frozen"))).ToString(CultureInfo.InvariantCulture),
            ["available"] = available.ToString(CultureInfo.InvariantCulture), ["changeType"] = changeType, ["accountType"] = "trade",
            ["changeTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        };
        PushPrivate(topics => topics.FirstOrDefault(t => t.StartsWith("accounts.update#")), data);
    }

    private void OnPrivateConnected(WebSocketSession session) =>
        session.Send(new JsonObject { ["action"] = "ping", ["data"] = new JsonObject { ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() } }.ToJsonString());

    private void OnPrivateMessage(WebSocketSession session, JsonObject json)
    {
        var action = (string)json["action"];
        var channel = (string)json["ch"];
        if (action == "pong")
        {
            Interlocked.Increment(ref Pongs);
            return;
        }

        var reply = new JsonObject { ["action"] = action, ["ch"] = channel };
        if (action == "req" && channel == "auth")
        {
            var error = PrivateAuthError(json["params"] as JsonObject);
            if (error == null)
                session.State[AUTHED] = true;
            reply["code"] = error == null ? 200 : 2002;
            if (error != null)
                reply["message"] = error;
            else
                reply["data"] = new JsonObject();
        }
        else if (action is "sub" or "unsub" && channel != null && (channel.StartsWith("orders#") || channel is "accounts.update#1" or "accounts.update#2"))
        {
            if (!session.State.ContainsKey(AUTHED))
            {
                reply["code"] = 2002;
                reply["message"] = "auth required";
            }
            else
            {
                var topics = (HashSet<string>)session.State[TOPICS];
                lock (topics)
                    _ = action == "sub" ? topics.Add(channel) : topics.Remove(channel);
                reply["code"] = 200;
            }
        }
        else
        {
            reply["code"] = 4000;
            reply["message"] = $"invalid {action} {channel}";
        }
        session.Send(reply.ToJsonString());
    }

    private string PrivateAuthError(JsonObject parameters)
    {
        var form = SignInForms.FirstOrDefault(f => parameters != null && (string)parameters["signatureMethod"] == f.MethodValue);
        if (parameters == null || form.AccessKey == null || (string)parameters["accessKey"] != apiKey || (string)parameters["authType"] != form.AuthType
            || (string)parameters["signatureVersion"] != form.VersionValue || parameters["timestamp"] == null || parameters["signature"] == null)
            return "missing or wrong accessKey, signatureMethod, signatureVersion, timestamp or signature";
        // The signed names (plain or markers) with the request's values, both escaped, in the escaped names' order.
        var signed = new[]
        {
            (form.AccessKey, (string)parameters["accessKey"]), (form.Method, (string)parameters["signatureMethod"]),
            (form.Version, (string)parameters["signatureVersion"]), (form.Timestamp, (string)parameters["timestamp"])
        }.Select(n => (Name: Uri.EscapeDataString(n.Item1), Value: Uri.EscapeDataString(n.Item2)));
        var query = string.Join("&", signed.OrderBy(n => n.Name, StringComparer.Ordinal).Select(n => n.Name + "=" + n.Value));
        var text = string.Join(SignatureSeparator, form.Verb, $"localhost:{Port}", PRIVATE_PATH, query);
        var expected = Convert.ToBase64String(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secretKey), Encoding.UTF8.GetBytes(text)));
        return (string)parameters["signature"] == expected ? null : "Signature not valid";
    }

    #endregion

    #region Derivatives private REST

    /// <summary>The margin balance of a futures coin ("BTC") or a swap contract ("BTC-USDT").</summary>
    public void SetMargin(string market, string key, double balance)
    {
        lock (sync)
            margins[(market, key)] = balance;
    }

    public double Margin(string market, string key)
    {
        lock (sync)
            return margins.GetValueOrDefault((market, key));
    }

    /// <summary>A position's contracts ("buy" long, "sell" short).</summary>
    public double PositionVolume(string market, string contract, string direction)
    {
        lock (sync)
            return positions.GetValueOrDefault((market, contract, direction)).Volume;
    }

    private JsonObject Contract(string market, string code) => contracts[market].FirstOrDefault(c => (string)c["contract_code"] == code);

    private static string KeyOf(string market, JsonObject contract) => market == "futures" ? (string)contract["symbol"] : (string)contract["contract_code"];

    /// <summary>The margin of contracts at a price: in USDT for linear swaps, in the coin for coin-margined ones.</summary>
    private static double MarginOf(string market, JsonObject contract, double volume, double price, int lever) =>
        market == "linear" ? volume * (double)contract["contract_size"] * price / lever : volume * (double)contract["contract_size"] / price / lever;

    private double Frozen(string market, string key) => derivativeOrders.Values
        .Where(o => (string)o["market"] == market && (int)o["status"] == 3 && (string)o["offset"] == "open" && KeyOf(market, Contract(market, (string)o["contract_code"])) == key)
        .Sum(o => MarginOf(market, Contract(market, (string)o["contract_code"]), (double)o["volume"], (double)o["price"], (int)o["lever_rate"]));

    private double PositionMargin(string market, string key) => positions
        .Where(p => p.Key.Market == market && KeyOf(market, Contract(market, p.Key.Contract)) == key)
        .Sum(p => MarginOf(market, Contract(market, p.Key.Contract), p.Value.Volume, p.Value.Cost, p.Value.Lever));

    private HttpResponseData DerivativePrivate(HttpRequestData request, string market, string route)
    {
        if (!IsSigned(request, out var error))
            return DerivativeError(1004, error);
        var body = JsonNode.Parse(string.IsNullOrEmpty(request.Body) ? "{}" : request.Body) as JsonObject ?? new JsonObject();
        foreach (var (marker, field) in DerivativeMarkerFields)
            if (body[marker] is { } value)
            {
                body.Remove(marker);
                body[field] = value;
            }
        switch (route)
        {
            case "account_info":
                return Ok(new JsonArray(margins.Where(m => m.Key.Market == market).Select(m =>
                {
                    var contract = contracts[market].First(c => KeyOf(market, c) == m.Key.Key);
                    var used = PositionMargin(market, m.Key.Key);
                    var frozen = Frozen(market, m.Key.Key);
                    var item = new JsonObject
                    {
                        ["symbol"] = (string)contract["symbol"], ["margin_balance"] = m.Value, ["margin_position"] = used,
                        ["margin_frozen"] = frozen, ["margin_available"] = m.Value - used - frozen
                    };
                    if (market != "futures")
                        item["contract_code"] = m.Key.Key;
                    if (market == "linear")
                        item["margin_asset"] = "USDT";
                    return (JsonNode)item;
                }).ToArray()));
            case "position_info":
                var code = (string)body["contract_code"];
                return Ok(new JsonArray(positions.Where(p => p.Key.Market == market && (code == null || p.Key.Contract == code)).Select(p => (JsonNode)new JsonObject
                {
                    ["symbol"] = (string)Contract(market, p.Key.Contract)["symbol"], ["contract_code"] = p.Key.Contract, ["volume"] = p.Value.Volume,
                    ["available"] = p.Value.Volume - ClosingVolume(market, p.Key.Contract, p.Key.Direction), ["frozen"] = ClosingVolume(market, p.Key.Contract, p.Key.Direction),
                    ["cost_open"] = p.Value.Cost, ["cost_hold"] = p.Value.Cost, ["lever_rate"] = p.Value.Lever, ["direction"] = p.Key.Direction,
                    ["position_margin"] = MarginOf(market, Contract(market, p.Key.Contract), p.Value.Volume, p.Value.Cost, p.Value.Lever), ["profit_unreal"] = 0
                }).ToArray()));
            case "openorders":
                var key = (string)(market == "futures" ? body["symbol"] : body["contract_code"]);
                var open = derivativeOrders.Values.Where(o => (string)o["market"] == market && (int)o["status"] == 3
                    && KeyOf(market, Contract(market, (string)o["contract_code"])) == key).Select(o => o.DeepClone()).ToArray();
                return Ok(new JsonObject { ["orders"] = new JsonArray(open), ["total_page"] = 1, ["current_page"] = 1, ["total_size"] = open.Length });
            case "hisorders":
                return Ok(HistoryPage(market, body, "orders", o => o.DeepClone()));
            case "matchresults":
                // A filled (or partly filled) order's one fill, at its price (the server takes no fee).
                return Ok(HistoryPage(market, body, "trades", o => (double)o["trade_volume"] > 0 ? new JsonObject
                {
                    ["trade_id"] = (long)o["order_id"], ["match_id"] = (long)o["order_id"], ["order_id"] = (long)o["order_id"], ["order_id_str"] = (string)o["order_id_str"],
                    ["contract_code"] = (string)o["contract_code"], ["direction"] = (string)o["direction"], ["offset"] = (string)o["offset"],
                    ["trade_volume"] = (double)o["trade_volume"], ["trade_price"] = (double)o["price"], ["trade_fee"] = 0,
                    ["fee_asset"] = market == "linear" ? "USDT" : (string)o["symbol"], ["role"] = "taker", ["created_at"] = (long)o["created_at"]
                } : null));
            case "order":
                return DerivativePlace(market, body);
            case "cancel":
                return DerivativeCancel(market, body);
        }
        return DerivativeError(1030, "route not found");
    }

    /// <summary>The contract's orders (or what select makes of them) of the last create_date days, newest first, a page of page_size.</summary>
    private JsonObject HistoryPage(string market, JsonObject body, string name, Func<JsonObject, JsonNode> select)
    {
        var since = DateTimeOffset.UtcNow.AddDays(-((int?)body["create_date"] ?? 0)).ToUnixTimeMilliseconds();
        var size = Math.Max(1, (int?)body["page_size"] ?? 20);
        var all = derivativeOrders.Values.Where(o => (string)o["market"] == market && (string)o["contract_code"] == (string)body["contract_code"]
            && (long)o["created_at"] >= since).OrderByDescending(o => (long)o["order_id"]).Select(select).Where(n => n != null).ToArray();
        var index = Math.Max(1, (int?)body["page_index"] ?? 1);
        return new JsonObject
        {
            [name] = new JsonArray(all.Skip((index - 1) * size).Take(size).ToArray()),
            ["total_page"] = (all.Length + size - 1) / size, ["current_page"] = index, ["total_size"] = all.Length
        };
    }

    private double ClosingVolume(string market, string contract, string direction) => derivativeOrders.Values
        .Where(o => (string)o["market"] == market && (int)o["status"] == 3 && (string)o["offset"] == "close" && (string)o["contract_code"] == contract && (string)o["direction"] != direction)
        .Sum(o => (double)o["volume"]);

    private HttpResponseData DerivativePlace(string market, JsonObject body)
    {
        var contract = Contract(market, (string)body["contract_code"]);
        var direction = (string)body["direction"];
        var offset = (string)body["offset"];
        var priceType = (string)body["order_price_type"];
        var volume = Number(body["volume"]) ?? 0;
        var lever = (int?)body["lever_rate"] ?? 0;
        if (contract == null || direction is not ("buy" or "sell") || offset is not ("open" or "close") || priceType is not ("limit" or "opponent")
            || volume <= 0 || volume != Math.Floor(volume) || lever <= 0)
            return DerivativeError(1014, "invalid contract, direction, offset, order_price_type, volume or lever_rate");
        var code = (string)contract["contract_code"];
        var key = KeyOf(market, contract);
        var held = positions.Where(p => p.Key.Market == market && p.Key.Contract == code).Select(p => p.Value.Lever).FirstOrDefault();
        if (held != 0 && held != lever)
            return DerivativeError(1045, "Unable to switch leverage due to open positions.");

        double price;
        double[] level = null;
        if (priceType == "limit")
            price = Number(body["price"]) ?? 0;
        else if (books.TryGetValue(code, out var book))
            price = (level = direction == "buy" ? book.Ask : book.Bid)[0];
        else if (trades.TryGetValue(code, out var list) && list.Count > 0)
            price = list.OrderBy(t => t.Ms).Last().Price;
        else
            return DerivativeError(1051, "No orders to match.");
        if (price <= 0)
            return DerivativeError(1014, "invalid price");

        // A close order closes the opposite side's position: a sell closes the long ("buy") one.
        var positionSide = direction == "buy" ? "sell" : "buy";
        if (offset == "open")
        {
            var available = margins.GetValueOrDefault((market, key)) - PositionMargin(market, key) - Frozen(market, key);
            if (!margins.ContainsKey((market, key)) || MarginOf(market, contract, volume, price, lever) > available)
                return DerivativeError(1047, "Insufficient margin available.");
        }
        else if (positions.GetValueOrDefault((market, code, positionSide)).Volume - ClosingVolume(market, code, positionSide) < volume)
            return DerivativeError(1048, "Insufficient close amount available.");

        var id = ++nextOrderId;
        // An opponent order takes what the level holds (all of it at the last trade), reducing the level; the rest is cancelled.
        var filled = priceType == "limit" ? 0 : Math.Min(volume, level?[1] ?? volume);
        if (level != null)
            level[1] -= filled;
        derivativeOrders[id] = new JsonObject
        {
            ["market"] = market, ["symbol"] = (string)contract["symbol"], ["contract_code"] = code, ["order_id"] = id, ["order_id_str"] = id.ToString(),
            ["price"] = price, ["volume"] = volume, ["trade_volume"] = filled, ["direction"] = direction, ["offset"] = offset,
            ["lever_rate"] = lever, ["order_price_type"] = priceType, ["status"] = priceType == "limit" ? 3 : filled == volume ? 6 : filled > 0 ? 5 : 7,
            ["created_at"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        };
        if (filled > 0)
        {
            if (offset == "open")
            {
                var position = positions.GetValueOrDefault((market, code, direction));
                positions[(market, code, direction)] = (position.Volume + filled, (position.Cost * position.Volume + price * filled) / (position.Volume + filled), lever);
            }
            else
            {
                var position = positions[(market, code, positionSide)];
                var size = filled * (double)contract["contract_size"];
                var sign = positionSide == "buy" ? 1 : -1;
                margins[(market, key)] += sign * (market == "linear" ? (price - position.Cost) * size : size * (1 / position.Cost - 1 / price));
                if (position.Volume == filled)
                    positions.Remove((market, code, positionSide));
                else
                    positions[(market, code, positionSide)] = (position.Volume - filled, position.Cost, position.Lever);
            }
        }
        return Ok(new JsonObject { ["order_id"] = id, ["order_id_str"] = id.ToString() });
    }

    /// <summary>A number of the body, sent as a number or as its text (as the exchange takes both).</summary>
    private static double? Number(JsonNode node) => node is JsonValue value && value.TryGetValue<string>(out var text)
        ? double.Parse(text, CultureInfo.InvariantCulture)
        : (double?)node;

    private HttpResponseData DerivativeCancel(string market, JsonObject body)
    {
        var key = (string)(market == "futures" ? body["symbol"] : body["contract_code"]);
        var done = new List<string>();
        var errors = new JsonArray();
        foreach (var id in ((string)body["order_id"] ?? string.Empty).Split(',', StringSplitOptions.RemoveEmptyEntries))
        {
            if (long.TryParse(id, out var orderId) && derivativeOrders.TryGetValue(orderId, out var order) && (string)order["market"] == market
                && (int)order["status"] == 3 && KeyOf(market, Contract(market, (string)order["contract_code"])) == key)
            {
                order["status"] = 7;
                done.Add(id);
            }
            else
                errors.Add(new JsonObject { ["order_id"] = id, ["err_code"] = 1061, ["err_msg"] = "This order doesnt exist." });
        }
        return Ok(new JsonObject { ["errors"] = errors, ["successes"] = string.Join(",", done) });
    }

    private static HttpResponseData DerivativeError(int code, string message) =>
        new(200, new JsonObject { ["status"] = "error", ["err_code"] = code, ["err_msg"] = message, ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() }.ToJsonString());

    #endregion
}
