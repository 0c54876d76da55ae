// Stands in for: the private (account and trading) JSON-RPC methods of the Deribit exchange, for 025's trading vendor
// (DeribitTradingVendor over the signed client DeribitApiClient). As in DeribitServer.cs, the method names and parameter keys the
// client takes from its hidden table are the markers it sends ("{냎낣.냎냽}"...); the requests it names in plain text
// (constants.cs) are served under those names. The server keeps an account per currency, orders, positions and user
// trades: buy/sell (limit, market, stop-limit, stop-market; post-only and reduce-only), edit, cancel, cancel all by
// instrument, close position, open orders, positions, account summary, user trades, deposits and withdrawals, the
// transaction log (private/get_transaction_log by type, continued by entry id), book summary. Inverse contracts: amounts are in USD, margin and P/L in the coin. Market orders fill at the mark price
// (SetMarkPrice), or at the ask (a buy) or bid (a sell) of the instrument's quote published since (mended: they took the mark
// over the published quote), as do limits crossing it when placed; resting limits fill when the mark crosses them; stops trigger when it reaches them. After each change
// a session that subscribed its private channels (with its access token) gets the user.changes and user.portfolio
// pushes (channel names of constants.cs; the client's own channel names are markers).
using Newtonsoft.Json.Linq;
using ExchangeServers;

namespace DeribitServer;

public sealed partial class DeribitExchange
{
    private const string AccountSummary = "{냎낣.냎낒낿}", OpenOrders = "{냎낣.냎낒낒}", Positions = "{냎낣.냎낒낭}", Buy = "{냎낣.냎냽}",
        Sell = "{냎낣.냎낝}", Edit = "{냎낣.냎낹}", Cancel = "{냎낣.냎낥}", CancelAll = "{냎낣.냎낼}", ClosePosition = "{냎낣.냎냥}",
        PrivateSubscribe = "{냎낣.냎냹}", PrivateUnsubscribe = "{냎낣.냎넉}", UserTrades = "private/get_user_trades_by_instrument_and_time",
        BookSummary = "/public/get_book_summary_by_instrument", Deposits = "{냎낣.냎낒낰}", Withdrawals = "{냎낣.냎낒낣}",
        TransactionLog = "private/get_transaction_log";
    private const string PCurrency = "{냎낣.냎넁}", PInstrument = "{냎낣.냎냪}", PAmount = "{냎낣.냎낒납}", PType = "{냎낣.냎냋}",
        PLabel = "{냎낣.냎낒낷}", PTif = "{냎낣.냎낒냂}", PPostOnly = "{냎낣.냎낒낤}", PReduceOnly = "{냎낣.냎낒냭}", PTrigger = "{냎낣.냎낒너}",
        PPrice = "{냎낣.냎낒난}", PTriggerPrice = "{냎낣.냎낒냣}", POrderId = "{냎낣.냎낒넎}", PChannels = "{냎낣.냎냜}", PToken = "{냎낣.냎낒냀}",
        PStart = "{냎낣.냎냟}", PEnd = "{냎낣.냎넑}", PCount = "{냎낣.냎났}", POffset = "{냎낣.냎낒냬}", PSorting = "{냎낣.냎낲}";
    private const decimal TakerFee = 0.0005m, MarginRate = 0.01m;

    public const long UserId = 7001;
    public const string UserName = "deribit-user";

    private sealed class Order
    {
        public string Id, Instrument, Currency, Kind, Direction, Type, Tif, Label, State, Trigger;
        public decimal Amount, Filled, StopPrice;
        public decimal? Price;
        public bool PostOnly, ReduceOnly;
        public long Updated;
        public bool IsLive => State is "open" or "untriggered";
        public decimal Remaining => Amount - Filled;
    }

    private sealed class Position
    {
        public string Instrument, Currency, Kind;
        public decimal Size, AveragePrice;
    }

    private readonly object tradingLock = new();
    private readonly Dictionary<string, decimal> balances = new();
    private readonly Dictionary<string, Order> orders = new();
    private readonly Dictionary<string, Position> positions = new();
    private readonly Dictionary<string, decimal> marks = new();
    private readonly Dictionary<string, JObject> quotes = new();
    private readonly List<JObject> userTrades = new();
    private readonly List<(string Method, string Currency, JObject Item)> transfers = new();
    private readonly List<JObject> transactionLog = new();
    private int nextOrder, nextTrade;

