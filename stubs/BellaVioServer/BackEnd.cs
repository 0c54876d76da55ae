// Stands in for the Valratec trading back-end that 051_BellaVio reaches over MQTT over WebSocket
// (ws://host:port/base64/mqtt). Not the real server: a small broker on 127.0.0.1 that checks the login carried in
// the JSON credentials, answers SERVER_READY when the client subscribes to its out-topic, answers the requests the
// client publishes to its in-topic (routed by their fields, since the message names are hidden strings) from the
// symbols, quotes, depth and trades it holds, and pushes MARKET_DATA_UPDATE messages to subscribed clients.
using System.Collections.Concurrent;
using System.Net;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using MQTTnet;
using MQTTnet.AspNetCore;
using MQTTnet.Protocol;
using MQTTnet.Server;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BellaVioServer;

public sealed partial class BackEnd : IAsyncDisposable
{
    public const string InTopicPrefix = "{IN}";
    public const string OutTopicPrefix = "{OUT}";

    private readonly WebApplication app;
    private MqttServer server;
    private readonly ConcurrentDictionary<string, ConcurrentDictionary<(string Symbol, int Type), bool>> subscriptions = new();

    public string UserName { get; }
    public string Password { get; }
    public int Port { get; }

    /// <summary>Security definitions by symbol id ("EXCH:BASE"); options name their underlying symbol.</summary>
    public ConcurrentDictionary<string, Definition> Definitions { get; } = new();
    public ConcurrentDictionary<string, JObject> Quotes { get; } = new();
    public ConcurrentDictionary<string, List<DepthRow>> Depth { get; } = new();
    public ConcurrentDictionary<string, List<Trade>> Trades { get; } = new();

    /// <summary>The client's indicator labels for the bar fields (its labels are hidden strings, handed over by the caller).</summary>
    public Dictionary<string, string> IndicatorLabels { get; } = new();

    public int? MaxUpdatesPerSecond { get; private set; }

    public BackEnd(string userName, string password)
    {
        UserName = userName;
        Password = password;
        var builder = WebApplication.CreateSlimBuilder();
        builder.Logging.ClearProviders();
        builder.WebHost.UseKestrel(options => options.Listen(IPAddress.Loopback, 0));
        builder.Services.AddMqttServer(options => options.WithoutDefaultEndpoint());
        builder.Services.AddMqttConnectionHandler();
        builder.Services.AddConnections();
        app = builder.Build();
        app.MapMqtt("/base64/mqtt");
        app.UseMqttServer(mqtt =>
        {
            server = mqtt;
            mqtt.ValidatingConnectionAsync += OnValidating;
            mqtt.ClientSubscribedTopicAsync += OnSubscribed;
            mqtt.InterceptingPublishAsync += OnPublished;
        });
        app.StartAsync().GetAwaiter().GetResult();
        var address = app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First();
        Port = new Uri(address).Port;
    }

    public bool IsSubscribed(string symbol, int subscriptionType)
        => subscriptions.Values.Any(set => set.ContainsKey((symbol, subscriptionType)));

    private Task OnValidating(ValidatingConnectionEventArgs e)
    {
        try
        {
            var credentials = JObject.Parse(e.UserName ?? "{}");
            if ((string)credentials["username"] != UserName || (string)credentials["password"] != Password)
                e.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword;
            else
                users[e.ClientId] = UserName;
        }
        catch (JsonException)
        {
            e.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword;
        }
        return Task.CompletedTask;
    }

    private Task OnSubscribed(ClientSubscribedTopicEventArgs e)
    {
        if (e.TopicFilter.Topic == OutTopicPrefix + e.ClientId)
            return Send(e.ClientId, new JObject { ["MESSAGE"] = "SERVER_READY" });
        return Task.CompletedTask;
    }

    private async Task OnPublished(InterceptingPublishEventArgs e)
    {
        if (e.ClientId == null || e.ApplicationMessage.Topic != InTopicPrefix + e.ClientId)
            return;
        var request = JObject.Parse(e.ApplicationMessage.ConvertPayloadToString());
        var reply = new JObject { ["MESSAGE"] = request["MESSAGE"], ["MID_REF"] = request["MID"] };
        List<(string Client, JObject Message)> tradingPushes;
        lock (trading)
            tradingPushes = AnswerTrading(e.ClientId, request, reply);
        var pushes = tradingPushes == null ? Answer(e.ClientId, request, reply) : Array.Empty<JObject>();
        await Send(e.ClientId, reply);
        foreach (var push in pushes)
            await Send(e.ClientId, push);
        foreach (var (client, push) in tradingPushes ?? new())
            await Send(client, push);
    }

