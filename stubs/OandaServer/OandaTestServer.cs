// Stands in for: the FX broker's v20 REST API and its two HTTP streams, as 035's Oanda vendor (Rest, StreamSessions)
// calls them. A small server on 127.0.0.1 (free port) holding one or more accounts, instruments, candles, the last
// price of each instrument, pending orders, open trades and the transactions:
//   GET  /v3/accounts, /v3/accounts/{id}/summary, /v3/accounts/{id}/instruments, /v3/accounts/{id}/changes
//   GET  /v3/instruments/{instrument}/candles?price=B|A|M&granularity=&from=&to=   (held candles in [from, to))
//   POST /v3/accounts/{id}/orders       MARKET fills at once at the last ask (buy) or bid (sell) and opens a trade
//                                       (mended: on a netting account it first reduces the opposite trades, oldest
//                                       first, their P/L into the balance; it opened a trade beside them); so does
//                                       a LIMIT its price reaches at the last price (mended: it waited); other
//                                       LIMIT, STOP, MARKET_IF_TOUCHED wait as pending orders; an unknown instrument
//                                       or a market order with no price is refused (400, errorMessage)
//   GET  /v3/accounts/{id}/pendingOrders, /v3/accounts/{id}/orders/{orderId}, /v3/accounts/{id}/openTrades,
//        /v3/accounts/{id}/trades/{tradeId}
//   PUT  /v3/accounts/{id}/orders/{orderId}/cancel
//   PUT  /v3/accounts/{id}/trades/{tradeId}/close  (mended: was not served) all or some units at the bid or ask, the
//                                       P/L into the balance and the fill's tradesClosed / tradeReduced
//   GET  /v3/accounts/{id}/transactions (pages of ids) and /v3/accounts/{id}/transactions/idrange?from=&to=
//   GET  /v3/accounts/{id}/pricing/stream?instruments=A,B  and  /v3/accounts/{id}/transactions/stream: open responses,
//        one JSON object per line; prices are written as PublishPrice is called, transactions as they happen.
// Every request needs "Authorization: Bearer {token}" (401 otherwise).
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading.Channels;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace OandaServer;

public sealed class OandaTestServer : IDisposable
{
    public sealed record Candle(DateTime Time, double Open, double High, double Low, double Close, int Volume);

    private sealed class Account
    {
        public string Id, Currency;
        public double Balance;
        public bool Hedging;
        public readonly List<JsonObject> Orders = new();
        public readonly List<JsonObject> Trades = new();
        public readonly List<JsonObject> Transactions = new();
        public readonly List<Channel<string>> TransactionStreams = new();
    }

    private readonly WebApplication app;
    private readonly string token;
    private readonly object sync = new();
    private readonly Dictionary<string, Account> accounts = new();
    private readonly Dictionary<string, JsonObject> instruments = new();
    private readonly Dictionary<string, (double Bid, double BidLiquidity, double Ask, double AskLiquidity)> prices = new();
    private readonly ConcurrentDictionary<string, List<Candle>> candles = new();
    private readonly List<(HashSet<string> Instruments, Channel<string> Lines)> priceStreams = new();
    private int lastTransactionId = 100;

    public OandaTestServer(string token)
    {
        this.token = token;
        var builder = WebApplication.CreateSlimBuilder();
        builder.Logging.ClearProviders();
        builder.WebHost.UseKestrel(options => options.Listen(IPAddress.Loopback, 0));
        app = builder.Build();
        app.Run(Handle);
        app.StartAsync().GetAwaiter().GetResult();
        Url = app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First().Replace("localhost", "127.0.0.1");
    }

    public string Url { get; }

    public int OpenPriceStreams { get { lock (sync) return priceStreams.Count; } }

    public void AddAccount(string id, string currency, double balance, bool hedging = false)
    {
        lock (sync)
            accounts[id] = new Account { Id = id, Currency = currency, Balance = balance, Hedging = hedging };
    }

