// Stands in for: the Bybit V5 account and trading side, for 053's vendor. Signed REST routes (the X-BAPI-* headers
// checked as in BybitServer.cs): /v5/user/query-api (the key's account), /v5/account/info, /v5/account/fee-rate,
// /v5/order/realtime (the open orders), /v5/position/list (the positions of linear contracts, flat ones with their leverage); public /v5/market/tickers and /v5/market/recent-trade (from the trades
// published to it). Streams: /v5/private (auth with the key's HMAC of "GET/realtime"+expires, then order, execution
// and wallet pushes) and /v5/trade (auth, then order.create / order.cancel). Orders are checked against the
// instrument and the wallet (a buy locks price x quantity of the quote coin, a sell the quantity of the base coin);
// a market order, or a limit order crossing the published one-level book, fills at once at its best offer (buy) or bid
// (sell), at the last published trade price where no book was published (mended: it took the last trade, a crossing
// limit order rested). A linear contract's fill changes its position (one-way:
// size and average price, pushed on the position topic); its order needs the margin (price x quantity / leverage)
// free in the settle coin. A fill is pushed on the execution topic with its taker fee (the fee-rate route's rate, in the
// coin it brings in: the base coin of a spot buy, else the quote or settle coin); the fill's wallet takes the fee and is
// pushed. Mended: a linear fill's settle coin now pays its fee, takes the P/L a close realises and locks the position's
// margin (price x size / leverage).
using System.Globalization;
using System.Text.Json.Nodes;

namespace ExchangeServers;

public partial class BybitServer
{
    private const string PRIVATE_PATH = "/v5/private";
    private const string TRADE_PATH = "/v5/trade";
    private const string AUTHORIZED = "authorized";

    private readonly object accountLock = new();
    private readonly Dictionary<string, double> balances = new() { ["USDT"] = 1500.5 };
    private readonly Dictionary<string, JsonObject> openOrders = new();
    private readonly Dictionary<string, double> lastPrices = new();
    private readonly Dictionary<string, (double Bid, double Ask, string Snapshot)> books = new();
    private readonly Dictionary<string, JsonObject> positions = new();
    private readonly List<JsonObject> recentTrades = new();
    private long nextOrderId = 1000;
    private const double Leverage = 10;
    private const double TakerFeeRate = 0.001;
    private long nextTradeId = 1;

    /// <summary>The user id the key belongs to (the account id the vendor shows).</summary>
    public string UserId { get; } = "31415";

    /// <summary>The execType of a trade's execution, under the name the vendor compares (the exchange's "Trade"; a test gives
    /// the marker of the vendor's hidden name for it).</summary>
    public string TradeExecType { get; set; } = "Trade";

    /// <summary>Sets the wallet balance of a coin.</summary>
    public void SetBalance(string coin, double amount)
    {
        lock (accountLock)
            balances[coin] = amount;
    }

    public double GetBalance(string coin)
    {
        lock (accountLock)
            return balances.GetValueOrDefault(coin);
    }

    /// <summary>Ids of the open orders.</summary>
    public string[] OpenOrderIds
    {
        get
        {
            lock (accountLock)
                return openOrders.Keys.ToArray();
        }
    }

