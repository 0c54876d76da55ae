// Stands in for the Gate.io exchange's account side: the signed private v4 WebSocket channels (spot.orders,
// spot.usertrades, spot.balances, futures.orders, futures.usertrades, futures.positions, futures.balances; auth {method, KEY, SIGN} with
// SIGN = hex(HMAC-SHA512(secret, SignPrefix + channel + SignMiddle + time)), method AuthMethod, the three texts set by
// the caller as the vendor's own hidden strings give them; futures ones scoped to the user id),
// the exchange's own fills and cancels of resting orders pushed on them, balance changes (a spot fill booked into the
// spot balances; a contract fill's fee, and the profit or loss of the position part it closes, into the USDT futures
// account), a spot market order's fills (against its pair's held book, else at its last trade), USDT-settled positions kept
// from the fills, amending resting orders (spot PATCH /spot/orders/{id} one field a call, futures PUT
// /futures/usdt/orders/{id}), and the REST routes of positions, the account's fills (spot /spot/my_trades, futures
// /futures/usdt/my_trades_timerange) and finished orders (spot /spot/orders?status=finished, futures
// /futures/usdt/orders_timerange), from/to in seconds, newest first, limit a page.
using System.Collections.Concurrent;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace GateIOServer;

public sealed partial class GateIOTestServer
{
    public const string UserId = "10001";

    private static readonly HashSet<string> PrivateChannels = new() { "spot.orders", "spot.usertrades", "spot.balances", "futures.orders", "futures.usertrades", "futures.positions", "futures.balances" };
    private (double Total, double Available) futuresAccount;
    private readonly List<JsonObject> fills = new();
    private readonly ConcurrentDictionary<string, (long Size, double Entry)> positions = new();

    public int RejectedSubscriptions;
    public string AuthMethod { get; set; } = "";
    public string SignPrefix { get; set; } = "";
    public string SignMiddle { get; set; } = "";

    private void SubscribePrivate(WebSocketSession session, JsonObject json, ConcurrentDictionary<string, byte> keys)
    {
        string channel = (string)json["channel"];
        long time = (long)json["time"];
        var payload = (json["payload"] as JsonArray ?? new JsonArray()).Select(p => (string)p).ToList();
        string sign = Convert.ToHexString(HMACSHA512.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(SignPrefix + channel + SignMiddle + time))).ToLowerInvariant();
        string error = (string)json["auth"]?["method"] != AuthMethod || (string)json["auth"]?["KEY"] != apiKey || (string)json["auth"]?["SIGN"] != sign ? "Signature mismatch"
            : channel.StartsWith("futures.") && (payload.Count < (channel == "futures.balances" ? 1 : 2) || payload[0] != UserId) ? "Invalid user id"
            : payload.Count == 0 ? "Empty payload" : null;
        if (error != null)
        {
            Interlocked.Increment(ref RejectedSubscriptions);
            session.Send(new JsonObject { ["time"] = time, ["channel"] = channel, ["event"] = "subscribe", ["error"] = new JsonObject { ["code"] = 2, ["message"] = error } }.ToJsonString());
            return;
        }

