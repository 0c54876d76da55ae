// Stands in for: the stock/options brokerage REST API and its market and account events sockets that 005_ElraZo's
// vendor calls. A socket session takes the subscription sent on it: the market one its symbols and event filter, the
// account one its event names; each order change (placed, filled, changed, canceled) goes to the account sessions
// subscribed to "order" events, and PushQuote/PushTrade stream a quote or a time-and-sales event to the market sessions
// subscribed to the symbol and that event type; a pushed quote is the symbol's quote, which the quotes route answers
// and fills use (mended: it was only streamed, so polls and fills kept the older quote).
// Requests carry "Authorization: Bearer <token>"; another token is answered 401 with a JSON fault. The server keeps
// securities, option contracts, trades (from which quotes, time and sales, and bars are computed), accounts with cash,
// orders and positions, account history and closed positions (gain/loss), and the fundamentals of symbols: their
// companies' calendar events, their share classes' valuation ratios and corporate actions (stock splits, a merger);
// the market calendar has weekdays open. A market order fills at the symbol's quote (a buy at the ask, a sell at the
// bid; the last trade price where no quote is set; mended: it filled at the last trade although a quote was set); a
// limit order fills at once where it crosses that price, else stays open until cancelled or revised to cross it
// (mended: a revised one stayed open). Lists of one are sent as bare
// objects and empty sections as "null", as the brokerage does. Times of time-and-sales requests are exchange time
// (America/New_York); the replies' timestamps are Unix milliseconds.
using System.Globalization;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace ElraZoServer;

public sealed class ElraZoTestServer : LocalServer
{
    private sealed record Security(string Symbol, string Exchange, string Type, string Description);
    private sealed record OptionContract(string Symbol, string Underlying, DateTime Expiration, double Strike, string OptionType);
    private sealed record TradeTick(DateTime Time, double Price, double Size);

    private sealed class AccountState
    {
        public string Number;
        public double Cash;
        public readonly Dictionary<string, (int Id, double Quantity, double CostBasis, DateTime Acquired)> Positions = new();
        public readonly List<JsonObject> Orders = new();
        public readonly List<JsonObject> History = new();
        public readonly List<JsonObject> ClosedPositions = new();
    }

    private static readonly TimeZoneInfo Exchange = TimeZoneInfo.FindSystemTimeZoneById("America/New_York");

    private readonly object sync = new();
    private readonly string token;
    private readonly List<Security> securities = new();
    private readonly List<OptionContract> options = new();
    private readonly Dictionary<string, List<TradeTick>> trades = new();
    private readonly Dictionary<string, (double Bid, double BidSize, double Ask, double AskSize, DateTime Time)> quotes = new();
    private readonly Dictionary<string, AccountState> accounts = new();
    private readonly Dictionary<string, List<JsonObject>> corporateEvents = new();
    private readonly Dictionary<string, (string ShareClassId, JsonObject Ratios)> valuationRatios = new();
    private readonly Dictionary<string, (string ShareClassId, JsonObject Splits, JsonObject Merger)> corporateActions = new();
    private int nextOrderId = 1000;
    private int nextPositionId = 1;
    private int nextSession = 1;

    public ElraZoTestServer(string token)
    {
        this.token = token;
    }

    /// <summary>Interval names of time-and-sales requests and their lengths (zero: ticks).</summary>
    public Dictionary<string, TimeSpan> Intervals { get; } = new()
    {
        ["tick"] = TimeSpan.Zero,
        ["1min"] = TimeSpan.FromMinutes(1),
        ["5min"] = TimeSpan.FromMinutes(5),
        ["15min"] = TimeSpan.FromMinutes(15)
    };

    /// <summary>Interval names of the daily history and how each groups days ("day", "week" or "month").</summary>
    public Dictionary<string, string> HistoryIntervals { get; } = new()
    {
        ["daily"] = "day",
        ["weekly"] = "week",
        ["monthly"] = "month"
    };

    /// <summary>The requests received (method and path), in order.</summary>
    public List<string> Requests { get; } = new();

    /// <summary>The texts received on the market events socket.</summary>
    public List<string> StreamRequests { get; } = new();

    /// <summary>The name of the market events' type field, and the type value of each kind ("quote", "timesale").</summary>
    public string MarketEventTypeField { get; set; } = "type";
    public Dictionary<string, string> MarketEventTypes { get; } = new() { ["quote"] = "quote", ["timesale"] = "timesale" };

    /// <summary>Sets the symbol's quote and streams it to the market sessions subscribed to the symbol's quotes.</summary>
    public void PushQuote(string symbol, double bid, double bidSize, double ask, double askSize, DateTime timeUtc)
    {
        SetQuote(symbol, bid, bidSize, ask, askSize, timeUtc);
        PushMarketEvent("quote", symbol, new JsonObject
        {
            ["bid"] = bid, ["bidsz"] = bidSize, ["bidexch"] = "Q", ["biddate"] = Ms(timeUtc).ToString(CultureInfo.InvariantCulture),
            ["ask"] = ask, ["asksz"] = askSize, ["askexch"] = "Q", ["askdate"] = Ms(timeUtc).ToString(CultureInfo.InvariantCulture)
        });
    }

