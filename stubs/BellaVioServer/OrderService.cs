// Stands in for the order service of the Valratec trading back-end that 051_BellaVio's trading side (its order-service
// client and trading vendor) reaches over the same MQTT connection. Not the real server: it keeps accounts, balances,
// orders, their order events, strategies and positions; hands out strategy-id ranges and accepts a submission only
// under an unused id of a range it gave that session; fills market orders, and limit orders the quote crosses (mended:
// these rested), at the symbol's quote and other orders when told (Fill), booking commission and the P/L a close
// realises (mended: not booked) into the cash balance; answers the account, order-record, strategy and position
// requests from what it holds, and pushes balance, fill, strategy-event and position updates to the sessions
// subscribed to them. The client's message names,
// parameter keys and value wrappers are hidden strings: the caller hands over which marker names what (TradingNames,
// ValueWraps).
using System.Collections.Concurrent;
using System.Globalization;
using Newtonsoft.Json.Linq;

namespace BellaVioServer;

public sealed partial class BackEnd
{
    private const int StrategyIdRangeSize = 100;
    private readonly object trading = new();
    private readonly ConcurrentDictionary<string, string> users = new();
    private readonly Dictionary<string, List<(long From, long Limit)>> idRanges = new();
    private readonly HashSet<(string Client, long Id)> usedIds = new();
    private readonly Dictionary<(string Client, string Subscription), HashSet<string>> tradingSubscriptions = new();
    private readonly List<(string Account, JObject Event)> orderEvents = new();
    private readonly Dictionary<(string Account, string Symbol), List<Lot>> positions = new();
    private long nextRangeStart = 7000, nextStrategyId = 5000, nextOrder, nextEvent, nextUpdate;

    /// <summary>
    /// Which hidden-string marker names what: messages (StrategyIdRange, Positions, AccountLink), pushes (BalancePush,
    /// FillsPush, StrategyPush, PositionsPush), strategy properties (OrderIdProperty, FillQuantityProperty,
    /// FillPriceProperty, DoneProperty) and single-order parameter keys (Kind, Symbol, Account, OrderType, Side, Price,
    /// TriggerPrice, Quantity, Duration).
    /// </summary>
    public Dictionary<string, string> TradingNames { get; } = new();

    /// <summary>The markers the client wraps parameter values in.</summary>
    public List<string> ValueWraps { get; } = new();

    public ConcurrentDictionary<string, Balance> Accounts { get; } = new();
    public ConcurrentDictionary<string, string> AccountLinks { get; } = new();
    public ConcurrentDictionary<string, ServerOrder> Orders { get; } = new();
    public double CommissionPerContract { get; set; } = 2.5;
    /// <summary>When a position lot opens (its DATE_OPENED, 24-hour clock as the client reads it).</summary>
    public Func<DateTime> LotOpenTime { get; set; } = () => DateTime.UtcNow;

    private string Name(string key) => TradingNames.TryGetValue(key, out var name) ? name : null;