    public void AddInstrument(string name, string displayName, string type, int displayPrecision, double minimumTradeSize = 1, double marginRate = 0.02)
    {
        lock (sync)
            instruments[name] = new JsonObject
            {
                ["name"] = name, ["displayName"] = displayName, ["type"] = type, ["displayPrecision"] = displayPrecision,
                ["pipLocation"] = -4, ["tradeUnitsPrecision"] = 0, ["minimumTradeSize"] = S(minimumTradeSize),
                ["maximumTrailingStopDistance"] = "1.00000", ["minimumTrailingStopDistance"] = "0.00050",
                ["maximumPositionSize"] = "0", ["maximumOrderUnits"] = "100000000", ["marginRate"] = S(marginRate)
            };
    }

    /// <summary>Holds candles of an instrument at a granularity (e.g. "M1", "H1", "D"); bid, ask and mid are derived from them.</summary>
    public void AddCandles(string instrument, string granularity, params Candle[] bars)
        => candles.GetOrAdd(instrument + "|" + granularity, _ => new List<Candle>()).AddRange(bars);

    /// <summary>Sets the instrument's price and writes it to the price streams that carry the instrument.</summary>
    public int PublishPrice(string instrument, DateTime time, double bid, double bidLiquidity, double ask, double askLiquidity)
    {
        var line = new JsonObject
        {
            ["type"] = "PRICE", ["instrument"] = instrument, ["time"] = T(time), ["tradeable"] = true,
            ["bids"] = new JsonArray(new JsonObject { ["price"] = S(bid), ["liquidity"] = bidLiquidity }),
            ["asks"] = new JsonArray(new JsonObject { ["price"] = S(ask), ["liquidity"] = askLiquidity }),
            ["closeoutBid"] = S(bid), ["closeoutAsk"] = S(ask)
        }.ToJsonString();
        lock (sync)
        {
            prices[instrument] = (bid, bidLiquidity, ask, askLiquidity);
            var streams = priceStreams.Where(s => s.Instruments.Contains(instrument)).ToList();
            foreach (var s in streams)
                s.Lines.Writer.TryWrite(line);
            return streams.Count;
        }
    }

    public JsonObject[] PendingOrders(string accountId) { lock (sync) return accounts[accountId].Orders.ToArray(); }

    public JsonObject[] OpenTrades(string accountId) { lock (sync) return accounts[accountId].Trades.ToArray(); }

    private async Task Handle(HttpContext context)
    {
        var request = context.Request;
        if (request.Headers.Authorization.ToString() != "Bearer " + token)
        {
            await Reply(context, 401, new JsonObject { ["errorMessage"] = "Insufficient authorization to perform request." });
            return;
        }

        var parts = request.Path.Value!.Trim('/').Split('/');
        var q = request.Query;
        if (parts.Length < 2 || parts[0] != "v3")
        {
            await Reply(context, 404, new JsonObject { ["errorMessage"] = "The requested path does not exist" });
            return;
        }

        if (parts[1] == "instruments" && parts.Length == 4 && parts[3] == "candles")
        {
            await Reply(context, 200, Candles(parts[2], q["price"], q["granularity"], q["from"], q["to"]));
            return;
        }

        if (parts[1] != "accounts")
        {
            await Reply(context, 404, new JsonObject { ["errorMessage"] = "The requested path does not exist" });
            return;
        }

        if (parts.Length == 2)
        {
            lock (sync)
                _ = Reply(context, 200, new JsonObject { ["accounts"] = new JsonArray(accounts.Keys.Select(id => (JsonNode)new JsonObject { ["id"] = id, ["tags"] = new JsonArray() }).ToArray()) });
            return;
        }

        Account account;
        lock (sync)
            accounts.TryGetValue(parts[2], out account);
        if (account == null)
        {
            await Reply(context, 404, new JsonObject { ["errorMessage"] = "The Account specified does not exist." });
            return;
        }

        var rest = string.Join('/', parts.Skip(3));
        if (rest == "pricing/stream")
        {
            var set = new HashSet<string>(q["instruments"].ToString().Split(',', StringSplitOptions.RemoveEmptyEntries));
            await Stream(context, Channel.CreateUnbounded<string>(), c => { lock (sync) priceStreams.Add((set, c)); }, c => { lock (sync) priceStreams.RemoveAll(s => s.Lines == c); });
            return;
        }
        if (rest == "transactions/stream")
        {
            await Stream(context, Channel.CreateUnbounded<string>(), c => { lock (sync) account.TransactionStreams.Add(c); }, c => { lock (sync) account.TransactionStreams.Remove(c); });
            return;
        }

        string body = null;
        if (request.ContentLength > 0 || request.Headers.TransferEncoding.Count > 0)
            body = await new StreamReader(request.Body).ReadToEndAsync();

        var (status, reply) = OnAccount(account, request.Method, parts.Skip(3).ToArray(), q, body);
        await Reply(context, status, reply);
    }