    /// <summary>Streams a time-and-sales event (with the symbol's quote at the time) to the sessions subscribed to them.</summary>
    public void PushTrade(string symbol, double price, double size, DateTime timeUtc)
    {
        (double Bid, double BidSize, double Ask, double AskSize, DateTime Time) quote;
        lock (sync)
            quotes.TryGetValue(symbol, out quote);
        PushMarketEvent("timesale", symbol, new JsonObject
        {
            ["exch"] = "Q", ["bid"] = quote.Bid, ["ask"] = quote.Ask, ["last"] = price, ["size"] = size,
            ["date"] = Ms(timeUtc), ["seq"] = 1, ["flag"] = "", ["cancel"] = false, ["correction"] = false, ["session"] = "normal"
        });
    }

    private void PushMarketEvent(string kind, string symbol, JsonObject fields)
    {
        var type = MarketEventTypes[kind];
        var message = new JsonObject { [MarketEventTypeField] = type, ["symbol"] = symbol };
        foreach (var field in fields.ToList())
        {
            fields.Remove(field.Key);
            message[field.Key] = field.Value;
        }
        var text = message.ToJsonString();
        foreach (var session in Sessions.Where(s => s.Path.Contains("markets")))
            if (session.State.TryGetValue("symbols", out var symbols) && ((string[])symbols).Contains(symbol)
                && session.State.TryGetValue("filter", out var filter) && ((string[])filter).Contains(type))
                session.Send(text);
    }

    /// <summary>Sends an order's state as an "order" event to the account sessions subscribed to them.</summary>
    private void PushOrderEvent(AccountState account, JsonObject order)
    {
        JsonNode Copy(string name) => order[name]?.DeepClone();
        var text = new JsonObject
        {
            ["id"] = Copy("id"), ["event"] = "order", ["status"] = Copy("status"), ["type"] = Copy("type"),
            ["price"] = Copy("price"), ["stop_price"] = Copy("stop_price"), ["avg_fill_price"] = Copy("avg_fill_price"),
            ["executed_quantity"] = Copy("exec_quantity"), ["last_fill_quantity"] = Copy("exec_quantity"),
            ["remaining_quantity"] = Copy("remaining_quantity"), ["transaction_date"] = Copy("transaction_date"),
            ["create_date"] = Copy("create_date"), ["account"] = account.Number, ["tag"] = Copy("tag")
        }.ToJsonString();
        foreach (var session in Sessions.Where(s => s.Path.Contains("accounts")))
            if (session.State.TryGetValue("events", out var events) && ((string[])events).Contains("order"))
                session.Send(text);
    }

    /// <summary>The ids of the market streaming sessions handed out.</summary>
    public List<string> StreamSessions { get; } = new();

    public void AddSecurity(string symbol, string exchange, string type, string description)
    {
        lock (sync)
            securities.Add(new Security(symbol, exchange, type, description));
    }

    public void AddOption(string symbol, string underlying, DateTime expiration, double strike, string optionType)
    {
        lock (sync)
            options.Add(new OptionContract(symbol, underlying, expiration.Date, strike, optionType));
    }

    public void AddTrade(string symbol, DateTime timeUtc, double price, double size)
    {
        lock (sync)
        {
            if (!trades.TryGetValue(symbol, out var list))
                trades[symbol] = list = new List<TradeTick>();
            list.Add(new TradeTick(timeUtc, price, size));
            list.Sort((a, b) => a.Time.CompareTo(b.Time));
        }
    }

    public void SetQuote(string symbol, double bid, double bidSize, double ask, double askSize, DateTime timeUtc)
    {
        lock (sync)
            quotes[symbol] = (bid, bidSize, ask, askSize, timeUtc);
    }

    public void AddAccount(string number, double cash)
    {
        lock (sync)
            accounts[number] = new AccountState { Number = number, Cash = cash };
    }

    /// <summary>A corporate calendar event of the symbol's company (the fundamentals calendars reply).</summary>
    public void AddCorporateEvent(string symbol, string companyId, DateTime begin, int eventType, string name, int fiscalYear, string status)
    {
        lock (sync)
        {
            if (!corporateEvents.TryGetValue(symbol, out var list))
                corporateEvents[symbol] = list = new List<JsonObject>();
            list.Add(new JsonObject
            {
                ["company_id"] = companyId, ["begin_date_time"] = begin.ToString("yyyy-MM-dd"), ["end_date_time"] = begin.ToString("yyyy-MM-dd"),
                ["event_type"] = eventType, ["estimated_date_for_next_event"] = begin.AddYears(1).ToString("yyyy-MM-dd"), ["_event"] = name,
                ["event_fiscal_year"] = fiscalYear, ["event_status"] = status, ["time_zone"] = "America/New_York"
            });
        }
    }