    /// <summary>Answers an order-service request; null when the request is not one.</summary>
    private List<(string Client, JObject Message)> AnswerTrading(string clientId, JObject request, JObject reply)
    {
        var pushes = new List<(string, JObject)>();
        string message = (string)request["MESSAGE"];
        string user = users.GetValueOrDefault(clientId);
        if (message != null && message.StartsWith("SUBSCRIBE_", StringComparison.Ordinal))
        {
            var key = (clientId, message);
            var targets = (request["ACCOUNT"] ?? request["ACCOUNTS"] ?? request["USERNAME"]) is JArray list ? list.Values<string>() : new[] { (string)(request["ACCOUNT"] ?? request["USERNAME"]) };
            if ((bool?)request["SUBSCRIBE"] == false)
                tradingSubscriptions.Remove(key);
            else
                tradingSubscriptions[key] = targets.Where(t => t == user).ToHashSet();
        }
        else if (request["TYPE"] != null && request["ACCOUNT"] != null)
        {
            if (!Accounts.TryGetValue((string)request["ACCOUNT"], out var balance) || balance.Account != user)
                reply["ERROR"] = "unknown account " + request["ACCOUNT"];
            else
            {
                reply["ACCOUNT"] = balance.Account;
                reply["BALANCES"] = new JArray(balance.ToJson());
            }
        }
        else if (request["ORDER_RECORD_SEARCH"] != null)
        {
            string account = (string)request["ACCOUNT"];
            reply["ORDER_EVENTS"] = new JArray(orderEvents.Where(e => e.Account == account && account == user).Select(e => e.Event));
            reply["PRIORS_COMPLETE"] = true;
        }
        else if (request["STRATEGY_SELECTOR"] != null)
        {
            string trader = (string)request["STRATEGY_SELECTOR"]["traderId"];
            reply["PARAM_UPDATES"] = new JArray(Orders.Values.Where(o => o.Trader == trader && trader == user && o.IsActive).OrderBy(o => o.StrategyId).SelectMany(StrategyEvents));
        }
        else if (request["SOE_ID"] != null)
            Submit(clientId, user, request, reply, pushes);
        else if (request["ORDER_REQUEST"] != null)
            Cancel(user, (JObject)request["ORDER_REQUEST"], reply, pushes);
        else if (message == Name("StrategyIdRange"))
        {
            var range = (nextRangeStart, nextRangeStart + StrategyIdRangeSize);
            nextRangeStart += StrategyIdRangeSize;
            if (!idRanges.TryGetValue(clientId, out var ranges))
                idRanges[clientId] = ranges = new();
            ranges.Add(range);
            reply["STRATEGY_ID_FROM"] = range.Item1;
            reply["STRATEGY_ID_LIMIT"] = range.Item2;
        }
        else if (message == Name("Positions"))
        {
            reply["MSG_TYPE"] = "RESET";
            reply["POSITION_SET_UPDATES"] = new JArray(positions.Keys.Where(k => k.Account == (string)request["ACCOUNT"] && k.Account == user).Select(PositionSet));
        }
        else if (message == Name("AccountLink"))
            reply["URL"] = AccountLinks.GetValueOrDefault((string)request["ACCOUNT"] ?? string.Empty);
        else
            return null;
        return pushes;
    }

    private void Submit(string clientId, string user, JObject request, JObject reply, List<(string, JObject)> pushes)
    {
        long soeId = (long)request["SOE_ID"];
        bool handedOut = idRanges.TryGetValue(clientId, out var ranges) && ranges.Any(r => soeId > r.From && soeId <= r.Limit);
        if (!handedOut || !usedIds.Add((clientId, soeId)))
        {
            reply["ERROR"] = $"SOE_ID {soeId} is not an unused id of this session's ranges";
            return;
        }
        var values = new Dictionary<string, string>();
        var list = request["PARAM_UPDATES"]?.Values<string>().ToArray() ?? Array.Empty<string>();
        for (int i = 0; i + 1 < list.Length; i += 2)
        {
            string field = TradingNames.FirstOrDefault(kv => kv.Value == list[i]).Key;
            if (field != null)
                values[field] = Unwrap(list[i + 1]);
        }
        string kind = values.GetValueOrDefault("Kind");
        string account = values.GetValueOrDefault("Account"), symbol = values.GetValueOrDefault("Symbol");
        double quantity = ParseOrNaN(values.GetValueOrDefault("Quantity"));
        string type = values.GetValueOrDefault("OrderType") switch { "MARKET" => "1", "LIMIT" => "2", "STOP" => "3", "STOP_LIMIT" => "4", _ => null };
        string side = values.GetValueOrDefault("Side") switch { "BUY" => "1", "SELL" => "2", _ => null };
        if (kind != "SingleOrder")
            reply["INVALID_MESSAGE"] = "strategy kind " + kind + " is not served";
        else if (account == null || !Accounts.ContainsKey(account) || account != user)
            reply["ERROR"] = "unknown account " + account;
        else if (symbol == null || !Definitions.ContainsKey(symbol))
            reply["ERROR"] = "unknown symbol " + symbol;
        else if (type == null || side == null || !(quantity > 0))
            reply["ERROR"] = "order type, side and a positive quantity are required";
        else if ((type == "2" || type == "4") && values.GetValueOrDefault("Price") == null || (type == "3" || type == "4") && values.GetValueOrDefault("TriggerPrice") == null && values.GetValueOrDefault("Price") == null)
            reply["ERROR"] = "the order type needs its price";
        if (reply["ERROR"] != null || reply["INVALID_MESSAGE"] != null)
            return;

        var order = new ServerOrder
        {
            StrategyId = ++nextStrategyId, OrderId = "ORD-" + ++nextOrder, RequestId = (long)request["REQUEST_ID"], Trader = user, Account = account,
            Symbol = symbol, Side = side, OrderType = type, Quantity = quantity,
            Duration = values.GetValueOrDefault("Duration") == "GTC" ? "1" : "0",
            Price = type == "3" ? null : ParseOrNull(values.GetValueOrDefault("Price")),
            TriggerPrice = type == "3" ? ParseOrNull(values.GetValueOrDefault("Price")) : ParseOrNull(values.GetValueOrDefault("TriggerPrice")),
            Status = "0", Time = DateTime.UtcNow,
            InputParams = list.Chunk(2).SelectMany(pair => new[] { pair[0], pair.Length > 1 ? pair[1] : null, string.Empty }).ToArray()
        };
        Orders[order.OrderId] = order;
        reply["REQUEST_ID"] = request["REQUEST_ID"];
        reply["STRATEGY_ID"] = order.StrategyId.ToString(CultureInfo.InvariantCulture);
        AddOrderEvent(order, null, null);
        PushStrategy(order, pushes, StrategyEvents(order).ToArray());
        if (order.OrderType is "1" or "2" && Quotes.TryGetValue(symbol, out var quote) && (order.Side == "1" ? quote["ASK"] : quote["BID"]) is JValue { Type: JTokenType.Float or JTokenType.Integer } price
            && (order.OrderType == "1" || (order.Side == "1" ? (double)price <= order.Price : (double)price >= order.Price)))
            ApplyFill(order, (double)price, order.Quantity, pushes);
    }