    public void SetBalance(string currency, decimal balance)
    {
        lock (tradingLock) balances[currency] = balance;
    }

    public decimal Balance(string currency)
    {
        lock (tradingLock) return balances.GetValueOrDefault(currency);
    }

    public string[] LiveOrderIds
    {
        get { lock (tradingLock) return orders.Values.Where(o => o.IsLive).Select(o => o.Id).ToArray(); }
    }

    public decimal PositionSize(string instrument)
    {
        lock (tradingLock) return positions.TryGetValue(instrument, out var p) ? p.Size : 0;
    }

    /// <summary>A deposit or withdrawal record (deposit: true for private/get_deposits).</summary>
    public void AddTransfer(bool deposit, string currency, decimal amount, DateTime time, string state, string transactionId) =>
        transfers.Add((deposit ? Deposits : Withdrawals, currency, new JObject
        {
            ["currency"] = currency, ["amount"] = amount, ["state"] = state, ["transaction_id"] = transactionId, ["fee"] = deposit ? 0 : 0.0001m,
            ["address"] = "addr-" + transactionId, ["created_timestamp"] = Ms(time), ["received_timestamp"] = Ms(time), ["updated_timestamp"] = Ms(time),
            ["confirmed_timestamp"] = Ms(time), ["id"] = transfers.Count + 1, ["priority"] = "high"
        }));

    /// <summary>A transaction-log entry of a type ("settlement" with its funding payment interest_pl, "trade"...).</summary>
    public void AddLogEntry(string type, string currency, string instrument, DateTime time, decimal interestPl, decimal position, decimal balance)
    {
        lock (tradingLock)
            transactionLog.Add(new JObject
            {
                ["id"] = transactionLog.Count + 1, ["type"] = type, ["currency"] = currency, ["instrument_name"] = instrument,
                ["timestamp"] = Ms(time), ["interest_pl"] = interestPl, ["position"] = position, ["balance"] = balance
            });
    }

    /// <summary>Sets an instrument's mark price: stops it reaches trigger, resting limits it crosses fill.</summary>
    public void SetMarkPrice(string instrument, decimal price)
    {
        lock (tradingLock)
        {
            marks[instrument] = price;
            quotes.Remove(instrument);
            foreach (var order in orders.Values.Where(o => o.Instrument == instrument && o.IsLive).ToList())
            {
                if (order.State == "untriggered")
                {
                    if (order.Direction == "buy" ? price >= order.StopPrice : price <= order.StopPrice)
                        TriggerStop(order);
                }
                else if (order.Type == "limit" && Crosses(order, price))
                {
                    var trade = Fill(order, order.Price.Value, order.Remaining, "M");
                    PushChanges(order, new[] { trade });
                }
            }
        }
    }

    /// <summary>Serves the private and trading methods; false leaves the request to the public handler.</summary>
    private bool OnTradingMessage(WebSocketSession session, long id, string method, JObject p)
    {
        switch (method)
        {
            case AccountSummary: case OpenOrders: case Positions: case Buy: case Sell: case Edit: case Cancel: case CancelAll:
            case ClosePosition: case PrivateSubscribe: case PrivateUnsubscribe: case UserTrades: case Deposits: case Withdrawals: case TransactionLog:
                break;
            case BookSummary:
                lock (tradingLock)
                {
                    var name = p.Value<string>(PInstrument);
                    Reply(session, id, marks.TryGetValue(name ?? string.Empty, out var mark)
                        ? new JArray(new JObject { ["instrument_name"] = name, ["mark_price"] = mark })
                        : new JArray());
                }
                return true;
            default:
                return false;
        }

        if (!session.State.ContainsKey("auth"))
        {
            Reply(session, id, error: new JObject { ["code"] = 13009, ["message"] = "unauthorized" });
            return true;
        }

        lock (tradingLock)
        {
            (JToken Result, JObject Error) outcome = method switch
            {
                AccountSummary => (Summary(p.Value<string>(PCurrency), p.Value<bool?>("{냎낣.냎낒냯}") == true), null),
                OpenOrders => (new JArray(orders.Values.Where(o => o.IsLive && o.Currency == p.Value<string>(PCurrency)).Select(ToJson)), null),
                Positions => (new JArray(positions.Values.Where(x => x.Currency == p.Value<string>(PCurrency)).Select(ToJson)), null),
                Buy or Sell => Place(method == Buy ? "buy" : "sell", p),
                Edit => EditOrder(p),
                Cancel => CancelOrder(p.Value<string>(POrderId)),
                CancelAll => CancelAllOf(p.Value<string>(PInstrument)),
                ClosePosition => Close(p),
                UserTrades => (TradesOfUser(p), null),
                Deposits or Withdrawals => (Transfers(method, p), null),
                TransactionLog => (LogPage(p), null),
                _ => PrivateSubscription(session, method == PrivateSubscribe, p)
            };
            Reply(session, id, outcome.Result, outcome.Error);
        }

        return true;
    }