    /// <summary>
    /// A market trade: it becomes the symbol's last price and recent trade, and goes to every stream subscribed to
    /// publicTrade.{symbol}. Returns how many streams got it.
    /// </summary>
    public int PublishTrade(string symbol, double price, double size, string side)
    {
        var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        JsonObject trade;
        lock (accountLock)
        {
            lastPrices[symbol] = price;
            trade = new JsonObject { ["T"] = now, ["s"] = symbol, ["S"] = side, ["v"] = Num(size), ["p"] = Num(price), ["i"] = (nextTradeId++).ToString() };
            recentTrades.Add(trade);
        }

        var topic = "publicTrade." + symbol;
        var text = new JsonObject { ["topic"] = topic, ["type"] = "snapshot", ["ts"] = now, ["data"] = new JsonArray(trade.DeepClone()) }.ToJsonString();
        var targets = SubscribersOf(topic);
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    private HttpResponseData OnAccountHttp(HttpRequestData request)
    {
        var q = request.QueryParameters;
        switch (request.Method, request.Path)
        {
            case ("GET", "/v5/market/tickers"):
            {
                var list = new JsonArray();
                lock (accountLock)
                {
                    foreach (var instrument in Instruments(q["category"]))
                    {
                        var ticker = new JsonObject { ["symbol"] = (string)instrument["symbol"] };
                        if (lastPrices.TryGetValue((string)instrument["symbol"], out var last))
                            ticker["lastPrice"] = Num(last);
                        list.Add(ticker);
                    }
                }
                return Ok(new JsonObject { ["category"] = q["category"], ["list"] = list });
            }

            case ("GET", "/v5/market/recent-trade"):
            {
                var list = new JsonArray();
                lock (accountLock)
                {
                    // newest first, as the exchange lists them
                    foreach (var t in recentTrades.Where(t => (string)t["s"] == q["symbol"]).Reverse())
                        list.Add(new JsonObject { ["execId"] = (string)t["i"], ["symbol"] = (string)t["s"], ["price"] = (string)t["p"], ["size"] = (string)t["v"], ["side"] = (string)t["S"], ["time"] = ((long)t["T"]).ToString() });
                }
                return Ok(new JsonObject { ["category"] = q["category"], ["list"] = list });
            }
        }

        if (!request.Path.StartsWith("/v5/user/") && !request.Path.StartsWith("/v5/account/") && !request.Path.StartsWith("/v5/order/") && !request.Path.StartsWith("/v5/position/"))
            return null;

        if (request.Header("X-BAPI-API-KEY") != apiKey)
            return Error(10003, "API key is invalid.");
        if (!IsSigned(request, request.Method == "GET" ? request.Query : request.Body))
            return Error(10004, "error sign!");

        switch (request.Method, request.Path)
        {
            case ("GET", "/v5/user/query-api"):
                return Ok(new JsonObject
                {
                    ["id"] = UserId,
                    ["userID"] = int.Parse(UserId),
                    ["apiKey"] = apiKey,
                    ["note"] = "",
                    ["unified"] = 0,
                    ["uta"] = 1,
                    ["isMaster"] = true,
                    ["vipLevel"] = "No VIP",
                    ["mktMakerLevel"] = "0",
                    ["createdAt"] = "2024-01-01T00:00:00Z",
                    ["expiredAt"] = "2099-01-01T00:00:00Z"
                });

            case ("GET", "/v5/account/info"):
                // a unified trading account (2.0) with regular margin
                return Ok(new JsonObject { ["unifiedMarginStatus"] = 5, ["marginMode"] = "REGULAR_MARGIN" });

            case ("GET", "/v5/account/fee-rate"):
            {
                var list = new JsonArray();
                foreach (var instrument in Instruments(q["category"]))
                    list.Add(new JsonObject { ["symbol"] = (string)instrument["symbol"], ["baseCoin"] = (string)instrument["baseCoin"], ["takerFeeRate"] = Num(TakerFeeRate), ["makerFeeRate"] = "0.001" });
                return Ok(new JsonObject { ["list"] = list });
            }

            case ("GET", "/v5/order/realtime"):
            {
                var list = new JsonArray();
                lock (accountLock)
                {
                    foreach (var order in openOrders.Values.Where(o => (string)o["category"] == q["category"]))
                        list.Add(order.DeepClone());
                }
                return Ok(new JsonObject { ["category"] = q["category"], ["list"] = list, ["nextPageCursor"] = "" });
            }

            case ("GET", "/v5/position/list"):
            {
                var list = new JsonArray();
                lock (accountLock)
                {
                    foreach (var position in positions.Values.Where(p => (string)p["category"] == q["category"]))
                        list.Add(position.DeepClone());
                    // a contract without a position is listed flat (size 0) with its leverage, as the exchange lists it
                    if (q["category"] == "linear")
                        foreach (var instrument in Instruments("linear").Where(i => !positions.ContainsKey((string)i["symbol"])))
                            list.Add(Fill((string)instrument["symbol"], 0, 0, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), out _));
                }
                return Ok(new JsonObject { ["category"] = q["category"], ["list"] = list, ["nextPageCursor"] = "" });
            }
        }

        return new HttpResponseData(404, "{}");
    }

    /// <summary>The wallet of the account: every coin with a balance, what open orders lock of it, and the total in USDT.</summary>
    private JsonObject WalletBalance(string accountType)
    {
        var coins = new JsonArray();
        double total = 0;
        lock (accountLock)
        {
            foreach (var (coin, amount) in balances)
            {
                coins.Add(new JsonObject { ["coin"] = coin, ["walletBalance"] = Num(amount), ["equity"] = Num(amount), ["locked"] = Num(Locked(coin)) });
                total += coin == "USDT" ? amount : amount * lastPrices.GetValueOrDefault(coin + "USDT");
            }
        }

        return new JsonObject
        {
            ["list"] = new JsonArray(new JsonObject { ["accountType"] = accountType, ["totalEquity"] = Num(total), ["coin"] = coins })
        };
    }