    /// <summary>Fills the reply to one request; returns the market-data pushes that follow it.</summary>
    private IEnumerable<JObject> Answer(string clientId, JObject request, JObject reply)
    {
        if (request["SEARCH_VALUE"] != null)
        {
            string filter = (string)request["SEARCH_VALUE"] ?? string.Empty;
            var hits = Definitions.Values.Where(d => d.SymbolId.Contains(filter, StringComparison.OrdinalIgnoreCase) || (d.Description ?? "").Contains(filter, StringComparison.OrdinalIgnoreCase))
                .OrderBy(d => d.SymbolId).Take((int?)request["MAX_COUNT"] ?? 100).Select(d => d.ToSymbolInfo());
            reply["SEARCH_RESULTS"] = new JObject { ["SYMBOL_INFOS"] = new JArray(hits) };
        }
        else if (request["SYMBOL_OR_GROUP"] != null)
        {
            string exchange = (string)request["SYMBOL"], group = (string)request["SYMBOL_OR_GROUP"];
            reply["SYMBOLS"] = new JArray(Definitions.Values.Where(d => d.Exchange == exchange && d.Group == group && !d.IsSpread && d.UnderlyingSymbol == null).OrderBy(d => d.SymbolId).Select(d => d.ToSymbolInfo()));
        }
        else if (request["MARKET_GROUP"] != null && request["SYMBOL"] != null)
        {
            string exchange = (string)request["SYMBOL"], group = (string)request["MARKET_GROUP"];
            reply["SYMBOL_SPREADS"] = new JArray(Definitions.Values.Where(d => d.Exchange == exchange && d.Group == group && d.IsSpread).Select(d => d.ToSymbolInfo()));
        }
        else if (request["OPTION_TYPE"] != null)
        {
            string underlier = (string)request["EXCH_SYM"], group = (string)request["MARKET_GROUP"];
            reply["SYMBOLS"] = new JArray(Definitions.Values.Where(d => d.UnderlierId == underlier && d.Group == group).OrderBy(d => d.SymbolId).Select(d => d.ToSymbolInfo()));
        }
        else if (request["EXCH_SYMS"] != null)
        {
            var ids = request["EXCH_SYMS"].Values<string>().ToArray();
            reply["SECURITY_DEFINITIONS"] = new JArray(ids.Where(Definitions.ContainsKey).Select(id => Definitions[id].ToDefinition()));
        }
        else if (request["MAX_UPDATES_PER_SECOND"] != null)
        {
            MaxUpdatesPerSecond = (int)request["MAX_UPDATES_PER_SECOND"];
        }
        else if (request["PARAMETERS"] != null)
        {
            reply["TIME_AND_SALES"] = new JArray(request["PARAMETERS"].Select(p => TimeAndSales((JObject)p)));
        }
        else if (request["INDICATORS"] != null)
        {
            reply["INDICATORS"] = Bars(request);
        }
        else if (request["SUBSCRIPTION_TYPE"] != null)
        {
            return Subscribe(clientId, request);
        }
        else if (request["EXCH_SYM"] != null)
        {
            string underlier = (string)request["EXCH_SYM"];
            reply["GROUPS"] = new JArray(Definitions.Values.Where(d => d.UnderlierId == underlier).Select(d => d.Group).Distinct());
        }
        else
        {
            reply["INVALID_MESSAGE"] = "unknown request " + request["MESSAGE"];
        }
        return Array.Empty<JObject>();
    }

    private JObject TimeAndSales(JObject range)
    {
        string symbol = (string)range["EXCH_SYM"];
        long from = (long)range["FROM_DATE"], to = (long)range["TO_DATE"];
        int limit = (int)range["MAX_LIMIT"];
        var trades = (Trades.TryGetValue(symbol, out var list) ? list : new List<Trade>())
            .Where(t => t.UnixMs >= from && t.UnixMs <= to).OrderBy(t => t.UnixMs).Take(limit).Select(t => t.ToJson());
        return new JObject { ["EXCH_SYM"] = symbol, ["TRADES"] = new JArray(trades) };
    }