    private (JToken, JObject) PrivateSubscription(WebSocketSession session, bool subscribe, JObject p)
    {
        if (!session.State.TryGetValue("token", out var token) || (string)token != p.Value<string>(PToken))
            return (null, Err(13009, "unauthorized"));
        if (subscribe) session.State["private"] = true;
        else session.State.TryRemove("private", out _);
        return (p[PChannels] ?? new JArray(), null);
    }

    private (JToken, JObject) Place(string direction, JObject p)
    {
        var name = p.Value<string>(PInstrument);
        var instrument = instruments.FirstOrDefault(i => i.Instrument.Value<string>("instrument_name") == name);
        if (instrument.Instrument == null)
            return (null, Err(-32602, "Invalid params: instrument_name " + name));
        var amount = p.Value<decimal>(PAmount);
        var contract = instrument.Instrument.Value<decimal>("contract_size");
        if (amount <= 0 || contract > 0 && amount % contract != 0)
            return (null, Err(10002, "must be a multiple of contract size " + contract));
        var order = new Order
        {
            Id = $"O{++nextOrder}", Instrument = name, Currency = instrument.Currency, Kind = instrument.Instrument.Value<string>("kind"),
            Direction = direction, Type = p.Value<string>(PType) ?? "limit", Tif = p.Value<string>(PTif) ?? "good_til_cancelled",
            Label = p.Value<string>(PLabel) ?? string.Empty, Amount = amount, Price = p.Value<decimal?>(PPrice),
            StopPrice = p.Value<decimal?>(PTriggerPrice) ?? 0, PostOnly = p.Value<bool?>(PPostOnly) == true,
            ReduceOnly = p.Value<bool?>(PReduceOnly) == true, Trigger = p.Value<string>(PTrigger)
        };
        if (order.Type is "limit" or "stop_limit" && order.Price is not > 0)
            return (null, Err(-32602, "Invalid params: price required"));
        if (order.Type is "stop_limit" or "stop_market" && order.StopPrice <= 0)
            return (null, Err(-32602, "Invalid params: trigger_price required"));
        if (order.Type == "market")
            order.Price = null;
        if (order.ReduceOnly && !Reduces(order))
            return (null, Err(11098, "reduce_only: the order would not reduce a position"));
        marks.TryGetValue(name, out var mark);
        mark = Touch(order, mark);
        if (order.Type == "market" && mark <= 0)
            return (null, Err(10040, "no mark price for " + name));
        if (order.PostOnly && order.Type == "limit" && mark > 0 && Crosses(order, mark))
            return (null, Err(11054, "post_only_reject"));

        orders[order.Id] = order;
        return (Execute(order, mark), null);
    }

    /// <summary>Puts a new (or triggered) order to work: a stop waits, a market or crossing limit fills, IOC/FOK leftovers end.</summary>
    private JObject Execute(Order order, decimal mark)
    {
        var trades = new List<JObject>();
        order.Updated = Ms(DateTime.UtcNow);
        if (order.Type is "stop_limit" or "stop_market")
            order.State = "untriggered";
        else if (order.Type == "market")
            trades.Add(Fill(order, mark, order.Remaining, "T"));
        else if (mark > 0 && Crosses(order, mark))
            trades.Add(Fill(order, mark, order.Remaining, "T"));
        else
            order.State = order.Tif == "good_til_cancelled" ? "open" : "cancelled";
        PushChanges(order, trades);
        return new JObject { ["order"] = ToJson(order), ["trades"] = new JArray(trades) };
    }