    /// <summary>Handles the private and trade streams' own operations; false leaves the message to the public handler.</summary>
    private bool OnAccountMessage(WebSocketSession session, string op, JsonObject message)
    {
        var reqId = (string)message["reqId"];
        switch (op)
        {
            case "auth":
            {
                var args = message["args"]?.AsArray();
                var key = args?[0]?.ToString();
                var expires = args?[1]?.ToString();
                var sign = args?[2]?.ToString();
                bool valid = key == apiKey && long.TryParse(expires, out var ms) && ms > DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
                    && string.Equals(Hmac(secretKey, "GET/realtime" + expires), sign, StringComparison.OrdinalIgnoreCase);
                if (valid)
                    session.State[AUTHORIZED] = true;
                session.Send(new JsonObject
                {
                    ["reqId"] = reqId,
                    ["success"] = valid,
                    ["retCode"] = valid ? 0 : 10003,
                    ["ret_msg"] = valid ? "" : "Invalid apikey or signature",
                    ["op"] = "auth",
                    ["conn_id"] = session.GetHashCode().ToString()
                }.ToJsonString());
                return true;
            }

            case "order.create":
            case "order.cancel":
            {
                JsonObject reply;
                if (session.Path != TRADE_PATH || !session.State.ContainsKey(AUTHORIZED))
                    reply = TradeReply(reqId, op, 10003, "Please authorize first.", null);
                else
                {
                    var order = message["args"]?.AsArray().FirstOrDefault() as JsonObject;
                    reply = op == "order.create" ? CreateOrder(reqId, order) : CancelOrder(reqId, order);
                }
                session.Send(reply.ToJsonString());
                return true;
            }

            case "subscribe" when session.Path == PRIVATE_PATH && !session.State.ContainsKey(AUTHORIZED):
                session.Send(new JsonObject { ["success"] = false, ["ret_msg"] = "Please authorize first.", ["op"] = op }.ToJsonString());
                return true;
        }

        return false;
    }

