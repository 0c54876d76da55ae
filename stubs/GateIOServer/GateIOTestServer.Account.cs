// Stands in for the Gate.io exchange's account side: the signed private v4 WebSocket channels (spot.orders,
// spot.usertrades, futures.orders, futures.usertrades, futures.positions; auth {method, KEY, SIGN} with
// SIGN = hex(HMAC-SHA512(secret, SignPrefix + channel + SignMiddle + time)), method AuthMethod, the three texts set by
// the caller as the vendor's own hidden strings give them; futures ones scoped to the user id),
// the exchange's own fills and cancels of resting orders pushed on them, USDT-settled positions kept from the fills,
// and the REST routes of positions and the account's fills (spot /spot/my_trades, futures
// /futures/usdt/my_trades_timerange, from/to in seconds, newest first, limit a page).
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace GateIOServer;

public sealed partial class GateIOTestServer
{
    public const string UserId = "10001";

    private static readonly HashSet<string> PrivateChannels = new() { "spot.orders", "spot.usertrades", "futures.orders", "futures.usertrades", "futures.positions" };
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
            : channel.StartsWith("futures.") && (payload.Count < 2 || payload[0] != UserId) ? "Invalid user id"
            : payload.Count == 0 ? "Empty payload" : null;
        if (error != null)
        {
            Interlocked.Increment(ref RejectedSubscriptions);
            session.Send(new JsonObject { ["time"] = time, ["channel"] = channel, ["event"] = "subscribe", ["error"] = new JsonObject { ["code"] = 2, ["message"] = error } }.ToJsonString());
            return;
        }

        foreach (var p in channel.StartsWith("futures.") ? payload.Skip(1) : payload)
            keys[channel + "|" + p] = 0;
        session.Send(new JsonObject { ["time"] = time, ["channel"] = channel, ["event"] = "subscribe", ["result"] = new JsonObject { ["status"] = "success" } }.ToJsonString());
    }

    private JsonObject FuturesOrder(OrderRow o, string finishAs)
    {
        long sign = o.Side == "sell" ? -1 : 1;
        return new JsonObject
        {
            ["id"] = long.Parse(o.Id), ["contract"] = o.Symbol, ["size"] = sign * (long)o.Amount, ["left"] = sign * (long)o.Left, ["price"] = Num(o.Price), ["tif"] = "gtc",
            ["status"] = o.Open ? "open" : "finished", ["finish_as"] = finishAs, ["create_time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        };
    }

    /// <summary>An order's change on its private channel: event put/update/finish (spot), status open/finished (futures).</summary>
    private void PushOrder(OrderRow o, string @event, string finishAs)
    {
        if (o.Market == "spot")
        {
            var row = SpotOrder(o);
            row["event"] = @event;
            row["finish_as"] = finishAs;
            row["update_time_ms"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            Publish("spot.orders", o.Symbol, new JsonArray(row));
        }
        else
        {
            Publish("futures.orders", o.Symbol, new JsonArray(FuturesOrder(o, finishAs)));
        }
    }

    /// <summary>The exchange matches a resting order for an amount at a price: the fill, the order's change and, for a contract, its position.</summary>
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
        }
        else
        {
            long size = (o.Side == "sell" ? -1 : 1) * (long)amount;
            fill = new JsonObject { ["id"] = long.Parse(id), ["create_time_ms"] = ms, ["contract"] = o.Symbol, ["order_id"] = o.Id, ["size"] = size, ["price"] = Num(price), ["role"] = "maker", ["fee"] = Num(Math.Abs(size) * price * 0.0001) };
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
        }

        fill["market"] = o.Market;
        lock (fills) fills.Add(fill);
    }

    /// <summary>The exchange cancels a resting order on its own (e.g. self-trade prevention, delisting).</summary>
    public void CancelByExchange(string orderId)
    {
        var o = orders[orderId];
        o.Open = false;
        PushOrder(o, "finish", "cancelled");
    }

    private static JsonObject Position(string contract, (long Size, double Entry) p) => new()
    {
        ["user"] = long.Parse(UserId), ["contract"] = contract, ["size"] = p.Size, ["entry_price"] = Num(p.Entry), ["liq_price"] = Num(p.Size == 0 ? 0 : p.Entry * (p.Size > 0 ? 0.5 : 1.5)), ["mode"] = "single"
    };

    private HttpResponseData AccountRoute(string method, string path, IReadOnlyDictionary<string, string> q)
    {
        if (method != "GET")
            return null;
        if (path == "/futures/usdt/positions")
            return Ok(new JsonArray(positions.Select(p => (JsonNode)Position(p.Key, p.Value)).ToArray()));
        string market = path == "/spot/my_trades" ? "spot" : path == "/futures/usdt/my_trades_timerange" ? "futures" : null;
        if (market == null)
            return null;
        long from = long.Parse(q.GetValueOrDefault("from", "0")) * 1000, to = long.Parse(q.GetValueOrDefault("to", (long.MaxValue / 1000).ToString())) * 1000 + 999;
        int limit = int.Parse(q.GetValueOrDefault("limit", "100"));
        lock (fills)
            return Ok(new JsonArray(fills.Where(f => (string)f["market"] == market)
                .Select(f => (Fill: f, Ms: long.Parse(f["create_time_ms"].ToString()))).Where(f => f.Ms >= from && f.Ms <= to)
                .OrderByDescending(f => f.Ms).Take(limit).Select(f => { var row = f.Fill.DeepClone().AsObject(); row.Remove("market"); return (JsonNode)row; }).ToArray()));
    }
}