    private void TriggerStop(Order stop)
    {
        stop.State = "triggered";
        stop.Updated = Ms(DateTime.UtcNow);
        PushChanges(stop, Array.Empty<JObject>());
        var order = new Order
        {
            Id = stop.Id + "-T", Instrument = stop.Instrument, Currency = stop.Currency, Kind = stop.Kind, Direction = stop.Direction,
            Type = stop.Type == "stop_market" ? "market" : "limit", Tif = stop.Tif, Label = stop.Label, Amount = stop.Amount,
            Price = stop.Type == "stop_market" ? null : stop.Price, ReduceOnly = stop.ReduceOnly
        };
        orders[order.Id] = order;
        Execute(order, marks[stop.Instrument]);
    }

    private (JToken, JObject) EditOrder(JObject p)
    {
        if (!orders.TryGetValue(p.Value<string>(POrderId) ?? string.Empty, out var order) || !order.IsLive)
            return (null, Err(11044, "not_open_order"));
        var amount = p.Value<decimal>(PAmount);
        if (amount < order.Filled)
            return (null, Err(-32602, "Invalid params: amount below the filled amount"));
        order.Amount = amount;
        order.Price = p.Value<decimal?>(PPrice) ?? order.Price;
        order.StopPrice = p.Value<decimal?>(PTriggerPrice) ?? order.StopPrice;
        order.PostOnly = p.Value<bool?>(PPostOnly) == true;
        order.ReduceOnly = p.Value<bool?>(PReduceOnly) == true;
        order.Updated = Ms(DateTime.UtcNow);
        var trades = new List<JObject>();
        if (order.State == "open" && Touch(order, marks.GetValueOrDefault(order.Instrument)) is var touch and > 0 && Crosses(order, touch))
            trades.Add(Fill(order, touch, order.Remaining, "T"));
        PushChanges(order, trades);
        return (new JObject { ["order"] = ToJson(order), ["trades"] = new JArray(trades) }, null);
    }

    private (JToken, JObject) CancelOrder(string orderId)
    {
        if (orderId == null || !orders.TryGetValue(orderId, out var order) || !order.IsLive)
            return (null, Err(11044, "not_open_order"));
        order.State = "cancelled";
        order.Updated = Ms(DateTime.UtcNow);
        PushChanges(order, Array.Empty<JObject>());
        return (ToJson(order), null);
    }

    private (JToken, JObject) CancelAllOf(string instrument)
    {
        var live = orders.Values.Where(o => o.Instrument == instrument && o.IsLive).ToList();
        foreach (var order in live)
            CancelOrder(order.Id);
        return (live.Count, null);
    }

    private (JToken, JObject) Close(JObject p)
    {
        var name = p.Value<string>(PInstrument);
        if (!positions.TryGetValue(name ?? string.Empty, out var position) || position.Size == 0)
            return (null, Err(11094, "no position to close"));
        var parameters = new JObject
        {
            [PInstrument] = name, [PAmount] = Math.Abs(position.Size), [PType] = p.Value<string>(PType) ?? "market",
            [PReduceOnly] = true, [PTif] = "good_til_cancelled"
        };
        if (p[PPrice] != null)
            parameters[PPrice] = p[PPrice];
        return Place(position.Size > 0 ? "sell" : "buy", parameters);
    }

    /// <summary>The price an order meets: the side of the instrument's published quote it takes, else the mark.</summary>
    private decimal Touch(Order order, decimal mark) =>
        quotes.TryGetValue(order.Instrument, out var quote) ? quote.Value<decimal>(order.Direction == "buy" ? "best_ask_price" : "best_bid_price") : mark;

    private static bool Crosses(Order order, decimal mark) =>
        order.Price is { } price && (order.Direction == "buy" ? price >= mark : price <= mark);