        // A balance channel is the account's, not a market's: it is published under an empty payload.
        foreach (var p in channel.EndsWith(".balances") ? new[] { "" } : channel.StartsWith("futures.") ? payload.Skip(1) : payload)
            keys[channel + "|" + p] = 0;
        session.Send(new JsonObject { ["time"] = time, ["channel"] = channel, ["event"] = "subscribe", ["result"] = new JsonObject { ["status"] = "success" } }.ToJsonString());
    }

    private JsonObject FuturesOrder(OrderRow o, string finishAs)
    {
        long sign = o.Side == "sell" ? -1 : 1;
        return new JsonObject
        {
            ["id"] = long.Parse(o.Id), ["contract"] = o.Symbol, ["size"] = sign * (long)o.Amount, ["left"] = sign * (long)o.Left, ["price"] = Num(o.Price), ["tif"] = "gtc",
            ["status"] = o.Open ? "open" : "finished", ["finish_as"] = finishAs ?? "_new", ["create_time"] = o.Created.ToUnixTimeSeconds()
        };
    }

    /// <summary>An order's change on its private channel: event put/update/finish (spot), status open/finished (futures).</summary>
    private void PushOrder(OrderRow o, string @event, string finishAs)
    {
        o.FinishAs = finishAs;
        o.Updated = DateTimeOffset.UtcNow;
        if (o.Market == "spot")
        {
            var row = SpotOrder(o);
            row["event"] = @event;
            Publish("spot.orders", o.Symbol, new JsonArray(row));
        }
        else
        {
            Publish("futures.orders", o.Symbol, new JsonArray(FuturesOrder(o, finishAs)));
        }
    }

    /// <summary>The exchange matches a resting order for an amount at a price: the fill, the order's change and, for a spot pair, the fill
    /// booked into the spot balances (the cost and the fee, in the quote currency as the fill says, against the base amount; the
    /// two changed balances pushed), for a contract its position, the closed part's profit or loss and its fee booked into the futures account.</summary>
    public void Fill(string orderId, double amount, double price)
    {
        var o = orders[orderId];
        o.Left -= amount;
        o.Open = o.Left > 0;
        long ms = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        string id = Interlocked.Increment(ref nextId).ToString();
        JsonObject fill;
        if (o.Market == "spot")
        {
            fill = new JsonObject { ["id"] = long.Parse(id), ["user_id"] = long.Parse(UserId), ["order_id"] = o.Id, ["currency_pair"] = o.Symbol, ["create_time_ms"] = Num(ms), ["side"] = o.Side, ["role"] = "maker", ["amount"] = Num(amount), ["price"] = Num(price), ["fee"] = Num(amount * price * 0.001), ["fee_currency"] = o.Symbol.Split('_')[1] };
            PushOrder(o, o.Open ? "update" : "finish", o.Open ? null : "filled");
            Publish("spot.usertrades", o.Symbol, new JsonArray(fill.DeepClone()));
            double sign = o.Side == "buy" ? 1 : -1;
            Book(o.Symbol.Split('_')[0], sign * amount);
            Book(o.Symbol.Split('_')[1], -sign * amount * price - amount * price * 0.001);
        }
        else
        {
            long size = (o.Side == "sell" ? -1 : 1) * (long)amount;
            double fee = Math.Abs(size) * price * 0.0001;
            fill = new JsonObject { ["id"] = long.Parse(id), ["create_time"] = ms / 1000, ["create_time_ms"] = ms, ["contract"] = o.Symbol, ["order_id"] = o.Id, ["size"] = size, ["price"] = Num(price), ["role"] = "maker", ["fee"] = Num(fee) };
            var held = positions.GetValueOrDefault(o.Symbol);
            double multiplier;
            lock (contracts) multiplier = double.Parse((string)contracts.First(c => c.Settle == "usdt" && (string)c.Contract["name"] == o.Symbol).Contract["quanto_multiplier"], CultureInfo.InvariantCulture);
            // The part of the position a fill against it closes realises its profit or loss from the entry.
            double pnl = Math.Sign(size) == -Math.Sign(held.Size) ? Math.Min(Math.Abs(size), Math.Abs(held.Size)) * Math.Sign(held.Size) * (price - held.Entry) * multiplier : 0;
            var p = positions.AddOrUpdate(o.Symbol, (size, price), (_, old) =>
            {
                long next = old.Size + size;
                // Adding to a position averages its entry; reducing keeps it; turning over starts at the fill price.
                double entry = next == 0 ? 0 : Math.Sign(next) != Math.Sign(old.Size) ? price : Math.Abs(next) > Math.Abs(old.Size) ? (old.Entry * old.Size + price * size) / next : old.Entry;
                return (next, entry);
            });
            PushOrder(o, null, o.Open ? null : "filled");
            Publish("futures.usertrades", o.Symbol, new JsonArray(fill.DeepClone()));
            Publish("futures.positions", o.Symbol, new JsonArray(Position(o.Symbol, p)));
            if (pnl != 0)
                SetFuturesAccount(futuresAccount.Total + pnl, futuresAccount.Available + pnl, "pnl");
            SetFuturesAccount(futuresAccount.Total - fee, futuresAccount.Available - fee, "fee");
        }

        fill["market"] = o.Market;
        lock (fills) fills.Add(fill);
    }

    /// <summary>A spot market order's fills: where the pair has a held book, a buy takes its asks from the best and a sell its
    /// bids, each level at its price up to the order's amount (the levels taken reduced, a rest the book can't fill cancelled
    /// as an ioc order's is); else the whole amount at the last trade. Pushed and booked as any fill.</summary>
    private void FillSpotMarket(OrderRow o, double lastPrice)
    {
        var taken = new List<(double Price, double Amount)>();
        if (spotBooks.TryGetValue(o.Symbol, out var book))
        {
            var levels = o.Side == "buy" ? book.Asks : book.Bids;
            lock (levels)
                for (double left = o.Amount; left > 0 && levels.Count > 0; left -= taken[^1].Amount)
                {
                    taken.Add((levels[0][0], Math.Min(left, levels[0][1])));
                    if ((levels[0][1] -= taken[^1].Amount) <= 0)
                        levels.RemoveAt(0);
                }
        }
        else
        {
            taken.Add((lastPrice, o.Amount));
        }

        foreach (var (price, amount) in taken)
            Fill(o.Id, amount, price);
        if (o.Open)
        {
            o.Open = false;
            PushOrder(o, "finish", "ioc");
        }
    }

    private void Book(string currency, double change)
    {
        var (available, locked) = spotAccounts.GetValueOrDefault(currency);
        SetSpotAccount(currency, available + change, locked);
    }

    /// <summary>The exchange cancels a resting order on its own (e.g. self-trade prevention, delisting).</summary>
    public void CancelByExchange(string orderId)
    {
        var o = orders[orderId];
        o.Open = false;
        PushOrder(o, "finish", "cancelled");
    }

    /// <summary>Sets the USDT-settled futures account; its new total and the change are pushed on futures.balances.</summary>
    public void SetFuturesAccount(double total, double available, string type = "dnw")
    {
        double change = total - futuresAccount.Total;
        futuresAccount = (total, available);
        Publish("futures.balances", "", new JsonArray(new JsonObject { ["balance"] = total, ["change"] = change, ["currency"] = "usdt", ["user"] = UserId, ["time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["type"] = type }));
    }

    /// <summary>Amends a resting order: spot PATCH with one of price/amount, futures PUT with price and the size signed as placed.</summary>
    private HttpResponseData Amend(string method, string path, string body)
    {
        string market = method == "PATCH" && path.StartsWith("/spot/orders/") ? "spot" : method == "PUT" && path.StartsWith("/futures/usdt/orders/") ? "futures" : null;
        if (market == null)
            return null;
        var b = JsonNode.Parse(body);
        if (!orders.TryGetValue(path[(path.LastIndexOf('/') + 1)..], out var o) || !o.Open || o.Market != market || (market == "spot" && (string)b["currency_pair"] != o.Symbol))
            return Fail(404, "ORDER_NOT_FOUND", "Order not found");
        double filled = o.Amount - o.Left, amount = market == "spot" ? b["amount"] is JsonNode a ? double.Parse((string)a, CultureInfo.InvariantCulture) : o.Amount : Math.Abs((long)b["size"]);
        if (market == "futures" && Math.Sign((long)b["size"]) != (o.Side == "sell" ? -1 : 1))
            return Fail(400, "INVALID_PARAM_VALUE", "Order side cannot be changed");
        if (amount <= filled)
            return Fail(400, "INVALID_PARAM_VALUE", "Amount not above the filled part");
        if (b["price"] is JsonNode price)
            o.Price = double.Parse((string)price, CultureInfo.InvariantCulture);
        (o.Amount, o.Left) = (amount, amount - filled);
        PushOrder(o, "update", null);
        return Ok(market == "spot" ? SpotOrder(o) : FuturesOrder(o, null));
    }

    private static JsonObject Position(string contract, (long Size, double Entry) p) => new()
    {
        ["user"] = long.Parse(UserId), ["contract"] = contract, ["size"] = p.Size, ["entry_price"] = Num(p.Entry), ["liq_price"] = Num(p.Size == 0 ? 0 : p.Entry * (p.Size > 0 ? 0.5 : 1.5)), ["mode"] = "single"
    };

    private HttpResponseData AccountRoute(string method, string path, IReadOnlyDictionary<string, string> q, string body)
    {
        if (method != "GET")
            return Amend(method, path, body);
        if (path == "/futures/usdt/positions")
            return Ok(new JsonArray(positions.Select(p => (JsonNode)Position(p.Key, p.Value)).ToArray()));
        long from = long.Parse(q.GetValueOrDefault("from", "0")) * 1000, to = long.Parse(q.GetValueOrDefault("to", (long.MaxValue / 1000).ToString())) * 1000 + 999;
        int limit = int.Parse(q.GetValueOrDefault("limit", "100"));
        // Finished orders: spot by their last change, futures by their creation (as the exchange pages them).
        if ((path == "/spot/orders" && q.GetValueOrDefault("status") == "finished") || path == "/futures/usdt/orders_timerange")
        {
            bool spot = path == "/spot/orders";
            return Ok(new JsonArray(orders.Values.Where(o => !o.Open && o.Market == (spot ? "spot" : "futures"))
                .Select(o => (Order: o, Ms: (spot ? o.Updated : o.Created).ToUnixTimeMilliseconds())).Where(o => o.Ms >= from && o.Ms <= to)
                .OrderByDescending(o => o.Ms).Take(limit).Select(o => (JsonNode)(spot ? SpotOrder(o.Order) : FuturesOrder(o.Order, o.Order.FinishAs))).ToArray()));
        }
        string market = path == "/spot/my_trades" ? "spot" : path == "/futures/usdt/my_trades_timerange" ? "futures" : null;
        if (market == null)
            return null;
        lock (fills)
            return Ok(new JsonArray(fills.Where(f => (string)f["market"] == market)
                .Select(f => (Fill: f, Ms: long.Parse(f["create_time_ms"].ToString()))).Where(f => f.Ms >= from && f.Ms <= to)
                .OrderByDescending(f => f.Ms).Take(limit).Select(f => { var row = f.Fill.DeepClone().AsObject(); row.Remove("market"); return (JsonNode)row; }).ToArray()));
    }
}