    /// <summary>The valuation ratios of the symbol's share class (the fundamentals ratios reply).</summary>
    public void SetValuationRatios(string symbol, string shareClassId, DateTime asOf, double peRatio, double pbRatio, double dividendYield)
    {
        lock (sync)
            valuationRatios[symbol] = (shareClassId, new JsonObject
            {
                ["share_class_id"] = shareClassId, ["as_of_date"] = asOf.ToString("yyyy-MM-dd"), ["p_e_ratio"] = peRatio, ["p_b_ratio"] = pbRatio,
                ["dividend_yield"] = dividendYield
            });
    }

    /// <summary>A stock split of the symbol's share class (the fundamentals corporate actions reply, keyed by ex-date).</summary>
    public void AddStockSplit(string symbol, string shareClassId, DateTime exDate, double splitFrom, double splitTo)
    {
        lock (sync)
        {
            var actions = CorporateActions(symbol, shareClassId);
            actions.Splits[exDate.ToString("yyyy-MM-dd")] = new JsonObject
            {
                ["share_class_id"] = shareClassId, ["ex_date"] = exDate.ToString("yyyy-MM-dd"), ["adjustment_factor"] = splitFrom / splitTo,
                ["split_from"] = splitFrom, ["split_to"] = splitTo, ["split_type"] = "S"
            };
        }
    }

    /// <summary>The merger or acquisition of the symbol's company (the fundamentals corporate actions reply).</summary>
    public void SetMerger(string symbol, string shareClassId, string acquiredCompanyId, string parentCompanyId, double cashAmount, DateTime effective, string notes)
    {
        lock (sync)
            corporateActions[symbol] = CorporateActions(symbol, shareClassId) with
            {
                Merger = new JsonObject
                {
                    ["acquired_company_id"] = acquiredCompanyId, ["parent_company_id"] = parentCompanyId, ["cash_amount"] = cashAmount,
                    ["currency_id"] = "USD", ["effective_date"] = effective.ToString("yyyy-MM-dd"), ["notes"] = notes
                }
            };
    }

    private (string ShareClassId, JsonObject Splits, JsonObject Merger) CorporateActions(string symbol, string shareClassId)
    {
        if (!corporateActions.TryGetValue(symbol, out var actions))
            corporateActions[symbol] = actions = (shareClassId, new JsonObject(), null);
        return actions;
    }

    public double Cash(string account)
    {
        lock (sync)
            return accounts[account].Cash;
    }

    /// <summary>The status of an order ("open", "filled", "canceled", "rejected").</summary>
    public string OrderStatus(int id)
    {
        lock (sync)
            return accounts.Values.SelectMany(a => a.Orders).FirstOrDefault(o => (int)o["id"] == id)?["status"]?.GetValue<string>();
    }

    /// <summary>The query of the last order request (side, class, symbol, option_symbol, tag...).</summary>
    public IReadOnlyDictionary<string, string> LastOrderRequest { get; private set; }

    /// <summary>Places an order for the account as the order route does (the route's query parameters); the reply's text.</summary>
    public string SubmitOrder(string account, Dictionary<string, string> query)
    {
        lock (sync)
            return PlaceOrder(Account(account), query).Body;
    }

    /// <summary>Cancels an open order of the account as the cancel route does.</summary>
    public void CancelOrder(string account, int id)
    {
        lock (sync)
            CancelOrder(Account(account), id.ToString());
    }

    /// <summary>Whether the account holds a position in the symbol.</summary>
    public bool HasPosition(string account, string symbol)
    {
        lock (sync)
            return accounts[account].Positions.ContainsKey(symbol);
    }