    private bool Reduces(Order order) =>
        positions.TryGetValue(order.Instrument, out var position) && position.Size != 0
        && (position.Size > 0) == (order.Direction == "sell") && order.Amount <= Math.Abs(position.Size);

    /// <summary>Fills an amount at a price: fee, the position (inverse average and realised P/L in the coin) and a trade.</summary>
    private JObject Fill(Order order, decimal price, decimal amount, string liquidity)
    {
        var fee = liquidity == "T" ? Math.Round(amount / price * TakerFee, 8) : 0;
        balances[order.Currency] = balances.GetValueOrDefault(order.Currency) - fee;
        if (!positions.TryGetValue(order.Instrument, out var position))
            positions[order.Instrument] = position = new Position { Instrument = order.Instrument, Currency = order.Currency, Kind = order.Kind };
        var signed = order.Direction == "buy" ? amount : -amount;
        if (position.Size == 0 || Math.Sign(position.Size) == Math.Sign(signed))
        {
            var size = Math.Abs(position.Size) + amount;
            position.AveragePrice = size / ((position.Size == 0 ? 0 : Math.Abs(position.Size) / position.AveragePrice) + amount / price);
        }
        else
        {
            var closed = Math.Min(amount, Math.Abs(position.Size));
            balances[order.Currency] += Math.Round(closed * (1 / position.AveragePrice - 1 / price) * Math.Sign(position.Size), 8);
            if (Math.Abs(signed) > Math.Abs(position.Size))
                position.AveragePrice = price;
        }
        position.Size += signed;
        if (position.Size == 0)
            position.AveragePrice = 0;

        order.Filled += amount;
        order.State = order.Filled >= order.Amount ? "filled" : order.Tif == "good_til_cancelled" ? "open" : "cancelled";
        order.Updated = Ms(DateTime.UtcNow);
        var trade = new JObject
        {
            ["trade_id"] = $"UT{++nextTrade}", ["trade_seq"] = nextTrade, ["order_id"] = order.Id, ["instrument_name"] = order.Instrument,
            ["price"] = price, ["amount"] = amount, ["direction"] = order.Direction, ["timestamp"] = order.Updated, ["fee"] = fee,
            ["fee_currency"] = order.Currency, ["order_type"] = order.Type, ["state"] = order.State, ["liquidity"] = liquidity,
            ["mark_price"] = marks.GetValueOrDefault(order.Instrument), ["index_price"] = marks.GetValueOrDefault(order.Instrument),
            ["label"] = order.Label, ["reduce_only"] = order.ReduceOnly, ["self_trade"] = false
        };
        userTrades.Add(trade);
        return trade;
    }

    private JObject Summary(string currency, bool extended)
    {
        var balance = balances.GetValueOrDefault(currency);
        var upl = positions.Values.Where(x => x.Currency == currency && x.Size != 0 && marks.ContainsKey(x.Instrument))
            .Sum(x => x.Size * (1 / x.AveragePrice - 1 / marks[x.Instrument]));
        var positionMargin = positions.Values.Where(x => x.Currency == currency && x.Size != 0)
            .Sum(x => Math.Abs(x.Size) / marks.GetValueOrDefault(x.Instrument, x.AveragePrice) * MarginRate);
        var orderMargin = orders.Values.Where(o => o.Currency == currency && o.IsLive)
            .Sum(o => o.Remaining / (o.Price ?? (o.StopPrice > 0 ? o.StopPrice : marks.GetValueOrDefault(o.Instrument, 1))) * MarginRate);
        var equity = balance + upl;
        var summary = new JObject
        {
            ["currency"] = currency, ["balance"] = balance, ["equity"] = equity, ["margin_balance"] = equity,
            ["available_funds"] = equity - positionMargin - orderMargin, ["initial_margin"] = positionMargin + orderMargin,
            ["maintenance_margin"] = positionMargin / 2, ["delta_total"] = positions.Values.Where(x => x.Currency == currency).Sum(x => x.Size),
            ["futures_pl"] = upl, ["futures_session_rpl"] = 0, ["futures_session_upl"] = upl, ["session_funding"] = 0, ["session_rpl"] = 0,
            ["session_upl"] = upl, ["total_pl"] = upl
        };
        if (extended)
        {
            summary["id"] = UserId;
            summary["username"] = UserName;
        }
        return summary;
    }