    private void Cancel(string user, JObject orderRequest, JObject reply, List<(string, JObject)> pushes)
    {
        string orderId = (string)orderRequest["ORDER_ID"];
        if ((string)orderRequest["REQUEST_TYPE"] != "F")
            reply["INVALID_MESSAGE"] = "request type " + orderRequest["REQUEST_TYPE"] + " is not served";
        else if (orderId == null || !Orders.TryGetValue(orderId, out var order) || order.Trader != user)
            reply["ERROR"] = "order " + orderId + " not found";
        else if (!order.IsActive)
            reply["ERROR"] = "order " + orderId + " is already done";
        else
        {
            order.Status = "4";
            AddOrderEvent(order, null, null);
            PushStrategy(order, pushes, Event(order, "Submission", order.Status), Event(order, Name("DoneProperty"), 100));
        }
    }

    /// <summary>Fills a working order (all or part of it) at the price, as the exchange would.</summary>
    public async Task Fill(string orderId, double price, double? quantity = null)
    {
        var pushes = new List<(string Client, JObject Message)>();
        lock (trading)
        {
            var order = Orders[orderId];
            if (!order.IsActive)
                throw new InvalidOperationException("order " + orderId + " is done");
            ApplyFill(order, price, Math.Min(quantity ?? order.Quantity, order.Quantity - order.Filled), pushes);
        }
        foreach (var (client, push) in pushes)
            await Send(client, push);
    }