    /// <summary>Pushes a text to every open market events session.</summary>
    public void Publish(string text)
    {
        foreach (var session in Sessions)
            session.Send(text);
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        lock (sync)
            StreamRequests.Add(text);
        try
        {
            var request = JsonNode.Parse(text)!;
            string[] Strings(string name) => request[name]?.AsArray().Select(n => (string)n).ToArray() ?? Array.Empty<string>();
            if (session.Path.Contains("accounts"))
                session.State["events"] = Strings("events");
            else
            {
                session.State["symbols"] = Strings("symbols");
                session.State["filter"] = Strings("filter");
            }
        }
        catch (System.Text.Json.JsonException)
        {
        }
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        lock (sync)
        {
            Requests.Add(request.Method + " " + request.Path);
            if (request.Header("Authorization") != "Bearer " + token)
                return Fault(401, "Invalid Access Token", "keymanagement.service.invalid_access_token");

            var q = request.QueryParameters;
            var parts = request.Path.Trim('/').Split('/');
            try
            {
                switch (request.Method, parts)
                {
                    case ("GET", ["v1", "user", "profile"]):
                        return Ok(new JsonObject
                        {
                            ["profile"] = new JsonObject
                            {
                                ["id"] = "id-user",
                                ["name"] = "Test User",
                                ["account"] = List(accounts.Values.Select(a => (JsonNode)new JsonObject
                                {
                                    ["account_number"] = a.Number,
                                    ["classification"] = "individual",
                                    ["date_created"] = "2020-01-02T10:00:00Z",
                                    ["day_trader"] = false,
                                    ["option_level"] = 2,
                                    ["status"] = "active",
                                    ["type"] = "margin",
                                    ["last_update_date"] = "2024-01-02T10:00:00Z"
                                }))
                            }
                        });
                    case ("GET", ["v1", "accounts", var id, "balances"]):
                        return Balances(Account(id));
                    case ("GET", ["v1", "accounts", var id, "positions"]):
                    {
                        var account = Account(id);
                        return Ok(new JsonObject
                        {
                            ["positions"] = account.Positions.Count == 0 ? "null" : new JsonObject
                            {
                                ["position"] = List(account.Positions.Select(p => (JsonNode)new JsonObject
                                {
                                    ["id"] = p.Value.Id,
                                    ["symbol"] = p.Key,
                                    ["quantity"] = p.Value.Quantity,
                                    ["cost_basis"] = p.Value.CostBasis,
                                    ["date_acquired"] = p.Value.Acquired.ToString("o")
                                }))
                            }
                        });
                    }
                    case ("GET", ["v1", "accounts", var id, "orders"]):
                    {
                        var account = Account(id);
                        return Ok(new JsonObject
                        {
                            ["orders"] = account.Orders.Count == 0 ? "null" : new JsonObject { ["order"] = List(account.Orders.Select(o => o.DeepClone())) }
                        });
                    }
                    case ("GET", ["v1", "accounts", var id, "orders", var orderId]):
                    {
                        var order = Account(id).Orders.FirstOrDefault(o => o["id"]!.ToString() == orderId);
                        return order == null ? Fault(404, "Order not found", "order.not_found") : Ok(new JsonObject { ["order"] = order.DeepClone() });
                    }
                    case ("POST", ["v1", "accounts", var id, "orders"]):
                        return PlaceOrder(Account(id), q);
                    case ("PUT", ["v1", "accounts", var id, "orders", var orderId]):
                        return ModifyOrder(Account(id), orderId, q);
                    case ("DELETE", ["v1", "accounts", var id, "orders", var orderId]):
                        return CancelOrder(Account(id), orderId);
                    case ("GET", ["v1", "accounts", var id, "history"]):
                        return History(Account(id), q);
                    case ("GET", ["v1", "accounts", var id, "gainloss"]):
                        return Page(Account(id).ClosedPositions, "close_date", q, "gainloss", "closed_position");
                    case ("GET", ["v1", "markets", "calendar"]):
                        return Calendar(q);
                    case ("GET", ["beta", "markets", "fundamentals", "calendars"]):
                        return Fundamentals(q, symbol => corporateEvents.TryGetValue(symbol, out var events)
                            ? ("Company", (string)events[0]["company_id"], new JsonObject { ["corporate_calendars"] = new JsonArray(events.Select(e => e.DeepClone()).ToArray()) })
                            : null);
                    case ("GET", ["beta", "markets", "fundamentals", "ratios"]):
                        return Fundamentals(q, symbol => valuationRatios.TryGetValue(symbol, out var ratios)
                            ? ("Stock", ratios.ShareClassId, new JsonObject { ["valuation_ratios"] = ratios.Ratios.DeepClone() })
                            : null);
                    case ("GET", ["beta", "markets", "fundamentals", "corporate_actions"]):
                        return Fundamentals(q, symbol => corporateActions.TryGetValue(symbol, out var actions)
                            ? ("Stock", actions.ShareClassId, new JsonObject { ["stock_splits"] = actions.Splits.DeepClone(), ["mergers_and_acquisitions"] = actions.Merger?.DeepClone() })
                            : null);
                    case ("GET", ["v1", "markets", "lookup"]):
                        return Lookup(q);
                    case ("GET", ["v1", "markets", "quotes"]):
                        return Quotes(q["symbols"].Split(',', StringSplitOptions.RemoveEmptyEntries));
                    case ("GET", ["v1", "markets", "timesales"]):
                        return TimeSales(q);
                    case ("GET", ["v1", "markets", "history"]):
                        return DailyHistory(q);
                    case ("GET", ["v1", "markets", "options", "expirations"]):
                    {
                        var dates = options.Where(o => o.Underlying == q["symbol"]).Select(o => o.Expiration).Distinct().OrderBy(d => d).ToList();
                        return Ok(new JsonObject
                        {
                            ["expirations"] = dates.Count == 0 ? "null" : new JsonObject { ["date"] = List(dates.Select(d => (JsonNode)d.ToString("yyyy-MM-dd"))) }
                        });
                    }
                    case ("GET", ["v1", "markets", "options", "chains"]):
                    {
                        var expiration = DateTime.ParseExact(q["expiration"], "yyyy-MM-dd", CultureInfo.InvariantCulture);
                        var chain = options.Where(o => o.Underlying == q["symbol"] && o.Expiration == expiration).ToList();
                        return Ok(new JsonObject
                        {
                            ["options"] = chain.Count == 0 ? "null" : new JsonObject
                            {
                                ["option"] = List(chain.Select(o => (JsonNode)new JsonObject
                                {
                                    ["symbol"] = o.Symbol,
                                    ["underlying"] = o.Underlying,
                                    ["strike"] = o.Strike,
                                    ["expiration_date"] = o.Expiration.ToString("yyyy-MM-dd"),
                                    ["option_type"] = o.OptionType
                                }))
                            }
                        });
                    }
                    case ("POST", ["v1", "markets", "events", "session"]):
                    {
                        var session = "session-" + nextSession++;
                        StreamSessions.Add(session);
                        return Ok(new JsonObject { ["stream"] = new JsonObject { ["url"] = WsUrl("/v1/markets/events"), ["sessionid"] = session } });
                    }
                    case ("POST", ["v1", "accounts", "events", "session"]):
                    {
                        var session = "session-" + nextSession++;
                        return Ok(new JsonObject { ["stream"] = new JsonObject { ["url"] = WsUrl("/v1/accounts/events"), ["sessionid"] = session } });
                    }
                }
            }
            catch (KeyNotFoundException e)
            {
                return Fault(400, e.Message, "request.invalid");
            }
            return Fault(404, "Resource not found", "resource.not_found");
        }
    }

