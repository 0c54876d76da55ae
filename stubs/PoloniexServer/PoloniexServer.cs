// Stands in for: the Poloniex exchange (its public REST commands, its private commands
// POST /tradingApi signed with HMAC-SHA512 of the form body in the Sign header and the API key in the Key header,
// and its push socket with one channel per pair and the signed account channel 1000). It holds currencies, pairs,
// books, public trades, candles, balances, orders, margin positions and the account's trades, and answers only the
// commands 029's clients send. The public client (낷.PoloniexPublicApiClient) takes its path, command key, commands and
// parameter keys from its hidden table: they arrive as the markers ("{낒납}"...) and are served under them.
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using ExchangeServers;
using Newtonsoft.Json.Linq;

namespace PoloniexServer;

public sealed class PoloniexExchange : LocalServer
{
    private const int AccountChannel = 1000;

    private readonly string apiKey;
    private readonly string secret;
    private readonly object sync = new();
    private long lastNonce;
    private long nextOrderNumber = 1000;
    private long nextTradeId = 5000;
    private int seq;

    private readonly Dictionary<string, int> currencies = new();
    private readonly Dictionary<string, Pair> pairs = new();
    private readonly Dictionary<string, (double Available, double OnOrders, double BtcValue)> balances = new();

    public PoloniexExchange(string apiKey, string secret)
    {
        this.apiKey = apiKey;
        this.secret = secret;
    }

    public string RestUrl => HttpUrl + "/";

    public string StreamUrl => WsUrl("/");

    public ConcurrentDictionary<long, ServerOrder> Orders { get; } = new();

    public ConcurrentDictionary<string, (double Amount, double BasePrice)> Positions { get; } = new();

    public List<JObject> OwnTrades { get; } = new();

    public List<string> Commands { get; } = new();

    public sealed class Pair
    {
        public int Id;
        public string Name;
        public double Last, High, Low, BaseVolume, PercentChange;
        public SortedDictionary<double, double> Asks = new();
        public SortedDictionary<double, double> Bids = new();
        public List<(long Id, DateTime Date, bool Buy, double Rate, double Amount)> Trades = new();
        public List<(DateTime Date, double Open, double High, double Low, double Close, double Volume)> Candles = new();
    }

    public sealed class ServerOrder
    {
        public long Number;
        public string Pair;
        public bool Buy;
        public double Rate;
        public double Amount;
        public double StartingAmount;
        public bool Margin;
        public string Status = "Open";
        public DateTime Date;
    }

    public void AddCurrency(int id, string name) => currencies[name] = id;

    public Pair AddPair(int id, string name, double last)
    {
        var pair = new Pair { Id = id, Name = name, Last = last, High = last * 1.1, Low = last * 0.9, BaseVolume = 100, PercentChange = 0.1 };
        pairs[name] = pair;
        return pair;
    }

    public void SetBalance(string currency, double available, double onOrders, double btcValue) => balances[currency] = (available, onOrders, btcValue);

    public int SubscribersOf(string channel) => Sessions.Count(s => s.State.ContainsKey("ch:" + channel));

    /// <summary>
    /// Changes one level of a pair's book and pushes the change to its subscribers.
    /// </summary>
    public void PublishBookChange(string pairName, bool bid, double price, double size)
    {
        var pair = pairs[pairName];
        lock (sync)
        {
            var side = bid ? pair.Bids : pair.Asks;
            if (size > 0) side[price] = size; else side.Remove(price);
        }

        Broadcast(pairName, pair.Id, new JArray("o", bid ? 1 : 0, Num(price), Num(size)));
    }

    /// <summary>
    /// A public trade of a pair: kept for the history and pushed to the pair's subscribers.
    /// </summary>
    public void PublishTrade(string pairName, DateTime date, bool buy, double rate, double amount)
    {
        var pair = pairs[pairName];
        var id = Interlocked.Increment(ref nextTradeId);
        lock (sync)
            pair.Trades.Add((id, date, buy, rate, amount));
        Broadcast(pairName, pair.Id, new JArray("t", id.ToString(CultureInfo.InvariantCulture), buy ? 1 : 0, Num(rate), Num(amount), new DateTimeOffset(date).ToUnixTimeSeconds()));
    }

    /// <summary>The rest of the order is matched at its rate.</summary>
    public void Fill(long orderNumber) => Fill(Orders[orderNumber], Orders[orderNumber].Rate, Orders[orderNumber].Amount);