    private void ApplyFill(ServerOrder order, double price, double quantity, List<(string, JObject)> pushes)
    {
        order.AveragePrice = (order.AveragePrice * order.Filled + price * quantity) / (order.Filled + quantity);
        order.Filled += quantity;
        order.Status = order.Filled >= order.Quantity ? "2" : "1";
        var fill = AddOrderEvent(order, price, quantity);
        foreach (var client in Subscribers("SUBSCRIBE_FILLS_UPDATE", order.Account))
            pushes.Add((client, new JObject { ["MESSAGE"] = Name("FillsPush"), ["ACCOUNT"] = order.Account, ["ORDER_EVENTS"] = new JArray(fill) }));
        var events = new List<JObject> { Event(order, Name("FillQuantityProperty"), order.Filled.ToString(CultureInfo.InvariantCulture)), Event(order, Name("FillPriceProperty"), order.AveragePrice.ToString(CultureInfo.InvariantCulture)), Event(order, "Submission", order.Status) };
        if (!order.IsActive)
            events.Add(Event(order, Name("DoneProperty"), 100));
        PushStrategy(order, pushes, events.ToArray());

        var balance = Accounts[order.Account];
        balance.CashBalance -= CommissionPerContract * quantity;
        balance.Commissions += CommissionPerContract * quantity;

        var key = (order.Account, order.Symbol);
        if (!positions.TryGetValue(key, out var lots))
            positions[key] = lots = new();
        double signed = order.Side == "1" ? quantity : -quantity;
        double pointValue = Definitions.TryGetValue(order.Symbol, out var definition) ? definition.MinPriceIncrementValue / definition.MinPriceIncrement : 1;
        while (signed != 0 && lots.Count > 0 && Math.Sign(lots[0].Quantity) != Math.Sign(signed))
        {
            double closed = Math.Sign(signed) * Math.Min(Math.Abs(signed), Math.Abs(lots[0].Quantity));
            balance.CashBalance -= closed * (price - lots[0].Price) * pointValue; // the P/L the close realises
            lots[0] = lots[0] with { Quantity = lots[0].Quantity + closed };
            signed -= closed;
            if (lots[0].Quantity == 0)
                lots.RemoveAt(0);
        }
        if (signed != 0)
            lots.Add(new Lot(order.OrderId + "-" + order.Filled.ToString(CultureInfo.InvariantCulture), price, signed, LotOpenTime(), order.OrderId));
        foreach (var client in Subscribers("SUBSCRIBE_ACCOUNT_BALANCE_UPDATE", order.Account))
            pushes.Add((client, new JObject { ["MESSAGE"] = Name("BalancePush"), ["BALANCES"] = new JArray(balance.ToJson()) }));
        foreach (var client in Subscribers("SUBSCRIBE_POSITIONS_UPDATE", order.Account))
            pushes.Add((client, new JObject { ["MESSAGE"] = Name("PositionsPush"), ["MSG_TYPE"] = "UPDATE", ["POSITION_SET_UPDATES"] = new JArray(PositionSet(key)) }));
    }

    private JObject PositionSet((string Account, string Symbol) key) => new()
    {
        ["ACCOUNT"] = key.Account, ["EXCH_SYM"] = key.Symbol, ["CURRENCY_CODE"] = Definitions.TryGetValue(key.Symbol, out var d) ? d.Currency : "USD",
        ["POSITION_SET_TYPE"] = "STMT", ["RESET"] = true,
        ["EDITS"] = new JArray(positions[key].Select(lot => new JObject
        {
            ["FROM"] = 0, ["TO"] = 0,
            ["POS"] = new JObject
            {
                ["POSITION_ID"] = lot.Id, ["PRICE"] = lot.Price, ["QUANTITY"] = lot.Quantity, ["ORDER_REQUEST_ID"] = lot.OrderId,
                ["DATE_OPENED"] = lot.Opened.ToString("yyyy-MM-dd-HH.mm.ss.ffffff", CultureInfo.InvariantCulture)
            }
        }))
    };