    private AccountState Account(string id) =>
        accounts.TryGetValue(id, out var account) ? account : throw new KeyNotFoundException("Unknown account " + id);

    private HttpResponseData Balances(AccountState account)
    {
        var marketValue = account.Positions.Sum(p => p.Value.Quantity * LastPrice(p.Key));
        return Ok(new JsonObject
        {
            ["balances"] = new JsonObject
            {
                ["account_type"] = "margin",
                ["total_cash"] = account.Cash,
                ["market_value"] = marketValue,
                ["total_equity"] = account.Cash + marketValue,
                ["equity"] = account.Cash + marketValue,
                ["pending_orders_count"] = account.Orders.Count(o => (string)o["status"] == "open"),
                ["margin"] = new JsonObject { ["stock_buying_power"] = 2 * account.Cash, ["option_buying_power"] = account.Cash }
            }
        });
    }

    private double LastPrice(string symbol) =>
        trades.TryGetValue(symbol, out var list) && list.Count > 0 ? list[^1].Price : double.NaN;

    private HttpResponseData PlaceOrder(AccountState account, IReadOnlyDictionary<string, string> q)
    {
        LastOrderRequest = q;
        var orderClass = q["class"];
        var side = q["side"];
        var type = q["type"];
        var quantity = int.Parse(q["quantity"], CultureInfo.InvariantCulture);
        var symbol = orderClass == "option" ? q.GetValueOrDefault("option_symbol") : q["symbol"];
        if (string.IsNullOrEmpty(symbol) || (orderClass == "option" ? options.All(o => o.Symbol != symbol) : securities.All(s => s.Symbol != symbol)))
            return Ok(new JsonObject { ["errors"] = new JsonObject { ["error"] = "Invalid symbol " + symbol } });
        if (quantity <= 0)
            return Ok(new JsonObject { ["errors"] = new JsonObject { ["error"] = "Invalid quantity" } });
        if (type is "limit" or "stop_limit" && !q.ContainsKey("price"))
            return Ok(new JsonObject { ["errors"] = new JsonObject { ["error"] = "A limit order needs a price" } });

        var order = new JsonObject
        {
            ["id"] = nextOrderId++,
            ["type"] = type,
            ["symbol"] = orderClass == "option" ? q["symbol"] : symbol,
            ["side"] = side,
            ["quantity"] = quantity,
            ["status"] = "open",
            ["duration"] = q["duration"],
            ["price"] = q.TryGetValue("price", out var p) ? double.Parse(p, CultureInfo.InvariantCulture) : 0,
            ["stop_price"] = q.TryGetValue("stop", out var s) ? double.Parse(s, CultureInfo.InvariantCulture) : 0,
            ["avg_fill_price"] = 0,
            ["exec_quantity"] = 0,
            ["remaining_quantity"] = quantity,
            ["create_date"] = DateTime.UtcNow.ToString("o"),
            ["transaction_date"] = DateTime.UtcNow.ToString("o"),
            ["class"] = orderClass,
            ["tag"] = q.GetValueOrDefault("tag")
        };
        if (orderClass == "option")
            order["option_symbol"] = symbol;
        account.Orders.Add(order);

        var buy = side.StartsWith("buy");
        // a buy takes the quoted ask, a sell the bid; the last trade where no quote is set
        var last = quotes.TryGetValue(symbol, out var bbo) ? (buy ? bbo.Ask : bbo.Bid) : LastPrice(symbol);
        if (type == "market" || (type == "limit" && !double.IsNaN(last) && (buy ? last <= (double)order["price"] : last >= (double)order["price"])))
            Fill(account, order, symbol, buy ? quantity : -quantity, type == "market" ? last : (double)order["price"]);
        PushOrderEvent(account, order);

        return Ok(new JsonObject { ["order"] = new JsonObject { ["id"] = (int)order["id"], ["status"] = "ok" } });
    }