    private (int, JsonObject) OnAccount(Account account, string method, string[] path, IQueryCollection q, string body)
    {
        lock (sync)
        {
            var last = lastTransactionId.ToString(CultureInfo.InvariantCulture);
            switch (method, path.Length > 0 ? path[0] : "", path.Length)
            {
                case ("GET", "summary", 1):
                case ("GET", "", 0):
                    return (200, new JsonObject { ["account"] = Summary(account), ["lastTransactionID"] = last });
                case ("GET", "instruments", 1):
                    return (200, new JsonObject { ["instruments"] = new JsonArray(instruments.Values.Select(i => i.DeepClone()).ToArray()), ["lastTransactionID"] = last });
                case ("GET", "changes", 1):
                    var unrealized = account.Trades.Sum(Unrealized);
                    return (200, new JsonObject
                    {
                        ["state"] = new JsonObject
                        {
                            ["unrealizedPL"] = S(unrealized), ["NAV"] = S(account.Balance + unrealized), ["marginUsed"] = "0", ["marginAvailable"] = S(account.Balance + unrealized),
                            ["positionValue"] = "0", ["withdrawalLimit"] = S(account.Balance), ["trades"] = new JsonArray(account.Trades.Select(t => (JsonNode)new JsonObject { ["id"] = (string)t["id"], ["unrealizedPL"] = S(Unrealized(t)), ["financing"] = "0" }).ToArray())
                        },
                        ["lastTransactionID"] = last
                    });
                case ("GET", "pendingOrders", 1):
                case ("GET", "orders", 1):
                    return (200, new JsonObject { ["orders"] = new JsonArray(account.Orders.Select(o => o.DeepClone()).ToArray()), ["lastTransactionID"] = last });
                case ("GET", "orders", 2):
                    var order = account.Orders.Concat(account.Transactions.Where(t => (string)t["type"] is "LIMIT_ORDER" or "STOP_ORDER" or "MARKET_IF_TOUCHED_ORDER" or "MARKET_ORDER")).FirstOrDefault(o => (string)o["id"] == path[1]);
                    return order == null
                        ? (404, new JsonObject { ["errorMessage"] = "The Order specified does not exist" })
                        : (200, new JsonObject { ["order"] = OrderOf(order), ["lastTransactionID"] = last });
                case ("PUT", "orders", 3) when path[2] == "cancel":
                    var pending = account.Orders.FirstOrDefault(o => (string)o["id"] == path[1]);
                    if (pending == null)
                        return (404, new JsonObject { ["errorMessage"] = "The Order specified does not exist" });
                    account.Orders.Remove(pending);
                    var cancel = Transaction(account, "ORDER_CANCEL", new JsonObject { ["orderID"] = path[1], ["reason"] = "CLIENT_REQUEST" });
                    return (200, new JsonObject { ["orderCancelTransaction"] = cancel.DeepClone(), ["relatedTransactionIDs"] = new JsonArray((string)cancel["id"]), ["lastTransactionID"] = (string)cancel["id"] });
                case ("POST", "orders", 1):
                    return Place(account, JsonNode.Parse(body ?? "{}")?["order"] as JsonObject);
                case ("GET", "openTrades", 1):
                case ("GET", "trades", 1):
                    return (200, new JsonObject { ["trades"] = new JsonArray(account.Trades.Select(t => t.DeepClone()).ToArray()), ["lastTransactionID"] = last });
                case ("PUT", "trades", 3) when path[2] == "close":
                    var open = account.Trades.FirstOrDefault(t => (string)t["id"] == path[1]);
                    return open == null
                        ? (404, new JsonObject { ["errorMessage"] = "The Trade specified does not exist" })
                        : Close(account, open, (string)JsonNode.Parse(body ?? "{}")?["units"]);
                case ("GET", "trades", 2):
                    var trade = account.Trades.FirstOrDefault(t => (string)t["id"] == path[1]);
                    return trade == null
                        ? (404, new JsonObject { ["errorMessage"] = "The Trade specified does not exist" })
                        : (200, new JsonObject { ["trade"] = trade.DeepClone(), ["lastTransactionID"] = last });
                case ("GET", "transactions", 1):
                    var from = DateTime.Parse(q["from"], CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
                    var to = DateTime.Parse(q["to"], CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
                    var types = q["type"].ToString().Split(',', StringSplitOptions.RemoveEmptyEntries);
                    var ids = account.Transactions.Where(t => In((string)t["time"], from, to) && (types.Length == 0 || types.Contains((string)t["type"]))).Select(t => int.Parse((string)t["id"])).ToList();
                    var pageSize = int.TryParse(q["pageSize"], out var ps) ? ps : 100;
                    var pages = new JsonArray(ids.Chunk(pageSize).Select(c => (JsonNode)$"{Url}/v3/accounts/{account.Id}/transactions/idrange?from={c.First()}&to={c.Last()}&type={string.Join(',', types)}").ToArray());
                    return (200, new JsonObject { ["from"] = T(from), ["to"] = T(to), ["pageSize"] = pageSize, ["count"] = ids.Count, ["pages"] = pages, ["lastTransactionID"] = last });
                case ("GET", "transactions", 2) when path[1] == "idrange":
                    var fromId = int.Parse(q["from"]);
                    var toId = int.Parse(q["to"]);
                    var only = q["type"].ToString().Split(',', StringSplitOptions.RemoveEmptyEntries);
                    var list = account.Transactions.Where(t => int.Parse((string)t["id"]) is var id && id >= fromId && id <= toId && (only.Length == 0 || only.Contains((string)t["type"])));
                    return (200, new JsonObject { ["transactions"] = new JsonArray(list.Select(t => t.DeepClone()).ToArray()), ["lastTransactionID"] = last });
                case ("GET", "transactions", 2):
                    var single = account.Transactions.FirstOrDefault(t => (string)t["id"] == path[1]);
                    return single == null
                        ? (404, new JsonObject { ["errorMessage"] = "The transaction specified does not exist" })
                        : (200, new JsonObject { ["transaction"] = single.DeepClone(), ["lastTransactionID"] = last });
                default:
                    return (404, new JsonObject { ["errorMessage"] = "The requested path does not exist" });
            }
        }
    }

    private (int, JsonObject) Place(Account account, JsonObject order)
    {
        var type = (string)order?["type"];
        var instrument = (string)order?["instrument"];
        var units = double.Parse(order?["units"]?.ToString() ?? "0", CultureInfo.InvariantCulture);
        if (type is not ("MARKET" or "LIMIT" or "STOP" or "MARKET_IF_TOUCHED") || instrument == null || !instruments.ContainsKey(instrument) || units == 0)
        {
            var reject = Transaction(account, (type ?? "MARKET") + "_ORDER_REJECT", new JsonObject { ["instrument"] = instrument, ["units"] = S(units), ["rejectReason"] = "INSTRUMENT_UNKNOWN" });
            return (400, new JsonObject { ["orderRejectTransaction"] = reject.DeepClone(), ["errorCode"] = "INSTRUMENT_UNKNOWN", ["errorMessage"] = "Invalid value specified for 'order.instrument'", ["lastTransactionID"] = (string)reject["id"] });
        }

        var fields = new JsonObject { ["instrument"] = instrument, ["units"] = S(units), ["timeInForce"] = (string)order["timeInForce"] ?? "GTC", ["positionFill"] = "DEFAULT", ["reason"] = "CLIENT_ORDER" };
        if (order["price"] != null)
            fields["price"] = S(double.Parse(order["price"].ToString(), CultureInfo.InvariantCulture));
        foreach (var bracket in new[] { "takeProfitOnFill", "stopLossOnFill", "trailingStopLossOnFill", "clientExtensions" })
            if (order[bracket] != null)
                fields[bracket] = order[bracket].DeepClone();
        if (type != "MARKET" && (string)order["timeInForce"] == "GTD")
            fields["gtdTime"] = order["gtdTime"]?.DeepClone();

        // a limit order its price reaches at the current price fills at once, as a market order does
        if (type != "MARKET" && !(type == "LIMIT" && fields["price"] != null && prices.TryGetValue(instrument, out var quote)
            && (units > 0 ? quote.Ask <= double.Parse((string)fields["price"], CultureInfo.InvariantCulture) : quote.Bid >= double.Parse((string)fields["price"], CultureInfo.InvariantCulture))))
        {
            var created = Transaction(account, type + "_ORDER", fields);
            account.Orders.Add(OrderOf(created));
            return (201, new JsonObject { ["orderCreateTransaction"] = created.DeepClone(), ["relatedTransactionIDs"] = new JsonArray((string)created["id"]), ["lastTransactionID"] = (string)created["id"] });
        }

        if (!prices.TryGetValue(instrument, out var price))
        {
            var reject = Transaction(account, "MARKET_ORDER_REJECT", new JsonObject { ["instrument"] = instrument, ["units"] = S(units), ["rejectReason"] = "MARKET_HALTED" });
            return (400, new JsonObject { ["orderRejectTransaction"] = reject.DeepClone(), ["errorCode"] = "MARKET_HALTED", ["errorMessage"] = "The market is halted", ["lastTransactionID"] = (string)reject["id"] });
        }

        if (type == "MARKET")
            fields["timeInForce"] = "FOK";
        var marketOrder = Transaction(account, type + "_ORDER", fields);
        var fillPrice = units > 0 ? price.Ask : price.Bid;
        var tradeId = (lastTransactionId + 1).ToString(CultureInfo.InvariantCulture);
        var fillFields = new JsonObject
        {
            ["orderID"] = (string)marketOrder["id"], ["instrument"] = instrument, ["units"] = S(units), ["price"] = S(fillPrice), ["financing"] = "0", ["commission"] = "0", ["reason"] = type + "_ORDER"
        };
        // a netting account's order first reduces the instrument's opposite trades, oldest first; the rest opens a trade
        double pl = 0, opening = units;
        if (!account.Hedging)
            foreach (var open in account.Trades.Where(t => (string)t["instrument"] == instrument && Math.Sign(D(t["currentUnits"])) == -Math.Sign(units)).ToList())
                if (opening != 0)
                {
                    var closing = Math.Sign(D(open["currentUnits"])) * Math.Min(Math.Abs(D(open["currentUnits"])), Math.Abs(opening));
                    pl += Reduce(account, open, closing, fillPrice, fillFields);
                    opening += closing;
                }
        fillFields["pl"] = S(pl);
        fillFields["accountBalance"] = S(account.Balance);
        if (opening != 0)
            fillFields["tradeOpened"] = new JsonObject { ["tradeID"] = tradeId, ["units"] = S(opening) };
        var fill = Transaction(account, "ORDER_FILL", fillFields);
        if (opening != 0)
            account.Trades.Add(new JsonObject
            {
                ["id"] = tradeId, ["instrument"] = instrument, ["price"] = S(fillPrice), ["openTime"] = (string)fill["time"], ["initialUnits"] = S(opening), ["currentUnits"] = S(opening),
                ["realizedPL"] = "0", ["unrealizedPL"] = "0", ["financing"] = "0", ["state"] = "OPEN"
            });
        return (201, new JsonObject
        {
            ["orderCreateTransaction"] = marketOrder.DeepClone(), ["orderFillTransaction"] = fill.DeepClone(),
            ["relatedTransactionIDs"] = new JsonArray((string)marketOrder["id"], (string)fill["id"]), ["lastTransactionID"] = (string)fill["id"]
        });
    }

    /// <summary>Closes the trade ("ALL") or some of its units at the bid (long) or ask (short); its P/L goes into the balance.</summary>
    private (int, JsonObject) Close(Account account, JsonObject trade, string units)
    {
        var instrument = (string)trade["instrument"];
        var current = D(trade["currentUnits"]);
        if (!prices.TryGetValue(instrument, out var price))
            return (400, new JsonObject { ["errorCode"] = "MARKET_HALTED", ["errorMessage"] = "The market is halted", ["lastTransactionID"] = lastTransactionId.ToString(CultureInfo.InvariantCulture) });
        var closing = units is null or "ALL" ? current : Math.Sign(current) * Math.Min(Math.Abs(current), double.Parse(units, CultureInfo.InvariantCulture));
        var fillPrice = current > 0 ? price.Bid : price.Ask;
        var order = Transaction(account, "MARKET_ORDER", new JsonObject
        {
            ["instrument"] = instrument, ["units"] = S(-closing), ["timeInForce"] = "FOK", ["positionFill"] = "REDUCE_ONLY", ["reason"] = "TRADE_CLOSE",
            ["tradeClose"] = new JsonObject { ["tradeID"] = (string)trade["id"], ["units"] = units ?? "ALL" }
        });
        var fillFields = new JsonObject
        {
            ["orderID"] = (string)order["id"], ["instrument"] = instrument, ["units"] = S(-closing), ["price"] = S(fillPrice), ["financing"] = "0", ["commission"] = "0", ["reason"] = "MARKET_ORDER_TRADE_CLOSE"
        };
        fillFields["pl"] = S(Reduce(account, trade, closing, fillPrice, fillFields));
        fillFields["accountBalance"] = S(account.Balance);
        var fill = Transaction(account, "ORDER_FILL", fillFields);
        return (200, new JsonObject
        {
            ["orderCreateTransaction"] = order.DeepClone(), ["orderFillTransaction"] = fill.DeepClone(),
            ["relatedTransactionIDs"] = new JsonArray((string)order["id"], (string)fill["id"]), ["lastTransactionID"] = (string)fill["id"]
        });
    }

    /// <summary>Takes units (signed as the trade's) off a trade at the price: its P/L into the balance, the fill's tradesClosed or tradeReduced.</summary>
    private static double Reduce(Account account, JsonObject trade, double closing, double price, JsonObject fill)
    {
        var current = D(trade["currentUnits"]);
        var pl = closing * (price - D(trade["price"]));
        account.Balance += pl;
        var entry = new JsonObject { ["tradeID"] = (string)trade["id"], ["units"] = S(-closing), ["realizedPL"] = S(pl), ["financing"] = "0" };
        if (closing == current)
        {
            account.Trades.Remove(trade);
            ((JsonArray)(fill["tradesClosed"] ??= new JsonArray())).Add(entry);
        }
        else
        {
            trade["currentUnits"] = S(current - closing);
            fill["tradeReduced"] = entry;
        }
        return pl;
    }

    /// <summary>A new transaction of the account: stored and written to the account's transaction streams.</summary>
    private JsonObject Transaction(Account account, string type, JsonObject fields)
    {
        var id = (++lastTransactionId).ToString(CultureInfo.InvariantCulture);
        var transaction = new JsonObject { ["id"] = id, ["time"] = T(DateTime.UtcNow), ["userID"] = 1, ["accountID"] = account.Id, ["batchID"] = id, ["type"] = type };
        foreach (var (key, value) in fields)
            transaction[key] = value?.DeepClone();
        account.Transactions.Add(transaction);
        var line = transaction.ToJsonString();
        foreach (var stream in account.TransactionStreams)
            stream.Writer.TryWrite(line);
        return transaction;
    }

    private static JsonObject OrderOf(JsonObject created)
    {
        var order = new JsonObject
        {
            ["id"] = (string)created["id"], ["createTime"] = (string)created["time"], ["state"] = "PENDING",
            ["type"] = ((string)created["type"]).Replace("_ORDER", "")
        };
        foreach (var key in new[] { "instrument", "units", "price", "timeInForce", "gtdTime", "positionFill", "takeProfitOnFill", "stopLossOnFill", "trailingStopLossOnFill", "clientExtensions" })
            if (created[key] != null)
                order[key] = created[key].DeepClone();
        return order;
    }

    private JsonObject Summary(Account account)
    {
        var unrealized = account.Trades.Sum(Unrealized);
        return new JsonObject
        {
            ["id"] = account.Id, ["alias"] = "Primary", ["currency"] = account.Currency, ["balance"] = S(account.Balance), ["hedgingEnabled"] = account.Hedging,
            ["lastTransactionID"] = lastTransactionId.ToString(CultureInfo.InvariantCulture), ["unrealizedPL"] = S(unrealized), ["NAV"] = S(account.Balance + unrealized),
            ["marginUsed"] = "0", ["marginAvailable"] = S(account.Balance + unrealized), ["marginRate"] = "0.02",
            ["openTradeCount"] = account.Trades.Count, ["pendingOrderCount"] = account.Orders.Count
        };
    }

    private double Unrealized(JsonObject trade)
    {
        var units = double.Parse((string)trade["currentUnits"], CultureInfo.InvariantCulture);
        if (!prices.TryGetValue((string)trade["instrument"], out var price))
            return 0;
        return units * ((units > 0 ? price.Bid : price.Ask) - double.Parse((string)trade["price"], CultureInfo.InvariantCulture));
    }

    private JsonObject Candles(string instrument, string price, string granularity, string from, string to)
    {
        var start = DateTime.Parse(from, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
        var end = DateTime.Parse(to, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
        var held = candles.TryGetValue(instrument + "|" + granularity, out var list) ? list : new List<Candle>();
        const double halfSpread = 0.0001;
        JsonObject Ohlc(Candle c, double shift) => new() { ["o"] = S(c.Open + shift), ["h"] = S(c.High + shift), ["l"] = S(c.Low + shift), ["c"] = S(c.Close + shift) };
        var array = new JsonArray(held.Where(c => c.Time >= start && c.Time < end).OrderBy(c => c.Time).Select(c =>
        {
            var candle = new JsonObject { ["complete"] = true, ["volume"] = c.Volume, ["time"] = T(c.Time) };
            foreach (var p in price ?? "M")
                candle[p switch { 'B' => "bid", 'A' => "ask", _ => "mid" }] = Ohlc(c, p switch { 'B' => -halfSpread, 'A' => halfSpread, _ => 0 });
            return (JsonNode)candle;
        }).ToArray());
        return new JsonObject { ["instrument"] = instrument, ["granularity"] = granularity, ["candles"] = array };
    }

    private static async Task Stream(HttpContext context, Channel<string> lines, Action<Channel<string>> open, Action<Channel<string>> close)
    {
        context.Response.StatusCode = 200;
        context.Response.ContentType = "application/octet-stream";
        open(lines);
        try
        {
            await context.Response.Body.FlushAsync(context.RequestAborted);
            var aborted = context.RequestAborted;
            while (!aborted.IsCancellationRequested)
            {
                // A heartbeat after 5 s without a line keeps the stream alive, as the broker's does.
                using var wait = CancellationTokenSource.CreateLinkedTokenSource(aborted);
                wait.CancelAfter(5000);
                var text = new StringBuilder();
                try
                {
                    if (!await lines.Reader.WaitToReadAsync(wait.Token))
                        break;
                    while (lines.Reader.TryRead(out var line))
                        text.Append(line).Append('\n');
                }
                catch (OperationCanceledException) when (!aborted.IsCancellationRequested)
                {
                    text.Append(new JsonObject { ["type"] = "HEARTBEAT", ["time"] = T(DateTime.UtcNow) }.ToJsonString()).Append('\n');
                }
                await context.Response.Body.WriteAsync(Encoding.UTF8.GetBytes(text.ToString()), aborted);
                await context.Response.Body.FlushAsync(aborted);
            }
        }
        catch (OperationCanceledException)
        {
        }
        finally
        {
            close(lines);
        }
    }

    private static Task Reply(HttpContext context, int status, JsonObject body)
    {
        context.Response.StatusCode = status;
        context.Response.ContentType = "application/json";
        return context.Response.WriteAsync(body.ToJsonString());
    }

    private static bool In(string time, DateTime from, DateTime to)
    {
        var t = DateTime.Parse(time, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
        return t >= from && t <= to;
    }

    private static double D(JsonNode node) => double.Parse((string)node, CultureInfo.InvariantCulture);

    private static string S(double value) => value.ToString("0.#####", CultureInfo.InvariantCulture);

    private static string T(DateTime time) => time.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture);

    public void Dispose()
    {
        lock (sync)
        {
            foreach (var s in priceStreams)
                s.Lines.Writer.TryComplete();
            foreach (var a in accounts.Values)
                foreach (var s in a.TransactionStreams)
                    s.Writer.TryComplete();
        }
        app.StopAsync().GetAwaiter().GetResult();
        ((IDisposable)app).Dispose();
    }
}