    private JsonObject CreateOrder(string reqId, JsonObject request)
    {
        const string op = "order.create";
        var category = (string)request?["category"];
        var symbol = (string)request?["symbol"];
        var instrument = Instruments(category).FirstOrDefault(i => (string)i["symbol"] == symbol);
        if (instrument == null || (string)instrument["status"] != "Trading")
            return TradeReply(reqId, op, 10001, "params error: symbol invalid", null);

        var side = (string)request["side"];
        var type = (string)request["orderType"];
        var qty = Parse(request["qty"]);
        var minQty = Parse(instrument["lotSizeFilter"]?["minOrderQty"]);
        if (double.IsNaN(qty) || qty <= 0 || qty < minQty)
            return TradeReply(reqId, op, 170136, "Order quantity exceeded lower limit.", null);
        if (side is not ("Buy" or "Sell") || type is not ("Limit" or "Market"))
            return TradeReply(reqId, op, 10001, "params error: side or orderType invalid", null);

        string baseCoin = (string)instrument["baseCoin"], quoteCoin = (string)instrument["quoteCoin"];
        var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        JsonObject order, position = null, execution = null;
        double realised = 0;
        lock (accountLock)
        {
            double price;
            var booked = books.TryGetValue(symbol, out var book);
            if (type == "Limit")
            {
                price = Parse(request["price"]);
                if (double.IsNaN(price) || price <= 0)
                    return TradeReply(reqId, op, 10001, "params error: price invalid", null);
            }
            else if (booked)
                price = side == "Buy" ? book.Ask : book.Bid;
            else if (!lastPrices.TryGetValue(symbol, out price))
                return TradeReply(reqId, op, 170135, "No last price to fill the market order at.", null);
            bool marketable = type == "Market" || booked && (side == "Buy" ? price >= book.Ask : price <= book.Bid);

            // a spot market buy is sized in the quote coin, everything else in the base coin
            bool linear = category == "linear";
            double baseQty = type == "Market" && side == "Buy" && !linear ? qty / price : qty;
            string settleCoin = (string)instrument["settleCoin"];
            bool enough = linear
                ? baseQty * price / Leverage <= balances.GetValueOrDefault(settleCoin) - Locked(settleCoin)
                : side == "Buy"
                    ? baseQty * price <= balances.GetValueOrDefault(quoteCoin) - Locked(quoteCoin)
                    : baseQty <= balances.GetValueOrDefault(baseCoin) - Locked(baseCoin);
            if (!enough)
                return TradeReply(reqId, op, 170131, "Insufficient balance.", null);

            order = new JsonObject
            {
                ["orderId"] = (nextOrderId++).ToString(),
                ["orderLinkId"] = (string)request["orderLinkId"] ?? "",
                ["symbol"] = symbol,
                ["category"] = category,
                ["side"] = side,
                ["orderType"] = type,
                ["price"] = Num(type == "Limit" ? price : 0),
                ["qty"] = Num(qty),
                ["timeInForce"] = (string)request["timeInForce"] ?? "GTC",
                ["positionIdx"] = 0,
                ["orderStatus"] = "New",
                ["avgPrice"] = "0",
                ["leavesQty"] = Num(qty),
                ["cumExecQty"] = "0",
                ["cumExecValue"] = "0",
                ["reduceOnly"] = false,
                ["closeOnTrigger"] = false,
                ["createdTime"] = now.ToString(),
                ["updatedTime"] = now.ToString()
            };

            if (marketable && booked)
                price = side == "Buy" ? book.Ask : book.Bid;
            if (marketable && linear)
            {
                position = Fill(symbol, side == "Buy" ? baseQty : -baseQty, price, now, out realised);
                order["orderStatus"] = "Filled";
                order["avgPrice"] = Num(price);
                order["leavesQty"] = "0";
                order["cumExecQty"] = Num(baseQty);
                order["cumExecValue"] = Num(baseQty * price);
            }
            else if (marketable)
            {
                balances[baseCoin] = balances.GetValueOrDefault(baseCoin) + (side == "Buy" ? baseQty : -baseQty);
                balances[quoteCoin] = balances.GetValueOrDefault(quoteCoin) + (side == "Buy" ? -baseQty * price : baseQty * price);
                order["orderStatus"] = "Filled";
                order["avgPrice"] = Num(price);
                order["leavesQty"] = "0";
                order["cumExecQty"] = Num(baseQty);
                order["cumExecValue"] = Num(baseQty * price);
            }
            else
                openOrders[(string)order["orderId"]] = order;

            if (marketable)
            {
                var feeCoin = !linear && side == "Buy" ? baseCoin : linear ? settleCoin : quoteCoin;
                var fee = (feeCoin == baseCoin ? baseQty : baseQty * price) * TakerFeeRate;
                balances[feeCoin] = balances.GetValueOrDefault(feeCoin) - fee + realised;
                execution = new JsonObject
                {
                    ["category"] = category, ["symbol"] = symbol, ["orderId"] = (string)order["orderId"], ["orderLinkId"] = (string)order["orderLinkId"],
                    ["side"] = side, ["orderType"] = type, ["orderPrice"] = (string)order["price"], ["orderQty"] = Num(qty), ["leavesQty"] = "0",
                    ["execId"] = Guid.NewGuid().ToString(), ["execType"] = TradeExecType, ["execPrice"] = Num(price), ["execQty"] = Num(baseQty),
                    ["execValue"] = Num(baseQty * price), ["execFee"] = Num(fee), ["feeRate"] = Num(TakerFeeRate), ["isMaker"] = false,
                    ["execTime"] = now.ToString()
                };
            }
        }

        PushPrivate("order", order);
        if (execution != null)
            PushPrivate("execution", execution);
        if (position != null)
            PushPrivate("position", position);
        if ((string)order["orderStatus"] == "Filled")
            PushPrivate("wallet", WalletBalance("UNIFIED")["list"]![0]!.AsObject());
        return TradeReply(reqId, op, 0, "OK", new JsonObject { ["orderId"] = (string)order["orderId"], ["orderLinkId"] = (string)order["orderLinkId"] });
    }