    private void Fill(AccountState account, JsonObject order, string symbol, double signedQuantity, double price)
    {
        order["status"] = "filled";
        order["exec_quantity"] = Math.Abs(signedQuantity);
        order["remaining_quantity"] = 0;
        order["avg_fill_price"] = price;
        order["transaction_date"] = DateTime.UtcNow.ToString("o");
        account.Cash -= signedQuantity * price;

        account.Positions.TryGetValue(symbol, out var position);
        if (position.Id != 0 && Math.Sign(position.Quantity) == -Math.Sign(signedQuantity))
        {
            // the part of the position this fill closes: its share of the cost basis against the fill's value
            var closed = Math.Min(Math.Abs(signedQuantity), Math.Abs(position.Quantity));
            var basis = Math.Abs(position.CostBasis) * closed / Math.Abs(position.Quantity);
            var (cost, proceeds) = position.Quantity > 0 ? (basis, closed * price) : (closed * price, basis);
            account.ClosedPositions.Add(new JsonObject
            {
                ["close_date"] = DateTime.UtcNow.ToString("o"), ["cost"] = cost, ["gain_loss"] = proceeds - cost,
                ["gain_loss_percent"] = cost == 0 ? 0 : Math.Round((proceeds - cost) / cost * 100, 2), ["open_date"] = position.Acquired.ToString("o"),
                ["proceeds"] = proceeds, ["quantity"] = closed, ["symbol"] = symbol, ["term"] = (DateTime.UtcNow - position.Acquired).Days
            });
        }
        var quantity = position.Quantity + signedQuantity;
        if (quantity == 0)
            account.Positions.Remove(symbol);
        else if (position.Id == 0)
            account.Positions[symbol] = (nextPositionId++, quantity, quantity * price, DateTime.UtcNow);
        else
            account.Positions[symbol] = (position.Id, quantity, position.CostBasis + signedQuantity * price, position.Acquired);

        account.History.Add(new JsonObject
        {
            ["amount"] = -signedQuantity * price,
            ["date"] = DateTime.UtcNow.ToString("o"),
            ["type"] = "trade",
            ["trade"] = new JsonObject
            {
                ["commission"] = 0,
                ["description"] = order["side"]!.ToString(),
                ["price"] = price,
                ["quantity"] = signedQuantity,
                ["symbol"] = symbol,
                ["trade_type"] = order["class"]!.ToString()
            }
        });
    }

    private HttpResponseData ModifyOrder(AccountState account, string orderId, IReadOnlyDictionary<string, string> q)
    {
        var order = account.Orders.FirstOrDefault(o => o["id"]!.ToString() == orderId);
        if (order == null || (string)order["status"] != "open")
            return Ok(new JsonObject { ["errors"] = new JsonObject { ["error"] = "Order " + orderId + " cannot be changed" } });
        order["type"] = q["type"];
        order["duration"] = q["duration"];
        if (q.TryGetValue("price", out var p))
            order["price"] = double.Parse(p, CultureInfo.InvariantCulture);
        if (q.TryGetValue("stop", out var s))
            order["stop_price"] = double.Parse(s, CultureInfo.InvariantCulture);
        // a limit revised to cross the quote fills at once, as when placed
        var buy = order["side"]!.ToString().StartsWith("buy");
        var symbol = (order["option_symbol"] ?? order["symbol"])!.ToString();
        var touch = quotes.TryGetValue(symbol, out var bbo) ? (buy ? bbo.Ask : bbo.Bid) : LastPrice(symbol);
        if ((string)order["type"] == "limit" && (buy ? touch <= (double)order["price"] : touch >= (double)order["price"]))
            Fill(account, order, symbol, buy ? (int)order["quantity"] : -(int)order["quantity"], (double)order["price"]);
        PushOrderEvent(account, order);
        return Ok(new JsonObject { ["order"] = new JsonObject { ["id"] = (int)order["id"], ["status"] = "ok" } });
    }

    private HttpResponseData CancelOrder(AccountState account, string orderId)
    {
        var order = account.Orders.FirstOrDefault(o => o["id"]!.ToString() == orderId);
        if (order == null || (string)order["status"] != "open")
            return Ok(new JsonObject { ["errors"] = new JsonObject { ["error"] = "Order " + orderId + " cannot be canceled" } });
        order["status"] = "canceled";
        PushOrderEvent(account, order);
        return Ok(new JsonObject { ["order"] = new JsonObject { ["id"] = (int)order["id"], ["status"] = "ok" } });
    }

    private HttpResponseData History(AccountState account, IReadOnlyDictionary<string, string> q)
    {
        IEnumerable<JsonObject> events = account.History;
        if (q.TryGetValue("type", out var type))
            events = events.Where(e => (string)e["type"] == type);
        return Page(events, "date", q, "history", "event");
    }