    /// <summary>
    /// The last MAX_BARS bars of the symbol's trades, one series per requested label; each bar is dated at its end
    /// (Unix ms). By PERIOD (MINUTE/HOUR/DAY) x PERIOD_MULTIPLIER, or by TICKS_COUNT trades per bar.
    /// </summary>
    private JArray Bars(JObject request)
    {
        string symbol = (string)request["EXCH_SYM"];
        var trades = (Trades.TryGetValue(symbol, out var list) ? list : new List<Trade>()).OrderBy(t => t.UnixMs).ToList();
        var bars = new List<(long End, List<Trade> Trades)>();
        if (request["TICKS_COUNT"] != null)
        {
            int count = (int)request["TICKS_COUNT"];
            for (int i = 0; i < trades.Count; i += count)
            {
                var chunk = trades.Skip(i).Take(count).ToList();
                bars.Add((chunk[^1].UnixMs, chunk));
            }
        }
        else
        {
            long unit = (string)request["PERIOD"] switch { "MINUTE" => 60_000L, "HOUR" => 3_600_000L, "DAY" => 86_400_000L, _ => 1L };
            long period = unit * ((int?)request["PERIOD_MULTIPLIER"] ?? 1);
            foreach (var group in trades.GroupBy(t => t.UnixMs / period))
                bars.Add(((group.Key + 1) * period, group.ToList()));
        }
        var maxBars = request["INDICATORS"].Select(i => (long)i["MAX_BARS"]).DefaultIfEmpty(long.MaxValue).Max();
        bars = bars.Skip(Math.Max(0, bars.Count - (int)Math.Min(maxBars, int.MaxValue))).ToList();
        var result = new JArray();
        foreach (var indicator in request["INDICATORS"])
        {
            string label = (string)indicator["IND_LABEL"];
            string field = IndicatorLabels.FirstOrDefault(kv => kv.Value == label).Key;
            if (field == null)
                continue;
            var values = bars.Select(b => field switch
            {
                "Open" => b.Trades[0].Price,
                "High" => b.Trades.Max(t => t.Price),
                "Low" => b.Trades.Min(t => t.Price),
                "Close" => b.Trades[^1].Price,
                "Volume" => b.Trades.Sum(t => t.Size),
                "Ticks" => b.Trades.Count,
                _ => 0
            });
            result.Add(new JObject { ["IND_LABEL"] = label, ["VALUES"] = new JArray(values), ["DATES"] = new JArray(bars.Select(b => b.End)) });
        }
        return result;
    }

    private IEnumerable<JObject> Subscribe(string clientId, JObject request)
    {
        int type = (int)request["SUBSCRIPTION_TYPE"];
        bool subscribe = (bool)request["SUBSCRIBE"];
        var set = subscriptions.GetOrAdd(clientId, _ => new());
        var pushes = new List<JObject>();
        foreach (string symbol in request["SYMBOLS"].Values<string>())
        {
            if (!subscribe)
            {
                set.TryRemove((symbol, type), out _);
                continue;
            }
            set[(symbol, type)] = true;
            var update = new JObject { ["MESSAGE"] = "MARKET_DATA_UPDATE" };
            switch (type)
            {
                case 0 when Trades.TryGetValue(symbol, out var trades) && trades.Count > 0:
                    update["TRADES"] = new JArray(trades.OrderBy(t => t.UnixMs).Last().ToJson());
                    break;
                case 1 when Quotes.TryGetValue(symbol, out var quote):
                    update["QUOTES"] = new JArray(quote);
                    break;
                case 2 when Depth.TryGetValue(symbol, out var rows):
                    update["DEPTHS"] = new JArray(new JObject { ["EXCH_SYM"] = symbol, ["RESET"] = true, ["LEVELS"] = new JArray(rows.Select(r => r.ToJson())) });
                    break;
                default:
                    continue;
            }
            pushes.Add(update);
        }
        return pushes;
    }

    /// <summary>Adds a trade and pushes it (and the quote's new last price) to the clients subscribed to the symbol.</summary>
    public async Task PublishTrade(string symbol, Trade trade)
    {
        Trades.GetOrAdd(symbol, _ => new()).Add(trade);
        foreach (var (client, set) in subscriptions)
            if (set.ContainsKey((symbol, 0)))
                await Send(client, new JObject { ["MESSAGE"] = "MARKET_DATA_UPDATE", ["TRADES"] = new JArray(trade.ToJson()) });
    }