    /// <summary>
    /// An amount of the order is matched at a rate: the account channel gets the trade and the order's rest or end, a
    /// margin order opens or changes the pair's position, an exchange order is booked into the exchange wallet's
    /// balances (a pair "BTC_ETH" trades ETH for BTC; the fee as the trade gives it: a buy's in the bought currency on
    /// the amount, a sell's in the quote currency on the total) and each changed balance is pushed ("b": currency id,
    /// wallet "e", the change).
    /// </summary>
    private void Fill(ServerOrder order, double rate, double filled)
    {
        var tradeId = Interlocked.Increment(ref nextTradeId);
        var total = rate * filled;
        const double feeRate = 0.00125;
        var fee = (order.Buy ? filled : total) * feeRate;
        order.Amount -= filled;
        if (order.Amount == 0)
            order.Status = "Filled";
        if (order.Margin)
        {
            var signed = order.Buy ? filled : -filled;
            var current = Positions.GetValueOrDefault(order.Pair);
            var amount = current.Amount + signed;
            Positions[order.Pair] = (amount, amount == 0 ? 0 : current.Amount == 0 ? rate : current.BasePrice);
        }

        var changes = new List<JArray>();
        if (!order.Margin)
        {
            var (quote, baseCurrency) = (order.Pair.Split('_')[0], order.Pair.Split('_')[1]);
            changes.Add(Book(baseCurrency, order.Buy ? filled - fee : -filled));
            changes.Add(Book(quote, order.Buy ? -total : total - fee));
        }

        var date = DateTime.UtcNow;
        lock (sync)
        {
            OwnTrades.Add(new JObject
            {
                ["pair"] = order.Pair,
                ["globalTradeID"] = tradeId,
                ["tradeID"] = tradeId.ToString(CultureInfo.InvariantCulture),
                ["date"] = Date(date),
                ["rate"] = Num(rate),
                ["amount"] = Num(filled),
                ["total"] = Num(total),
                ["fee"] = Num(feeRate),
                ["orderNumber"] = order.Number.ToString(CultureInfo.InvariantCulture),
                ["type"] = order.Buy ? "buy" : "sell",
                ["category"] = order.Margin ? "marginTrade" : "exchange",
            });
        }

        SendAccount(new[]
        {
            new JArray("t", tradeId, Num(rate), Num(filled), Num(feeRate), order.Margin ? 2 : 0, order.Number, Num(fee), Date(date), null, Num(total)),
            new JArray("o", order.Number, Num(order.Amount), order.Amount > 0 ? "p" : "f", null)
        }.Concat(changes).ToArray());
    }

    /// <summary>
    /// Adds a change to a currency's available balance and gives its "b" update. Its value in BTC follows at the last
    /// price of its BTC_ pair (BTC_USDT's, as 029 reads it, is USDT per BTC), else at the fed rate.
    /// </summary>
    private JArray Book(string currency, double change)
    {
        lock (sync)
        {
            var (available, onOrders, btcValue) = balances.GetValueOrDefault(currency);
            var before = available + onOrders;
            available += change;
            var now = available + onOrders;
            btcValue = currency == "BTC" ? now
                : pairs.TryGetValue("BTC_" + currency, out var pair) ? (currency == "USDT" ? now / pair.Last : now * pair.Last)
                : before == 0 ? 0 : btcValue / before * now;
            balances[currency] = (available, onOrders, btcValue);
        }

        return new JArray("b", currencies[currency], "e", Num(change));
    }

