// Stands in for: the LMAX broker's API server as the LMAX .NET API stand-in (stubs/LmaxApi) talks to it: sign-in
// (public/security/login, logout), the session's event queue read by long poll (secure/events), subscriptions,
// the instrument search in pages, account state, heartbeats, historic market data (gzip CSV files it writes from the
// prices it was given, announced on the event queue and read at /history/…) and trading (place, cancel, amend stops,
// close out). A market order fills at once at the current price, and so does a limit order its price crosses (mended: it
// rested); any other limit or stop order works until cancelled. Each
// fill is charged its instrument's commission on the balance (LmaxBroker.Exports.cs: the web site's exports), a fill that
// closes a position books the realised profit or loss (price move x quantity x contract size) there too (mended: only the
// commission was booked), and the account's state goes to its subscribers after each fill (mended: they got it only when they asked).
using System.Collections.Concurrent;
using System.Globalization;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;
using Com.Lmax.Api;
using Com.Lmax.Api.Account;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.OrderBook;
using Com.Lmax.Api.Position;

namespace LmaxServer;

public sealed partial class LmaxBroker : IDisposable
{
    private const int PageSize = 25;

    private static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web) { Converters = { new JsonStringEnumConverter() } };

    private readonly HttpListener listener = new();
    private readonly object sync = new();
    private readonly string username;
    private readonly string password;
    private readonly AccountDetails account;
    private readonly SortedDictionary<long, Instrument> instruments = new();
    private readonly Dictionary<long, (decimal Bid, decimal Ask)> prices = new();
    private readonly Dictionary<long, List<(long Time, decimal Bid, decimal Ask)>> ticks = new();
    private readonly Dictionary<string, Session> sessions = new();
    private readonly Dictionary<string, byte[]> files = new();
    private readonly Dictionary<string, Order> orders = new(); // key: instruction id
    private readonly Dictionary<long, decimal> positions = new();
    private readonly Dictionary<long, decimal> openCosts = new(); // quantity times fill price, summed
    private readonly List<Deal> fills = new();
    private readonly List<(DateTime Time, Order Order)> placed = new();
    private readonly List<Entry> ledger = new();
    private long nextOrderId = 1000;
    private long nextExecutionId = 1;

    /// <summary>A fill the broker made: the execution, its order, when (UTC) and the commission charged for it.</summary>
    public sealed record Deal(DateTime Time, Execution Execution, string Account, decimal Commission = 0m);

    private sealed class Session
    {
        public readonly BlockingCollection<JsonObject> Events = new();
        public readonly HashSet<long> OrderBooks = new();
        public bool Account;
    }

    public LmaxBroker(string username, string password, long accountId = 1001, string currency = "USD", decimal balance = 10000m)
    {
        this.username = username;
        this.password = password;
        account = new AccountDetails { AccountId = accountId, Username = username, Currency = currency };
        Balance = balance;

        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Url = $"http://127.0.0.1:{port}/";
        listener.Prefixes.Add(Url);
        listener.Start();
        Task.Run(Accept);
    }

    public string Url { get; }

    public decimal Balance { get; private set; }

    /// <summary>Instruction ids of the working (unfilled, uncancelled) orders.</summary>
    public string[] WorkingOrders
    {
        get { lock (sync) return orders.Values.Where(IsWorking).Select(o => o.InstructionId).ToArray(); }
    }

    /// <summary>The fills made from <paramref name="from"/> to <paramref name="to"/> (UTC, both ends in), oldest first.</summary>
    public Deal[] FillsBetween(DateTime from, DateTime to)
    {
        lock (sync) return fills.Where(f => f.Time >= from && f.Time <= to).ToArray();
    }

    public decimal PositionOf(long instrumentId)
    {
        lock (sync) return positions.TryGetValue(instrumentId, out var q) ? q : 0m;
    }

    public void AddInstrument(Instrument instrument)
    {
        lock (sync) instruments[instrument.Id] = instrument;
    }

    /// <summary>Sets the instrument's top of book at the time given (ms since 1970), keeps it for history and sends it to subscribers.</summary>
    public void SetPrice(long instrumentId, decimal bid, decimal ask, long timestamp)
    {
        lock (sync)
        {
            prices[instrumentId] = (bid, ask);
            if (!ticks.TryGetValue(instrumentId, out var list))
                ticks[instrumentId] = list = new();
            list.Add((timestamp, bid, ask));
            foreach (var session in sessions.Values.Where(s => s.OrderBooks.Contains(instrumentId)))
                session.Events.Add(Event("orderBook", BookEvent(instrumentId, timestamp)));
        }
    }

    public void Dispose()
    {
        try { listener.Stop(); } catch (ObjectDisposedException) { }
        listener.Close();
    }

    private async Task Accept()
    {
        while (listener.IsListening)
        {
            HttpListenerContext context;
            try { context = await listener.GetContextAsync(); }
            catch (Exception) { return; }
            _ = Task.Run(() => Serve(context));
        }
    }

    private void Serve(HttpListenerContext context)
    {
        var response = context.Response;
        try
        {
            string path = context.Request.Url.AbsolutePath.Trim('/');
            if (path.StartsWith("history/"))
            {
                byte[] data;
                lock (sync) files.TryGetValue(path, out data);
                if (data == null || SessionOf(context.Request) == null)
                {
                    Reply(response, 404, new JsonObject { ["message"] = "NOT_FOUND", ["description"] = "No such file." });
                    return;
                }
                response.ContentType = "application/octet-stream";
                response.OutputStream.Write(data);
                response.Close();
                return;
            }

            string text = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
            JsonNode body = string.IsNullOrEmpty(text) ? new JsonObject() : JsonNode.Parse(text);
            if (path == "public/security/login")
            {
                Login(response, body);
                return;
            }

            var session = SessionOf(context.Request);
            if (session == null)
            {
                Reply(response, 403, new JsonObject { ["message"] = "SESSION_INVALID", ["description"] = "No session." });
                return;
            }

            JsonNode reply = path switch
            {
                "public/security/logout" => Logout(context.Request),
                "secure/events" => Events(session),
                "secure/subscribe" => Subscribe(session, body),
                "secure/instrument/search" => Search(body),
                "secure/account/requestAccountState" => AccountState(session),
                "secure/read/heartbeat" => new JsonObject { ["token"] = (string)body["token"] },
                "secure/read/marketData/requestHistoricMarketData" => History(session, body, context.Request),
                "secure/trade/placeOrder" => PlaceOrder(session, body),
                "secure/trade/cancel" => Cancel(session, body),
                "secure/trade/amendOrderStops" => AmendStops(session, body),
                "secure/trade/closeOutInstruction" => CloseOut(session, body),
                _ => null,
            };
            if (reply == null)
                Reply(response, 404, new JsonObject { ["message"] = "NOT_FOUND", ["description"] = path });
            else
                Reply(response, 200, reply);
        }
        catch (Exception ex)
        {
            try { Reply(response, 500, new JsonObject { ["message"] = "ERROR", ["description"] = ex.Message }); } catch { }
        }
    }

    private static void Reply(HttpListenerResponse response, int status, JsonNode body)
    {
        response.StatusCode = status;
        response.ContentType = "application/json";
        byte[] bytes = Encoding.UTF8.GetBytes(body.ToJsonString());
        response.OutputStream.Write(bytes);
        response.Close();
    }

    private Session SessionOf(HttpListenerRequest request)
    {
        string id = request.Headers["X-Session"];
        lock (sync) return id != null && sessions.TryGetValue(id, out var s) ? s : null;
    }

    private static JsonObject Event(string type, object data) =>
        new() { ["type"] = type, ["data"] = data as JsonNode ?? JsonSerializer.SerializeToNode(data, data.GetType(), Json) };

    private void Login(HttpListenerResponse response, JsonNode body)
    {
        if ((string)body["username"] != username || (string)body["password"] != password)
        {
            Reply(response, 401, new JsonObject { ["message"] = "INVALID_CREDENTIALS", ["description"] = "Credentials supplied are not valid." });
            return;
        }
        string id = Guid.NewGuid().ToString("N");
        lock (sync) sessions[id] = new Session();
        Reply(response, 200, new JsonObject { ["sessionId"] = id, ["accountDetails"] = JsonSerializer.SerializeToNode(account, Json) });
    }

    private JsonNode Logout(HttpListenerRequest request)
    {
        lock (sync) sessions.Remove(request.Headers["X-Session"]);
        return new JsonObject();
    }

    private static JsonNode Events(Session session)
    {
        var list = new JsonArray();
        if (session.Events.TryTake(out var first, 300))
        {
            list.Add(first);
            while (session.Events.TryTake(out var next))
                list.Add(next);
        }
        return list;
    }

    private JsonNode Subscribe(Session session, JsonNode body)
    {
        long instrumentId = (long)body["instrumentId"];
        lock (sync)
        {
            switch ((string)body["kind"])
            {
                case "orderBook":
                    if (!instruments.ContainsKey(instrumentId))
                        throw new InvalidOperationException("Unknown instrument " + instrumentId);
                    session.OrderBooks.Add(instrumentId);
                    if (prices.ContainsKey(instrumentId))
                        session.Events.Add(Event("orderBook", BookEvent(instrumentId, ticks[instrumentId][^1].Time)));
                    break;
                case "orderBookStatus":
                    session.Events.Add(Event("orderBookStatus", new OrderBookStatusEvent { InstrumentId = instrumentId, Status = OrderBookStatus.Opened }));
                    break;
                case "account":
                    session.Account = true;
                    break;
            }
        }
        return new JsonObject();
    }

    private OrderBookEvent BookEvent(long instrumentId, long timestamp)
    {
        var (bid, ask) = prices[instrumentId];
        return new OrderBookEvent(instrumentId, true, true, bid, ask,
            new List<PricePoint> { new(1m, bid) }, new List<PricePoint> { new(1m, ask) },
            false, 0m, 0, false, 0m, false, 0m, false, 0m, timestamp);
    }

    private JsonNode Search(JsonNode body)
    {
        string query = (string)body["query"] ?? "";
        long offset = (long)body["offsetInstrumentId"];
        lock (sync)
        {
            var matching = instruments.Values.Where(i => i.Id > offset && (query.Length == 0 || i.Name.Contains(query, StringComparison.OrdinalIgnoreCase))).ToList();
            var page = matching.Take(PageSize).ToList();
            return new JsonObject
            {
                ["instruments"] = JsonSerializer.SerializeToNode(page, Json),
                ["hasMoreResults"] = matching.Count > page.Count,
            };
        }
    }

    private JsonNode AccountState(Session session)
    {
        lock (sync) session.Events.Add(Event("accountState", AccountStateEvent()));
        return new JsonObject();
    }

    private AccountStateEvent AccountStateEvent()
    {
        decimal upnl = positions.Sum(p => prices.TryGetValue(p.Key, out var px) ? p.Value * (px.Bid + px.Ask) / 2 - openCosts.GetValueOrDefault(p.Key) : 0m);
        return new AccountStateEvent
        {
            AccountId = account.AccountId, Balance = Balance, AvailableFunds = Balance, AvailableToWithdraw = Balance,
            UnrealisedProfitAndLoss = upnl, Margin = 0m,
        };
    }

    private JsonNode History(Session session, JsonNode body, HttpListenerRequest request)
    {
        long instrumentId = (long)body["instrumentId"];
        DateTime from = (DateTime)body["from"];
        DateTime to = (DateTime)body["to"];
        long fromMs = new DateTimeOffset(DateTime.SpecifyKind(from, DateTimeKind.Utc)).ToUnixTimeMilliseconds();
        long toMs = new DateTimeOffset(DateTime.SpecifyKind(to, DateTimeKind.Utc)).ToUnixTimeMilliseconds();
        var csv = new StringBuilder();
        lock (sync)
        {
            var list = (ticks.TryGetValue(instrumentId, out var l) ? l : new()).Where(t => t.Time >= fromMs && t.Time <= toMs).ToList();
            if ((string)body["kind"] == "topOfBook")
            {
                csv.Append("TIMESTAMP,BID_PRICE_1,BID_QTY_1,ASK_PRICE_1,ASK_QTY_1\n");
                foreach (var t in list)
                    csv.Append(FormattableString.Invariant($"{t.Time},{t.Bid},1,{t.Ask},1\n"));
            }
            else
            {
                bool offer = body["options"]?.AsArray().Any(o => (string)o == "OFFER") == true;
                long step = (string)body["resolution"] == "DAY" ? 86_400_000L : 60_000L;
                csv.Append("TIMESTAMP,OPEN,HIGH,LOW,CLOSE,UP_VOLUME,DOWN_VOLUME,UNCHANGED_VOLUME,UP_TICKS,DOWN_TICKS,UNCHANGED_TICKS\n");
                foreach (var bar in list.GroupBy(t => t.Time / step * step).OrderBy(g => g.Key))
                {
                    var px = bar.Select(t => offer ? t.Ask : t.Bid).ToList();
                    csv.Append(FormattableString.Invariant($"{bar.Key},{px[0]},{px.Max()},{px.Min()},{px[^1]},0,0,0,0,0,{px.Count}\n"));
                }
            }
        }

        using var buffer = new MemoryStream();
        using (var gzip = new GZipStream(buffer, CompressionLevel.Fastest, true))
            gzip.Write(Encoding.UTF8.GetBytes(csv.ToString()));
        string name = $"history/{Guid.NewGuid():N}.csv.gz";
        lock (sync)
        {
            files[name] = buffer.ToArray();
            session.Events.Add(Event("historicMarketData", new JsonObject
            {
                ["instructionId"] = body["instructionId"].ToString(),
                ["urls"] = new JsonArray(Url + name),
            }));
        }
        return new JsonObject();
    }

    private static bool IsWorking(Order o) => o.FilledQuantity + o.CancelledQuantity != o.Quantity;

    private void Reject(Session session, string instructionId, long instrumentId, string reason) =>
        session.Events.Add(Event("instructionRejected", new Com.Lmax.Api.Reject.InstructionRejectedEvent
        {
            InstructionId = instructionId, AccountId = account.AccountId, InstrumentId = instrumentId, Reason = reason,
        }));

    private JsonNode PlaceOrder(Session session, JsonNode body)
    {
        string instructionId = (string)body["instructionId"];
        long instrumentId = (long)body["instrumentId"];
        decimal quantity = (decimal)body["quantity"];
        lock (sync)
        {
            if (!instruments.ContainsKey(instrumentId))
                Reject(session, instructionId, instrumentId, "INSTRUMENT_NOT_FOUND");
            else if (quantity == 0)
                Reject(session, instructionId, instrumentId, "INVALID_QUANTITY");
            else
            {
                string kind = (string)body["kind"];
                var order = new Order
                {
                    InstructionId = instructionId, OrderId = (nextOrderId++).ToString(CultureInfo.InvariantCulture),
                    InstrumentId = instrumentId, AccountId = account.AccountId, Quantity = quantity,
                    OrderType = kind == "limit" ? OrderType.LIMIT_ORDER : kind == "stop" ? OrderType.STOP_ORDER : OrderType.MARKET_ORDER,
                    TimeInForce = Enum.Parse<TimeInForce>((string)body["timeInForce"]),
                    LimitPrice = kind == "limit" ? (decimal?)body["price"] : null,
                    StopPrice = kind == "stop" ? (decimal?)body["price"] : null,
                    StopLossOffset = (decimal?)body["stopLossPriceOffset"],
                    StopProfitOffset = (decimal?)body["stopProfitPriceOffset"],
                };
                orders[instructionId] = order;
                placed.Add((DateTime.UtcNow, order));
                if (order.OrderType == OrderType.MARKET_ORDER)
                {
                    if (!prices.TryGetValue(instrumentId, out var px))
                    {
                        orders.Remove(instructionId);
                        placed.RemoveAt(placed.Count - 1);
                        Reject(session, instructionId, instrumentId, "NO_LIQUIDITY");
                        return new JsonObject { ["instructionId"] = instructionId };
                    }
                    Fill(session, order, quantity > 0 ? px.Ask : px.Bid);
                }
                else if (order.OrderType == OrderType.LIMIT_ORDER && prices.TryGetValue(instrumentId, out var top) && (quantity > 0 ? order.LimitPrice >= top.Ask : order.LimitPrice <= top.Bid))
                    Fill(session, order, quantity > 0 ? top.Ask : top.Bid);
                else
                    session.Events.Add(Event("order", order));
            }
        }
        return new JsonObject { ["instructionId"] = instructionId };
    }

    private void Fill(Session session, Order order, decimal price)
    {
        order.FilledQuantity = order.Quantity;
        session.Events.Add(Event("order", order));
        var execution = new Execution { ExecutionId = nextExecutionId++, Price = price, Quantity = order.Quantity, Order = order };
        var deal = new Deal(DateTime.UtcNow, execution, username, CommissionOf(instruments[order.InstrumentId], order.Quantity, price));
        fills.Add(deal);
        decimal open = PositionOfUnlocked(order.InstrumentId), closed = open * order.Quantity < 0 ? Math.Sign(open) * Math.Min(Math.Abs(open), Math.Abs(order.Quantity)) : 0m;
        decimal average = closed == 0 ? 0m : openCosts[order.InstrumentId] / open;
        Charge(deal, closed * (price - average) * instruments[order.InstrumentId].Contract.ContractSize);
        session.Events.Add(Event("execution", execution));
        positions[order.InstrumentId] = open + order.Quantity;
        openCosts[order.InstrumentId] = positions[order.InstrumentId] == 0 ? 0m : openCosts.GetValueOrDefault(order.InstrumentId) - closed * average + (order.Quantity + closed) * price;
        session.Events.Add(Event("position", new PositionEvent
        {
            AccountId = account.AccountId, InstrumentId = order.InstrumentId, OpenQuantity = positions[order.InstrumentId],
            OpenCost = openCosts[order.InstrumentId], CumulativeCost = openCosts[order.InstrumentId],
        }));
        foreach (var subscriber in sessions.Values.Where(s => s.Account))
            subscriber.Events.Add(Event("accountState", AccountStateEvent()));
    }

    private decimal PositionOfUnlocked(long instrumentId) => positions.TryGetValue(instrumentId, out var q) ? q : 0m;

    private JsonNode Cancel(Session session, JsonNode body)
    {
        string instructionId = (string)body["instructionId"];
        string original = (string)body["originalInstructionId"];
        lock (sync)
        {
            if (original == null || !orders.TryGetValue(original, out var order) || !IsWorking(order))
                Reject(session, instructionId, (long)body["instrumentId"], "ORDER_NOT_FOUND");
            else
            {
                order.CancelledQuantity = order.Quantity - order.FilledQuantity;
                session.Events.Add(Event("order", order));
            }
        }
        return new JsonObject { ["instructionId"] = instructionId };
    }

    private JsonNode AmendStops(Session session, JsonNode body)
    {
        string instructionId = (string)body["instructionId"];
        string original = (string)body["originalInstructionId"];
        lock (sync)
        {
            if (original == null || !orders.TryGetValue(original, out var order))
                Reject(session, instructionId, (long)body["instrumentId"], "ORDER_NOT_FOUND");
            else
            {
                order.StopLossOffset = (decimal?)body["stopLossOffset"];
                order.StopProfitOffset = (decimal?)body["stopProfitOffset"];
                session.Events.Add(Event("order", order));
            }
        }
        return new JsonObject { ["instructionId"] = instructionId };
    }

    private JsonNode CloseOut(Session session, JsonNode body)
    {
        string instructionId = (string)body["instructionId"];
        long instrumentId = (long)body["instrumentId"];
        decimal quantity = (decimal)body["quantity"];
        lock (sync)
        {
            decimal open = PositionOfUnlocked(instrumentId);
            if (open == 0 || Math.Sign(quantity) == Math.Sign(open) || Math.Abs(quantity) > Math.Abs(open) || !prices.TryGetValue(instrumentId, out var px))
                Reject(session, instructionId, instrumentId, "POSITION_NOT_FOUND");
            else
            {
                var order = new Order
                {
                    InstructionId = instructionId, OriginalInstructionId = (string)body["originalInstructionId"],
                    OrderId = (nextOrderId++).ToString(CultureInfo.InvariantCulture), InstrumentId = instrumentId,
                    AccountId = account.AccountId, Quantity = quantity, OrderType = OrderType.CLOSE_OUT_ORDER,
                    TimeInForce = TimeInForce.ImmediateOrCancel,
                };
                orders[instructionId] = order;
                placed.Add((DateTime.UtcNow, order));
                Fill(session, order, quantity > 0 ? px.Ask : px.Bid);
            }
        }
        return new JsonObject { ["instructionId"] = instructionId };
    }
}