    /// <summary>One page (limit, page) of the items dated within start and end, under the root and item names.</summary>
    private HttpResponseData Page(IEnumerable<JsonObject> items, string dateField, IReadOnlyDictionary<string, string> q, string root, string item)
    {
        DateTime Date(JsonObject e) => DateTime.Parse((string)e[dateField]!, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal).Date;
        if (q.TryGetValue("start", out var start))
            items = items.Where(e => Date(e) >= DateTime.Parse(start, CultureInfo.InvariantCulture).Date);
        if (q.TryGetValue("end", out var end))
            items = items.Where(e => Date(e) <= DateTime.Parse(end, CultureInfo.InvariantCulture).Date);
        var limit = q.TryGetValue("limit", out var l) ? int.Parse(l, CultureInfo.InvariantCulture) : 25;
        var page = q.TryGetValue("page", out var pg) ? int.Parse(pg, CultureInfo.InvariantCulture) : 1;
        var slice = items.Skip((page - 1) * limit).Take(limit).ToList();
        return Ok(new JsonObject
        {
            [root] = slice.Count == 0 ? "null" : new JsonObject { [item] = List(slice.Select(e => e.DeepClone())) }
        });
    }

    /// <summary>The month's days: weekdays open, weekends closed.</summary>
    private HttpResponseData Calendar(IReadOnlyDictionary<string, string> q)
    {
        var first = new DateTime(int.Parse(q["year"], CultureInfo.InvariantCulture), int.Parse(q["month"], CultureInfo.InvariantCulture), 1);
        var days = Enumerable.Range(0, DateTime.DaysInMonth(first.Year, first.Month)).Select(i => first.AddDays(i)).Select(d =>
        {
            var open = d.DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday);
            return (JsonNode)new JsonObject
            {
                ["date"] = d.ToString("yyyy-MM-dd"), ["status"] = open ? "open" : "closed", ["description"] = open ? "Market is open" : "Market is closed"
            };
        });
        return Ok(new JsonObject { ["calendar"] = new JsonObject { ["month"] = first.Month, ["year"] = first.Year, ["days"] = new JsonObject { ["day"] = List(days) } } });
    }

    /// <summary>A fundamentals reply: per symbol asked, its result (type, id and tables) where the server holds one.</summary>
    private static HttpResponseData Fundamentals(IReadOnlyDictionary<string, string> q, Func<string, (string Type, string Id, JsonObject Tables)?> result)
    {
        var reply = new JsonArray();
        foreach (var symbol in q["symbols"].Split(','))
            reply.Add(new JsonObject
            {
                ["request"] = symbol, ["type"] = "Symbol",
                ["results"] = result(symbol) is { } r
                    ? new JsonArray(new JsonObject { ["type"] = r.Type, ["id"] = r.Id, ["tables"] = r.Tables })
                    : new JsonArray()
            });
        return new HttpResponseData(200, reply.ToJsonString());
    }

    private HttpResponseData Lookup(IReadOnlyDictionary<string, string> q)
    {
        var query = q.GetValueOrDefault("q") ?? string.Empty;
        var types = q.GetValueOrDefault("types")?.Split(',', StringSplitOptions.RemoveEmptyEntries);
        var exchanges = q.GetValueOrDefault("exchanges")?.Split(',', StringSplitOptions.RemoveEmptyEntries);
        var found = securities.Where(s => s.Symbol.StartsWith(query, StringComparison.OrdinalIgnoreCase)
                                          && (types == null || types.Length == 0 || types.Contains(s.Type))
                                          && (exchanges == null || exchanges.Length == 0 || exchanges.Contains(s.Exchange))).ToList();
        return Ok(new JsonObject
        {
            ["securities"] = found.Count == 0 ? "null" : new JsonObject
            {
                ["security"] = List(found.Select(s => (JsonNode)new JsonObject
                {
                    ["symbol"] = s.Symbol,
                    ["exchange"] = s.Exchange,
                    ["type"] = s.Type,
                    ["description"] = s.Description
                }))
            }
        });
    }

    private HttpResponseData Quotes(string[] symbols)
    {
        var list = new List<JsonNode>();
        foreach (var symbol in symbols)
        {
            if (!securities.Any(s => s.Symbol == symbol) && !options.Any(o => o.Symbol == symbol))
                continue;
            trades.TryGetValue(symbol, out var ticks);
            ticks ??= new List<TradeTick>();
            var day = ticks.Count > 0 ? ticks[^1].Time.Date : DateTime.MinValue;
            var today = ticks.Where(t => t.Time.Date == day).ToList();
            var before = ticks.LastOrDefault(t => t.Time.Date < day);
            var quote = new JsonObject
            {
                ["symbol"] = symbol,
                ["last"] = ticks.Count > 0 ? ticks[^1].Price : null,
                ["last_volume"] = ticks.Count > 0 ? ticks[^1].Size : 0,
                ["trade_date"] = ticks.Count > 0 ? Ms(ticks[^1].Time) : 0,
                ["open"] = today.Count > 0 ? today[0].Price : null,
                ["high"] = today.Count > 0 ? today.Max(t => t.Price) : null,
                ["low"] = today.Count > 0 ? today.Min(t => t.Price) : null,
                ["prevclose"] = before != null ? before.Price : null,
                ["volume"] = today.Sum(t => t.Size),
                ["open_interest"] = 0
            };
            if (quotes.TryGetValue(symbol, out var bbo))
            {
                quote["bid"] = bbo.Bid;
                quote["bidsize"] = bbo.BidSize;
                quote["bid_date"] = Ms(bbo.Time);
                quote["ask"] = bbo.Ask;
                quote["asksize"] = bbo.AskSize;
                quote["ask_date"] = Ms(bbo.Time);
            }
            else
            {
                quote["bid"] = null;
                quote["ask"] = null;
            }
            list.Add(quote);
        }
        return Ok(new JsonObject { ["quotes"] = list.Count == 0 ? "null" : new JsonObject { ["quote"] = List(list) } });
    }

    private HttpResponseData TimeSales(IReadOnlyDictionary<string, string> q)
    {
        if (!Intervals.TryGetValue(q["interval"], out var interval))
            return Fault(400, "Invalid interval " + q["interval"], "request.invalid");
        var start = ExchangeToUtc(q["start"]);
        var end = ExchangeToUtc(q["end"]);
        trades.TryGetValue(q["symbol"], out var ticks);
        var inRange = (ticks ?? new List<TradeTick>()).Where(t => t.Time >= start && t.Time <= end).ToList();
        IEnumerable<JsonNode> data = interval == TimeSpan.Zero
            ? inRange.Select(t => (JsonNode)new JsonObject { ["timestamp"] = Ms(t.Time), ["price"] = t.Price, ["volume"] = t.Size })
            : inRange.GroupBy(t => new DateTime(t.Time.Ticks - t.Time.Ticks % interval.Ticks, DateTimeKind.Utc))
                .Select(g => (JsonNode)Bar(g.ToList(), new JsonObject { ["timestamp"] = Ms(g.Key) }));
        var items = data.ToList();
        return Ok(new JsonObject { ["series"] = items.Count == 0 ? "null" : new JsonObject { ["data"] = List(items) } });
    }

    private HttpResponseData DailyHistory(IReadOnlyDictionary<string, string> q)
    {
        if (!HistoryIntervals.TryGetValue(q["interval"], out var grouping))
            return Fault(400, "Invalid interval " + q["interval"], "request.invalid");
        var start = DateTime.ParseExact(q["start"], "yyyy-MM-dd", CultureInfo.InvariantCulture);
        var end = DateTime.ParseExact(q["end"], "yyyy-MM-dd", CultureInfo.InvariantCulture);
        trades.TryGetValue(q["symbol"], out var ticks);
        var items = (ticks ?? new List<TradeTick>())
            .Where(t => t.Time.Date >= start && t.Time.Date <= end)
            .GroupBy(t => grouping switch
            {
                "week" => t.Time.Date.AddDays(-(((int)t.Time.DayOfWeek + 6) % 7)),
                "month" => new DateTime(t.Time.Year, t.Time.Month, 1),
                _ => t.Time.Date
            })
            .Select(g => (JsonNode)Bar(g.ToList(), new JsonObject { ["date"] = g.Key.ToString("yyyy-MM-dd") }))
            .ToList();
        return Ok(new JsonObject { ["history"] = items.Count == 0 ? "null" : new JsonObject { ["day"] = List(items) } });
    }

    private static JsonObject Bar(List<TradeTick> ticks, JsonObject bar)
    {
        bar["open"] = ticks[0].Price;
        bar["high"] = ticks.Max(t => t.Price);
        bar["low"] = ticks.Min(t => t.Price);
        bar["close"] = ticks[^1].Price;
        bar["price"] = ticks[^1].Price;
        bar["volume"] = ticks.Sum(t => t.Size);
        return bar;
    }

    private static DateTime ExchangeToUtc(string text) =>
        TimeZoneInfo.ConvertTimeToUtc(DateTime.ParseExact(text, "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture), Exchange);

    private static long Ms(DateTime utc) => new DateTimeOffset(DateTime.SpecifyKind(utc, DateTimeKind.Utc)).ToUnixTimeMilliseconds();

    /// <summary>A list of one as the bare item, as the brokerage sends it.</summary>
    private static JsonNode List(IEnumerable<JsonNode> items)
    {
        var list = items.ToList();
        return list.Count == 1 ? list[0] : new JsonArray(list.ToArray());
    }

    private static HttpResponseData Ok(JsonObject body) => new(200, body.ToJsonString());

    private static HttpResponseData Fault(int status, string text, string code) =>
        new(status, new JsonObject { ["fault"] = new JsonObject { ["faultstring"] = text, ["detail"] = new JsonObject { ["errorcode"] = code } } }.ToJsonString());
}