    private JsonObject CancelOrder(string reqId, JsonObject request)
    {
        const string op = "order.cancel";
        var orderId = (string)request?["orderId"];
        JsonObject order;
        lock (accountLock)
        {
            if (orderId == null || !openOrders.Remove(orderId, out order) || (string)order["symbol"] != (string)request["symbol"])
                return TradeReply(reqId, op, 110001, "Order does not exist.", null);
            order["orderStatus"] = "Cancelled";
            order["leavesQty"] = "0";
            order["updatedTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString();
        }

        PushPrivate("order", order);
        return TradeReply(reqId, op, 0, "OK", new JsonObject { ["orderId"] = orderId, ["orderLinkId"] = (string)order["orderLinkId"] });
    }

    /// <summary>
    /// A fill of a linear contract in one-way mode: the signed quantity joins the position (the average price follows
    /// the quantity that adds to it; a position that flips side opens at the fill price); the part it closes realises its P/L.
    /// </summary>
    private JsonObject Fill(string symbol, double signedQty, double price, long now, out double realised)
    {
        double size = 0, average = 0;
        if (positions.TryGetValue(symbol, out var old))
        {
            size = ((string)old["side"] == "Sell" ? -1 : 1) * Parse(old["size"]);
            average = Parse(old["avgPrice"]);
        }

        double newSize = size + signedQty;
        realised = Math.Sign(signedQty) == -Math.Sign(size) ? Math.Min(Math.Abs(size), Math.Abs(signedQty)) * Math.Sign(size) * (price - average) : 0;
        if (Math.Sign(newSize) != Math.Sign(size))
            average = newSize == 0 ? 0 : price;
        else if (Math.Abs(newSize) > Math.Abs(size))
            average = (average * Math.Abs(size) + price * Math.Abs(signedQty)) / Math.Abs(newSize);

        var position = new JsonObject
        {
            ["positionIdx"] = 0,
            ["symbol"] = symbol,
            ["side"] = newSize > 0 ? "Buy" : newSize < 0 ? "Sell" : "",
            ["size"] = Num(Math.Abs(newSize)),
            ["avgPrice"] = Num(average),
            ["leverage"] = Num(Leverage),
            ["positionStatus"] = "Normal",
            ["category"] = "linear",
            ["createdTime"] = (old?["createdTime"]?.ToString()) ?? now.ToString(),
            ["updatedTime"] = now.ToString()
        };
        if (newSize == 0)
            positions.Remove(symbol);
        else
            positions[symbol] = position;
        return position;
    }

    /// <summary>What open orders lock of a coin: the quote coin of buys (price x leaves), the base coin of sells; the
    /// settle coin of linear orders and positions (their margin).</summary>
    private double Locked(string coin)
    {
        double locked = 0;
        foreach (var order in openOrders.Values)
        {
            var instrument = Instruments((string)order["category"]).FirstOrDefault(i => (string)i["symbol"] == (string)order["symbol"]);
            if (instrument == null)
                continue;
            double leaves = Parse(order["leavesQty"]);
            if ((string)order["category"] == "linear")
            {
                if ((string)instrument["settleCoin"] == coin)
                    locked += leaves * Parse(order["price"]) / Leverage;
                continue;
            }
            if ((string)order["side"] == "Buy" && (string)instrument["quoteCoin"] == coin)
                locked += leaves * Parse(order["price"]);
            else if ((string)order["side"] == "Sell" && (string)instrument["baseCoin"] == coin)
                locked += leaves;
        }
        foreach (var position in positions.Values)
            if ((string)Instruments("linear").FirstOrDefault(i => (string)i["symbol"] == (string)position["symbol"])?["settleCoin"] == coin)
                locked += Parse(position["size"]) * Parse(position["avgPrice"]) / Leverage;
        return locked;
    }

    private void PushPrivate(string topic, JsonObject data)
    {
        var text = new JsonObject
        {
            ["id"] = Guid.NewGuid().ToString("N"),
            ["topic"] = topic,
            ["creationTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
            ["data"] = new JsonArray(data.DeepClone())
        }.ToJsonString();
        foreach (var session in SubscribersOf(topic).Where(s => s.Path == PRIVATE_PATH && s.State.ContainsKey(AUTHORIZED)))
            session.Send(text);
    }

    private JsonObject[] Instruments(string category)
    {
        lock (instruments)
            return instruments.Where(i => i.Category == category).Select(i => i.Instrument).ToArray();
    }

    private static JsonObject TradeReply(string reqId, string op, int code, string message, JsonObject data) => new()
    {
        ["reqId"] = reqId,
        ["retCode"] = code,
        ["retMsg"] = message,
        ["op"] = op,
        ["data"] = data ?? new JsonObject(),
        ["header"] = new JsonObject { ["Timenow"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString() }
    };

    private static double Parse(JsonNode node)
        => node != null && double.TryParse(node.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? value : double.NaN;
}