    /// <summary>Changes one depth level and pushes it to the clients subscribed to the symbol's depth.</summary>
    public async Task PublishDepth(string symbol, DepthRow row)
    {
        var rows = Depth.GetOrAdd(symbol, _ => new());
        rows.RemoveAll(r => r.Side == row.Side && r.Level == row.Level);
        rows.Add(row);
        foreach (var (client, set) in subscriptions)
            if (set.ContainsKey((symbol, 2)))
                await Send(client, new JObject { ["MESSAGE"] = "MARKET_DATA_UPDATE", ["DEPTHS"] = new JArray(new JObject { ["EXCH_SYM"] = symbol, ["RESET"] = false, ["LEVELS"] = new JArray(row.ToJson()) }) });
    }

    private Task Send(string clientId, JObject message)
    {
        var mqttMessage = new MqttApplicationMessageBuilder().WithTopic(OutTopicPrefix + clientId).WithPayload(message.ToString(Formatting.None)).Build();
        return server.InjectApplicationMessage(new InjectedMqttApplicationMessage(mqttMessage) { SenderClientId = "back-end" });
    }

    public async ValueTask DisposeAsync()
    {
        await app.StopAsync();
        await app.DisposeAsync();
    }
}

/// <summary>A security the back-end lists.</summary>
public sealed class Definition
{
    public string Exchange { get; init; }
    public string BaseSymbol { get; init; }
    public string Group { get; init; }
    public string Description { get; init; }
    public string Currency { get; init; } = "USD";
    public double DisplayFactor { get; init; } = 1;
    public double MinPriceIncrement { get; init; } = 0.25;
    public double MinPriceIncrementValue { get; init; } = 12.5;
    public DateTime Expiration { get; init; }
    public string MaturityMonth { get; init; }
    public string MaturityYear { get; init; }
    public bool IsSpread { get; init; }
    public string UnderlyingSymbol { get; init; }
    public double? StrikePrice { get; init; }
    public string SymbolId => Exchange + ":" + BaseSymbol;
    public string UnderlierId => UnderlyingSymbol == null ? null : Exchange + ":" + UnderlyingSymbol;

    internal JObject ToSymbolInfo() => new()
    {
        ["SYMBOL"] = BaseSymbol, ["EXCHANGE"] = Exchange, ["GROUP"] = Group, ["DESCRIPTION"] = Description,
        ["MATURITY MONTH"] = MaturityMonth, ["MATURITY_YEAR"] = MaturityYear, ["STRIKE_PRICE"] = StrikePrice
    };

    internal JObject ToDefinition() => new()
    {
        ["EXCH_SYM"] = SymbolId, ["MARKET_SYMBOL"] = Group, ["PRODUCT_DESCRIPTION"] = Description, ["CURRENCY_CODE"] = Currency,
        ["SECURITY_TYPE"] = "FUT", ["DISPLAY_FACTOR"] = DisplayFactor, ["MIN_PRICE_INCREMENT"] = MinPriceIncrement,
        ["MIN_PRICE_INCREMENT_VALUE"] = MinPriceIncrementValue, ["EXPIRATION_TIME"] = new DateTimeOffset(Expiration).ToUnixTimeMilliseconds()
    };
}

/// <summary>A trade the back-end holds (time in Unix ms, aggressor "BUY"/"SELL").</summary>
public sealed record Trade(string SymbolId, DateTime Time, double Price, double Size, string AggressorSide, string TradeId)
{
    public long UnixMs => new DateTimeOffset(DateTime.SpecifyKind(Time, DateTimeKind.Utc)).ToUnixTimeMilliseconds();

    internal JObject ToJson() => new()
    {
        ["EXCH_SYM"] = SymbolId, ["SEND_TIME"] = UnixMs, ["PRICE"] = Price, ["SIZE"] = Size, ["AGGRESSOR_SIDE"] = AggressorSide, ["TRADE_ID"] = TradeId
    };
}

/// <summary>A depth level (side "1" buy / "2" sell, as the back-end numbers them).</summary>
public sealed record DepthRow(string Side, int Level, double Price, double Size)
{
    internal JObject ToJson() => new() { ["SIDE"] = Side, ["LEVEL"] = Level, ["PRICE"] = Price, ["SIZE"] = Size, ["ACTION"] = 0 };
}