    private const string PublicPath = "/{낒넎}", CommandKey = "{낒냤}", Currencies = "{낒냬}", Tickers = "{낒납}", ChartData = "{낒낷}",
        TradeHistory = "{낒냣}", PPair = "{냷}", PPeriod = "{낒냂}", PStart = "{낒낤}", PEnd = "{낒냭}";

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        if (request.Method == "GET" && Uri.UnescapeDataString(request.Path) == PublicPath)
            return Public((request.Query ?? string.Empty).Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
                .ToDictionary(p => Uri.UnescapeDataString(p[0]), p => p.Length > 1 ? Uri.UnescapeDataString(p[1]) : string.Empty));
        if (request.Method == "POST" && request.Path == "/tradingApi")
            return Private(request);
        return new HttpResponseData(404, "{\"error\":\"Not found\"}");
    }

    private HttpResponseData Public(IReadOnlyDictionary<string, string> query)
    {
        var command = query.GetValueOrDefault(CommandKey);
        lock (sync)
            Commands.Add(command);
        switch (command)
        {
            case Currencies:
                return Ok(new JObject(currencies.Select(c => new JProperty(c.Key, new JObject
                {
                    ["id"] = c.Value, ["name"] = c.Key + " coin", ["txFee"] = "0.001", ["minConf"] = 1, ["depositAddress"] = null,
                    ["disabled"] = 0, ["delisted"] = 0, ["frozen"] = 0,
                }))));
            case Tickers:
                lock (sync)
                {
                    return Ok(new JObject(pairs.Values.Select(p => new JProperty(p.Name, new JObject
                    {
                        ["id"] = p.Id,
                        ["last"] = Num(p.Last),
                        ["lowestAsk"] = Num(p.Asks.Count > 0 ? p.Asks.First().Key : 0),
                        ["highestBid"] = Num(p.Bids.Count > 0 ? p.Bids.Last().Key : 0),
                        ["percentChange"] = Num(p.PercentChange),
                        ["baseVolume"] = Num(p.BaseVolume),
                        ["quoteVolume"] = Num(p.BaseVolume / p.Last),
                        ["isFrozen"] = "0",
                        ["high24hr"] = Num(p.High),
                        ["low24hr"] = Num(p.Low),
                    }))));
                }
            case ChartData:
            {
                var pair = pairs[query[PPair]];
                var (start, end, period) = (long.Parse(query[PStart]), long.Parse(query[PEnd]), int.Parse(query[PPeriod]));
                lock (sync)
                {
                    return Ok(new JArray(pair.Candles
                        .Where(c => new DateTimeOffset(c.Date).ToUnixTimeSeconds() >= start && new DateTimeOffset(c.Date).ToUnixTimeSeconds() <= end && new DateTimeOffset(c.Date).ToUnixTimeSeconds() % period == 0)
                        .Select(c => new JObject
                        {
                            ["date"] = new DateTimeOffset(c.Date).ToUnixTimeSeconds(), ["open"] = c.Open, ["high"] = c.High, ["low"] = c.Low, ["close"] = c.Close,
                            ["volume"] = c.Volume, ["quoteVolume"] = c.Volume / c.Close, ["weightedAverage"] = c.Close,
                        })));
                }
            }
            case TradeHistory:
            {
                var pair = pairs[query[PPair]];
                var (start, end) = (long.Parse(query[PStart]), long.Parse(query[PEnd]));
                lock (sync)
                {
                    // newest first, as the exchange answers
                    return Ok(new JArray(pair.Trades
                        .Where(t => new DateTimeOffset(t.Date).ToUnixTimeSeconds() >= start && new DateTimeOffset(t.Date).ToUnixTimeSeconds() <= end)
                        .OrderByDescending(t => t.Date)
                        .Select(t => new JObject
                        {
                            ["globalTradeID"] = t.Id, ["tradeID"] = t.Id, ["date"] = Date(t.Date), ["type"] = t.Buy ? "buy" : "sell",
                            ["rate"] = Num(t.Rate), ["amount"] = Num(t.Amount), ["total"] = Num(t.Rate * t.Amount),
                        })));
                }
            }
            default:
                return Ok(new JObject { ["error"] = "Invalid command." });
        }
    }

    private HttpResponseData Private(HttpRequestData request)
    {
        if (request.Header("Key") != apiKey || !string.Equals(request.Header("Sign"), Sign(request.Body), StringComparison.OrdinalIgnoreCase))
            return new HttpResponseData(403, "{\"error\":\"Invalid API key/secret pair.\"}");

        var form = request.Body.Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
            .ToDictionary(p => p[0], p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);
        lock (sync)
        {
            var nonce = long.Parse(form.GetValueOrDefault("nonce", "0"), CultureInfo.InvariantCulture);
            if (nonce <= lastNonce)
                return Ok(new JObject { ["error"] = $"Nonce must be greater than {lastNonce}. You provided {nonce}." });
            lastNonce = nonce;
            Commands.Add(form["command"]);
        }

        switch (form["command"])
        {
            case "returnFeeInfo":
                return Ok(new JObject { ["makerFee"] = "0.00100000", ["takerFee"] = "0.00200000", ["thirtyDayVolume"] = "1.5", ["nextTier"] = 600000 });
            case "returnMarginAccountSummary":
                return Ok(new JObject { ["totalValue"] = "2.5", ["pl"] = "0.01", ["lendingFees"] = "0.00000000", ["netValue"] = "2.51", ["totalBorrowedValue"] = "0.5", ["currentMargin"] = "5.02" });
            case "returnCompleteBalances":
                lock (sync)
                {
                    return Ok(new JObject(balances.Select(b => new JProperty(b.Key, new JObject
                    {
                        ["available"] = Num(b.Value.Available), ["onOrders"] = Num(b.Value.OnOrders), ["btcValue"] = Num(b.Value.BtcValue),
                    }))));
                }
            case "returnOpenOrders":
                return Ok(new JObject(pairs.Keys.Select(p => new JProperty(p, new JArray(Orders.Values.Where(o => o.Pair == p && o.Status == "Open").Select(OrderJson))))));
            case "getMarginPosition":
            {
                JObject Position(string pair)
                {
                    var (amount, basePrice) = Positions.GetValueOrDefault(pair);
                    var last = pairs[pair].Last;
                    return new JObject
                    {
                        ["amount"] = Num(amount), ["total"] = Num(amount * basePrice), ["basePrice"] = Num(basePrice), ["liquidationPrice"] = -1,
                        ["pl"] = Num((last - basePrice) * amount), ["lendingFees"] = "0.00000000", ["type"] = amount > 0 ? "long" : amount < 0 ? "short" : "none",
                    };
                }

                return form["currencyPair"] == "all"
                    ? Ok(new JObject(pairs.Keys.Select(p => new JProperty(p, Position(p)))))
                    : Ok(Position(form["currencyPair"]));
            }
            case "returnTradeHistory":
            {
                var (start, end) = (long.Parse(form["start"]), long.Parse(form["end"]));
                lock (sync)
                {
                    var inRange = OwnTrades.Where(t =>
                    {
                        var at = new DateTimeOffset(DateTime.SpecifyKind(DateTime.Parse(t.Value<string>("date"), CultureInfo.InvariantCulture), DateTimeKind.Utc)).ToUnixTimeSeconds();
                        return at >= start && at <= end;
                    }).ToList();
                    if (inRange.Count == 0)
                        return Ok(new JArray());
                    return Ok(new JObject(inRange.GroupBy(t => t.Value<string>("pair")).Select(g => new JProperty(g.Key, new JArray(g.Select(t =>
                    {
                        var copy = (JObject)t.DeepClone();
                        copy.Remove("pair");
                        return copy;
                    }))))));
                }
            }
            case "buy":
            case "sell":
            case "marginBuy":
            case "marginSell":
            {
                if (!pairs.TryGetValue(form.GetValueOrDefault("currencyPair", string.Empty), out var pair))
                    return Ok(new JObject { ["error"] = "Invalid currency pair." });
                var order = new ServerOrder
                {
                    Number = Interlocked.Increment(ref nextOrderNumber),
                    Pair = pair.Name,
                    Buy = form["command"] is "buy" or "marginBuy",
                    Margin = form["command"].StartsWith("margin", StringComparison.Ordinal),
                    Rate = double.Parse(form["rate"], CultureInfo.InvariantCulture),
                    Amount = double.Parse(form["amount"], CultureInfo.InvariantCulture),
                    Date = DateTime.UtcNow,
                };
                order.StartingAmount = order.Amount;
                Orders[order.Number] = order;
                SendAccount(new JArray("n", pair.Id, order.Number, order.Buy ? 1 : 0, Num(order.Rate), Num(order.Amount), Date(order.Date), Num(order.StartingAmount), null));
                // What crosses the book fills at once: a buy takes the asks at or below its rate from the best, a sell
                // the bids at or above it, each level reduced; the rest rests.
                while (order.Amount > 0)
                {
                    KeyValuePair<double, double> level;
                    lock (sync)
                    {
                        level = order.Buy ? pair.Asks.FirstOrDefault(l => l.Key <= order.Rate) : pair.Bids.Reverse().FirstOrDefault(l => l.Key >= order.Rate);
                        if (level.Value == 0)
                            break;
                    }

                    var filled = Math.Min(level.Value, order.Amount);
                    PublishBookChange(pair.Name, !order.Buy, level.Key, level.Value - filled);
                    Fill(order, level.Key, filled);
                }

                return Ok(new JObject { ["orderNumber"] = order.Number.ToString(CultureInfo.InvariantCulture), ["resultingTrades"] = new JArray() });
            }
            case "cancelOrder":
            {
                var number = long.Parse(form["orderNumber"], CultureInfo.InvariantCulture);
                if (!Orders.TryGetValue(number, out var order) || order.Status != "Open")
                    return Ok(new JObject { ["success"] = 0, ["error"] = "Invalid order number, or you are not the person who placed the order." });
                order.Status = "Canceled";
                SendAccount(new JArray("o", number, "0.00000000", "c", null));
                return Ok(new JObject { ["success"] = 1, ["amount"] = Num(order.Amount), ["message"] = $"Order #{number} canceled." });
            }
            case "returnOrderStatus":
            {
                var number = long.Parse(form["orderNumber"], CultureInfo.InvariantCulture);
                if (!Orders.TryGetValue(number, out var order))
                    return Ok(new JObject { ["success"] = 0, ["result"] = new JObject { ["error"] = "Order not found, or you are not the person who placed it." } });
                var json = OrderJson(order);
                json["status"] = order.Status;
                json["currencyPair"] = order.Pair;
                return Ok(new JObject { ["success"] = 1, ["result"] = new JObject { [number.ToString(CultureInfo.InvariantCulture)] = json } });
            }
            default:
                return Ok(new JObject { ["error"] = "Invalid command." });
        }
    }

    // The push client asks for its subprotocol from its hidden table (a marker); the server takes it.
    protected override string SubProtocol(string requested) => requested;

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var command = JObject.Parse(text);
        var channel = command["channel"];
        var key = "ch:" + channel;
        switch (command.Value<string>("command"))
        {
            case "subscribe" when channel.Type == JTokenType.Integer && channel.Value<int>() == AccountChannel:
                var payload = command.Value<string>("payload") ?? string.Empty;
                if (command.Value<string>("key") != apiKey || !string.Equals(command.Value<string>("sign"), Sign(payload), StringComparison.OrdinalIgnoreCase))
                {
                    session.Send("{\"error\":\"Permission denied.\"}");
                    return;
                }

                session.State[key] = true;
                session.Send(new JArray(AccountChannel, 1).ToString(Newtonsoft.Json.Formatting.None));
                break;
            case "subscribe" when pairs.TryGetValue(channel.Value<string>(), out var pair):
                JObject asks, bids;
                lock (sync)
                {
                    asks = new JObject(pair.Asks.Select(l => new JProperty(Num(l.Key), Num(l.Value))));
                    bids = new JObject(pair.Bids.Reverse().Select(l => new JProperty(Num(l.Key), Num(l.Value))));
                }

                session.Send(new JArray(pair.Id, Interlocked.Increment(ref seq), Wrap(new JArray("i", new JObject
                {
                    ["currencyPair"] = pair.Name,
                    ["orderBook"] = new JArray(asks, bids),
                }))).ToString(Newtonsoft.Json.Formatting.None));
                session.State[key] = true;
                break;
            case "unsubscribe":
                session.State.TryRemove(key, out _);
                break;
        }
    }

    private void Broadcast(string channel, int channelId, JArray update)
    {
        var message = new JArray(channelId, Interlocked.Increment(ref seq), Wrap(update)).ToString(Newtonsoft.Json.Formatting.None);
        foreach (var session in Sessions.Where(s => s.State.ContainsKey("ch:" + channel)))
            session.Send(message);
    }

    private void SendAccount(params JArray[] updates)
    {
        var message = new JArray(AccountChannel, string.Empty, new JArray(updates)).ToString(Newtonsoft.Json.Formatting.None);
        foreach (var session in Sessions.Where(s => s.State.ContainsKey("ch:" + AccountChannel)))
            session.Send(message);
    }

    // new JArray(JArray) copies its argument; a list of one update is built this way.
    private static JArray Wrap(JArray update)
    {
        var list = new JArray();
        list.Add(update);
        return list;
    }

    private static JObject OrderJson(ServerOrder o) => new()
    {
        ["orderNumber"] = o.Number.ToString(CultureInfo.InvariantCulture),
        ["type"] = o.Buy ? "buy" : "sell",
        ["rate"] = Num(o.Rate),
        ["startingAmount"] = Num(o.StartingAmount),
        ["amount"] = Num(o.Amount),
        ["total"] = Num(o.Rate * o.Amount),
        ["date"] = Date(o.Date),
        ["margin"] = o.Margin ? 1 : 0,
    };

    private string Sign(string text) =>
        Convert.ToHexString(HMACSHA512.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(text))).ToLowerInvariant();

    private static HttpResponseData Ok(JToken body) => new(200, body.ToString(Newtonsoft.Json.Formatting.None));

    private static string Num(double value) => value.ToString("0.00000000", CultureInfo.InvariantCulture);

    private static string Date(DateTime date) => date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
}