    private JObject AddOrderEvent(ServerOrder order, double? fillPrice, double? fillQuantity)
    {
        var json = new JObject
        {
            ["ORDER_EVENT_TYPE"] = "ORDER_UPDATE", ["orderRecordID"] = order.OrderId, ["orderRequestID"] = order.RequestId.ToString(CultureInfo.InvariantCulture),
            ["orderUpdateID"] = "UPD-" + ++nextUpdate, ["account"] = order.Account, ["exch_sym"] = order.Symbol, ["trader"] = order.Trader,
            ["orderStatus"] = order.Status, ["orderQuantity"] = order.Quantity, ["orderSide"] = order.Side, ["orderType"] = order.OrderType,
            ["orderDuration"] = order.Duration, ["orderPrice"] = order.Price, ["orderWithLimitPrice"] = order.TriggerPrice,
            ["fillTotalQuantity"] = order.Filled, ["fillAveragePrice"] = order.Filled > 0 ? order.AveragePrice : null,
            ["fillQuantity"] = fillQuantity, ["fillPrice"] = fillPrice, ["strategyId"] = order.StrategyId,
            ["transactionTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        };
        orderEvents.Add((order.Account, json));
        return json;
    }

    /// <summary>The events that build an order's strategy on the client: its info, submission, order id and status.</summary>
    private IEnumerable<JObject> StrategyEvents(ServerOrder order)
    {
        yield return Event(order, "STRATEGY_INFO", new JObject
        {
            ["STRAT_ID"] = order.StrategyId, ["TRADER"] = order.Trader, ["STRAT_TYPE"] = 0, ["INPUT_PARAMS"] = new JArray(order.InputParams)
        });
        yield return Event(order, "VirtualSubmission", new JObject
        {
            ["TIME"] = new DateTimeOffset(order.Time).ToUnixTimeMilliseconds() * 1_000_000L, ["REC_ID"] = order.OrderId,
            ["REQ_ID"] = order.RequestId.ToString(CultureInfo.InvariantCulture), ["ACCT"] = order.Account, ["SYM"] = order.Symbol,
            ["DUR"] = order.Duration, ["SIDE"] = order.Side, ["ORD_TYPE"] = order.OrderType, ["QUANT"] = order.Quantity,
            ["PRICE"] = order.OrderType == "3" ? order.TriggerPrice : order.Price, ["AUX_PRICE"] = order.OrderType == "4" ? order.TriggerPrice : null, ["TRADER"] = order.Trader
        });
        yield return Event(order, Name("OrderIdProperty"), order.OrderId);
        if (order.Filled > 0)
            yield return Event(order, Name("FillQuantityProperty"), order.Filled.ToString(CultureInfo.InvariantCulture));
        yield return Event(order, "Submission", order.Status);
    }

    private JObject Event(ServerOrder order, string property, JToken value) => new()
    {
        ["EVT_ID"] = ++nextEvent, ["STRAT_ID"] = order.StrategyId, ["PATH"] = new JArray("ORDER", property), ["VALUE"] = value
    };

    private void PushStrategy(ServerOrder order, List<(string, JObject)> pushes, params JObject[] events)
    {
        foreach (var client in Subscribers("SUBSCRIBE_STRATEGY_NEVENTS_UPDATE", order.Trader))
            pushes.Add((client, new JObject { ["MESSAGE"] = Name("StrategyPush"), ["PARAM_UPDATES"] = new JArray(events) }));
    }

    private IEnumerable<string> Subscribers(string subscription, string target)
        => tradingSubscriptions.Where(s => s.Key.Subscription == subscription && s.Value.Contains(target)).Select(s => s.Key.Client).ToList();

    private string Unwrap(string value)
    {
        foreach (string wrap in ValueWraps)
        {
            if (value.StartsWith(wrap, StringComparison.Ordinal))
                value = value[wrap.Length..];
            if (value.EndsWith(wrap, StringComparison.Ordinal))
                value = value[..^wrap.Length];
        }
        return value;
    }

    private static double? ParseOrNull(string text) => double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : null;
    private static double ParseOrNaN(string text) => ParseOrNull(text) ?? double.NaN;
}

/// <summary>An account's balance in its currency.</summary>
public sealed class Balance
{
    public string Account { get; init; }
    public string Currency { get; init; } = "USD";
    public double CashBalance { get; set; }
    public double Commissions { get; set; }
    public double NetLiquidity { get; set; }

    internal JObject ToJson() => new()
    {
        ["ACCOUNT"] = Account, ["CURRENCY_CODE"] = Currency, ["CASH_BALANCE"] = CashBalance, ["TOTAL_EQUITY"] = CashBalance,
        ["NET_LIQUIDITY"] = NetLiquidity, ["COMMISSIONS"] = Commissions
    };
}

/// <summary>An order the back-end keeps (status, side, type and duration in the back-end's codes).</summary>
public sealed class ServerOrder
{
    public long StrategyId { get; init; }
    public string OrderId { get; init; }
    public long RequestId { get; init; }
    public string Trader { get; init; }
    public string Account { get; init; }
    public string Symbol { get; init; }
    public string Side { get; init; }
    public string OrderType { get; init; }
    public string Duration { get; init; }
    public double Quantity { get; init; }
    public double? Price { get; init; }
    public double? TriggerPrice { get; init; }
    public DateTime Time { get; init; }
    public string[] InputParams { get; init; }
    public string Status { get; set; }
    public double Filled { get; set; }
    public double AveragePrice { get; set; }
    public bool IsActive => Status is "0" or "1";
}

internal sealed record Lot(string Id, double Price, double Quantity, DateTime Opened, string OrderId);