    private JObject TradesOfUser(JObject p)
    {
        var name = p.Value<string>(PInstrument);
        var (start, end, count) = (p.Value<long>(PStart), p.Value<long>(PEnd), p.Value<int?>(PCount) ?? 10);
        var inRange = userTrades.Where(t => t.Value<string>("instrument_name") == name && t.Value<long>("timestamp") >= start && t.Value<long>("timestamp") <= end);
        inRange = p.Value<string>(PSorting) == "desc" ? inRange.OrderByDescending(t => t.Value<long>("timestamp")) : inRange.OrderBy(t => t.Value<long>("timestamp"));
        var list = inRange.ToList();
        return new JObject { ["trades"] = new JArray(list.Take(count)), ["has_more"] = list.Count > count };
    }

    private JObject Transfers(string method, JObject p)
    {
        var all = transfers.Where(t => t.Method == method && t.Currency == p.Value<string>(PCurrency)).Select(t => t.Item).ToList();
        var offset = p.Value<int?>(POffset) ?? 0;
        return new JObject { ["count"] = all.Count, ["data"] = new JArray(all.Skip(offset).Take(p.Value<int?>(PCount) ?? 10)) };
    }

    /// <summary>The currency's entries of the period whose type the query names, newest first; the continuation is the next entry's id.</summary>
    private JObject LogPage(JObject p)
    {
        var (start, end, count, from) = (p.Value<long>(PStart), p.Value<long>(PEnd), p.Value<int?>(PCount) ?? 100, p.Value<long?>("continuation"));
        var all = transactionLog.Where(e => e.Value<string>("currency") == p.Value<string>(PCurrency) && e.Value<long>("timestamp") >= start
                && e.Value<long>("timestamp") <= end && (p.Value<string>("query") is not { Length: > 0 } q || e.Value<string>("type") == q)
                && (from == null || e.Value<long>("id") <= from))
            .OrderByDescending(e => e.Value<long>("id")).ToList();
        return new JObject { ["logs"] = new JArray(all.Take(count)), ["continuation"] = all.Count > count ? all[count]["id"] : null };
    }

    private void PushChanges(Order order, IReadOnlyCollection<JObject> trades)
    {
        var changes = new JObject
        {
            ["instrument_name"] = order.Instrument, ["orders"] = new JArray(ToJson(order)), ["trades"] = new JArray(trades),
            ["positions"] = positions.TryGetValue(order.Instrument, out var position) && trades.Count > 0 ? new JArray(ToJson(position)) : new JArray()
        };
        var portfolio = Summary(order.Currency, false);
        foreach (var session in Sessions.Where(s => s.State.ContainsKey("private")))
        {
            Notify(session, $"user.changes.{order.Kind}.{order.Currency}.raw", changes);
            Notify(session, $"user.portfolio.{order.Currency.ToLowerInvariant()}", portfolio);
        }
    }

    private static JObject ToJson(Order o)
    {
        var json = new JObject
        {
            ["order_id"] = o.Id, ["instrument_name"] = o.Instrument, ["label"] = o.Label, ["price"] = o.Price, ["direction"] = o.Direction,
            ["time_in_force"] = o.Tif, ["amount"] = o.Amount, ["filled_amount"] = o.Filled, ["order_state"] = o.State, ["order_type"] = o.Type,
            ["last_update_timestamp"] = o.Updated, ["post_only"] = o.PostOnly, ["reduce_only"] = o.ReduceOnly
        };
        if (o.StopPrice > 0)
        {
            json["stop_price"] = o.StopPrice;
            json["trigger"] = o.Trigger;
        }
        return json;
    }

    private JObject ToJson(Position x) => new()
    {
        ["instrument_name"] = x.Instrument, ["kind"] = x.Kind, ["size"] = x.Size, ["average_price"] = x.AveragePrice,
        ["direction"] = x.Size > 0 ? "buy" : x.Size < 0 ? "sell" : "zero", ["mark_price"] = marks.GetValueOrDefault(x.Instrument),
        ["estimated_liquidation_price"] = null
    };

    private static JObject Err(int code, string message) => new() { ["code"] = code, ["message"] = message };
}
