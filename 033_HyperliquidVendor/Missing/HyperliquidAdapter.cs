using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Threading;
using HyperliquidVendor.Accounts.Responses;
using HyperliquidVendor.Internal;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using WebSocket4Net;

namespace HyperliquidVendor.API;

/// <summary>
/// Info-mode client of the exchange: reads perpetual and spot symbols from the info endpoint (POST {rest}info), loads
/// candles from it, and streams trades and l2Book (quotes and level2 share the book feed) over one WebSocket.
/// </summary>
internal class HyperliquidAdapter
{
    private const string TradesChannel = "trades";
    private const string BookChannel = "l2Book";

    protected readonly HyperliquidConnectionSettings Settings;
    protected readonly HttpClient Http = new() { Timeout = TimeSpan.FromSeconds(30) };
    private readonly List<HyperliquidMessageProcessor> processors = new();
    private readonly ConcurrentDictionary<string, HyperliquidSymbolSubscription> subscriptions = new();
    private readonly Stopwatch pingStopwatch = new();
    private WebSocket socket;
    private Timer pingTimer;
    private TimeSpan lastPing;

    public HyperliquidSymbolProvider SymbolProvider { get; } = new();

    public bool IsConnected => socket?.State == WebSocketState.Open;

    public TimeSpan Ping => lastPing;

    public HyperliquidAdapter(HyperliquidConnectionSettings settings)
    {
        Settings = settings;
    }

    #region Connection

    public virtual bool Connect(IProgress<string> progress, CancellationToken ct, out string errorMessage)
    {
        if (!LoadPerpetuals(ct, out errorMessage) || !LoadSpot(ct, out errorMessage))
            return false;

        socket = new WebSocket(Settings.WSEndpoint);
        socket.MessageReceived += (_, e) => OnSocketMessage(e.Message);
        socket.Open();
        var deadline = DateTime.UtcNow.AddSeconds(30);
        while (!ct.IsCancellationRequested && DateTime.UtcNow < deadline && socket.State != WebSocketState.Open && socket.State != WebSocketState.Closed)
            Thread.Sleep(20);

        if (socket.State != WebSocketState.Open)
        {
            errorMessage = "WebSocket connection failed: " + Settings.WSEndpoint;
            return false;
        }

        pingTimer = new Timer(_ => SendPing(), null, TimeSpan.Zero, TimeSpan.FromSeconds(25));
        return true;
    }

    public virtual void Disconnect()
    {
        // A running tick is waited for, so no ping is sent on a closing socket.
        using (var stopped = new ManualResetEvent(false))
            if (pingTimer?.Dispose(stopped) == true)
                stopped.WaitOne();
        pingTimer = null;
        if (socket != null)
        {
            if (socket.State == WebSocketState.Open)
                socket.Close();
            socket.Dispose();
            socket = null;
        }
        subscriptions.Clear();
    }

    private void SendPing()
    {
        if (!IsConnected)
            return;
        pingStopwatch.Restart();
        socket.Send("{\"method\":\"ping\"}");
    }

    #endregion

    #region Handlers

    public void AddMessageProcessor(HyperliquidMessageProcessor processor)
    {
        lock (processors)
            processors.Add(processor);
    }

    public void RemoveMessageProcessor(HyperliquidMessageProcessor processor)
    {
        lock (processors)
            processors.Remove(processor);
    }

    private T[] Processors<T>() where T : HyperliquidMessageProcessor
    {
        lock (processors)
            return processors.OfType<T>().ToArray();
    }

    #endregion

    #region REST

    /// <summary>
    /// Posts a JSON request to {rest}{path}; returns the reply text, or null with the error.
    /// </summary>
    protected string Post(string path, object request, CancellationToken ct, out string error)
    {
        error = null;
        try
        {
            using var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
            using var response = Http.PostAsync(Settings.RestEndpoint + path, content, ct).GetAwaiter().GetResult();
            var text = response.Content.ReadAsStringAsync(ct).GetAwaiter().GetResult();
            if (!response.IsSuccessStatusCode)
            {
                error = $"{(int)response.StatusCode}: {text}";
                return null;
            }
            return text;
        }
        catch (Exception ex)
        {
            error = ex.Message;
            return null;
        }
    }

    protected JToken PostInfo(object request, CancellationToken ct, out string error)
    {
        var text = Post("info", request, ct, out error);
        return text == null ? null : JToken.Parse(text);
    }

    private bool LoadPerpetuals(CancellationToken ct, out string error)
    {
        if (PostInfo(new { type = "metaAndAssetCtxs" }, ct, out error) is not JArray reply || reply.Count != 2)
        {
            error ??= "Unexpected perpetuals reply";
            return false;
        }

        var universe = reply[0]["universe"]?.ToObject<HyperliquidSymbolInfo[]>() ?? Array.Empty<HyperliquidSymbolInfo>();
        var contexts = reply[1].ToObject<global::HyperliquidVendor.API.REST.Responses.HyperliquidPerpSymbolsMarketData[]>();
        for (int i = 0; i < universe.Length; i++)
        {
            var symbol = universe[i];
            symbol.Id = symbol.Name;
            symbol.Index = i;
            symbol.SymbolType = HyperliquidSymbolType.Perpetual;
            symbol.ProductAsset = symbol.Name;
            symbol.QuottingAsset = 낣.HyperliquidConstants.QuoteAsset;
            symbol.TerminalName = symbol.Name;
            var mid = i < contexts.Length ? NumberParser.ParseOrDefault(contexts[i].MidPx ?? contexts[i].MarkPx, 0d) : 0d;
            symbol.TickSize = TickSize(mid, symbol.MaxDecimals - symbol.SzDecimals);
            SymbolProvider.Add(symbol);
            SymbolProvider.AddAsset(new HyperliquidAssetInfo(symbol.Name, symbol.Name));
        }
        SymbolProvider.AddAsset(new HyperliquidAssetInfo(낣.HyperliquidConstants.QuoteAsset, 낣.HyperliquidConstants.QuoteAsset));
        return true;
    }

    /// <summary>
    /// Spot tokens and pairs, read by the part's spot-symbol reply converter (tokens, pairs and their market data).
    /// </summary>
    private bool LoadSpot(CancellationToken ct, out string error)
    {
        HyperliquitSpotSymbolsResponse reply = null;
        try
        {
            reply = PostInfo(new { type = "spotMetaAndAssetCtxs" }, ct, out error)?.ToObject<HyperliquitSpotSymbolsResponse>();
        }
        catch (JsonException ex)
        {
            error = ex.Message;
        }
        if (reply == null)
        {
            error ??= "Unexpected spot reply";
            return false;
        }

        var byIndex = reply.Tokens.ToDictionary(t => t.Index);
        foreach (var token in reply.Tokens)
            SymbolProvider.AddAsset(new HyperliquidAssetInfo(token.Name, token.Name));

        foreach (var pair in reply.Pairs)
        {
            var pairTokens = pair.Tokens ?? Array.Empty<int>();
            if (pairTokens.Length != 2 || !byIndex.TryGetValue(pairTokens[0], out var product) || !byIndex.TryGetValue(pairTokens[1], out var quote))
                continue;
            var context = pair.Index < reply.MarketData.Length ? reply.MarketData[pair.Index] : null;
            var symbol = new HyperliquidSymbolInfo
            {
                Id = pair.Name,
                Name = pair.Name,
                Index = 10000 + pair.Index,
                SymbolType = HyperliquidSymbolType.Spot,
                ProductAsset = product.Name,
                QuottingAsset = quote.Name,
                SzDecimals = product.Decimals,
                TerminalName = $"{product.Name}/{quote.Name}"
            };
            symbol.TickSize = TickSize(NumberParser.ParseOrDefault(context?.MidPx ?? context?.MarkPx, 0d), symbol.MaxDecimals - symbol.SzDecimals);
            SymbolProvider.Add(symbol);
        }
        return true;
    }

    /// <summary>
    /// Prices carry at most five significant figures and at most (MaxDecimals - szDecimals) decimals: the tick is the
    /// larger of the two steps, taken at the current mid price.
    /// </summary>
    private static double TickSize(double mid, int maxPriceDecimals)
    {
        var decimalsStep = Math.Pow(10, -Math.Max(0, maxPriceDecimals));
        if (mid <= 0)
            return decimalsStep;
        var significantStep = Math.Pow(10, Math.Floor(Math.Log10(mid)) - 4);
        return Math.Max(decimalsStep, significantStep);
    }

    /// <summary>
    /// Candles of one coin between two times, from the candleSnapshot request.
    /// </summary>
    public IList<S_Candle> LoadCandles(string symbolName, DateTime from, DateTime to, Period period, CancellationToken ct, out string error)
    {
        var interval = ToInterval(period);
        if (interval == null)
        {
            error = "Unsupported period " + period;
            return new List<S_Candle>();
        }

        var reply = PostInfo(new
        {
            type = "candleSnapshot",
            req = new
            {
                coin = symbolName,
                interval,
                startTime = new DateTimeOffset(DateTime.SpecifyKind(from, DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
                endTime = new DateTimeOffset(DateTime.SpecifyKind(to, DateTimeKind.Utc)).ToUnixTimeMilliseconds()
            }
        }, ct, out error);
        return reply?.ToObject<List<S_Candle>>() ?? new List<S_Candle>();
    }

    private static string ToInterval(Period period)
    {
        var unit = period.BasePeriod switch
        {
            BasePeriod.Minute => "m",
            BasePeriod.Hour => "h",
            BasePeriod.Day => "d",
            BasePeriod.Week => "w",
            BasePeriod.Month => "M",
            _ => null
        };
        if (unit == null)
            return null;
        var text = period.PeriodMultiplier.ToString(CultureInfo.InvariantCulture) + unit;
        var known = typeof(HyperliquidHistoryPeriod).GetFields(BindingFlags.Public | BindingFlags.Static)
            .Select(f => f.GetCustomAttribute<DescriptionAttribute>()?.Description);
        return known.Contains(text) ? text : null;
    }

    #endregion

    #region Subscriptions

    public void SubscribeLast(HyperliquidSymbolInfo symbol) => Subscribe(symbol, HyperliquidSubscriptionType.Trades);
    public void SubscribeLevel1(HyperliquidSymbolInfo symbol) => Subscribe(symbol, HyperliquidSubscriptionType.Quote);
    public void SubscribeOrderBook(HyperliquidSymbolInfo symbol) => Subscribe(symbol, HyperliquidSubscriptionType.Level2);
    public void UnsubscribeLast(HyperliquidSymbolInfo symbol) => Unsubscribe(symbol, HyperliquidSubscriptionType.Trades);
    public void UnsubscribeLevel1(HyperliquidSymbolInfo symbol) => Unsubscribe(symbol, HyperliquidSubscriptionType.Quote);
    public void UnsubscribeOrderBook(HyperliquidSymbolInfo symbol) => Unsubscribe(symbol, HyperliquidSubscriptionType.Level2);

    private static string Channel(HyperliquidSubscriptionType type) => type == HyperliquidSubscriptionType.Trades ? TradesChannel : BookChannel;

    /// <summary>
    /// The exchange's subscription is sent only for the first of the kinds that share its channel.
    /// </summary>
    private void Subscribe(HyperliquidSymbolInfo symbol, HyperliquidSubscriptionType type)
    {
        var subscription = subscriptions.GetOrAdd(symbol.Name, _ => new HyperliquidSymbolSubscription(new HyperliquidSymbol(symbol.Id, symbol.Name)));
        bool send;
        lock (subscription)
        {
            if (subscription.SubscriptionTypes.Contains(type))
                return;
            send = !subscription.SubscriptionTypes.Any(t => Channel(t) == Channel(type));
            subscription.SubscriptionTypes.Add(type);
        }
        if (send)
            SendSubscription("subscribe", symbol.Name, type);
    }

    private void Unsubscribe(HyperliquidSymbolInfo symbol, HyperliquidSubscriptionType type)
    {
        if (!subscriptions.TryGetValue(symbol.Name, out var subscription))
            return;
        bool send;
        lock (subscription)
        {
            if (!subscription.SubscriptionTypes.Remove(type))
                return;
            send = !subscription.SubscriptionTypes.Any(t => Channel(t) == Channel(type));
        }
        if (send)
            SendSubscription("unsubscribe", symbol.Name, type);
    }

    private void SendSubscription(string method, string coin, HyperliquidSubscriptionType type)
    {
        HyperliquidSubscriptionRequest request = type == HyperliquidSubscriptionType.Trades
            ? new HyperliquidSymbolSubscriptionRequest(TradesChannel, coin)
            : new HyperliquidOrderBookSubscriptionRequest(BookChannel, coin, Settings.FastOrderBook);
        if (IsConnected)
            socket.Send(JsonConvert.SerializeObject(new { method, subscription = request }));
    }

    #endregion

    #region Stream

    private void OnSocketMessage(string text)
    {
        JObject message;
        try
        {
            message = JObject.Parse(text);
        }
        catch (JsonException)
        {
            return;
        }

        switch ((string)message["channel"])
        {
            case "pong":
                lastPing = pingStopwatch.Elapsed;
                pingStopwatch.Stop();
                break;
            case TradesChannel:
                foreach (var trade in message["data"]?.ToObject<HyperliquidLastTrade[]>() ?? Array.Empty<HyperliquidLastTrade>())
                {
                    if (subscriptions.TryGetValue(trade.SymbolName, out var s) && Has(s, HyperliquidSubscriptionType.Trades))
                        foreach (var p in Processors<HyperliquidLastHandler>())
                            p.Handler(s.Symbol.AssetId, trade);
                }
                break;
            case BookChannel:
                var book = message["data"]?.ToObject<HyperliquidOrderBook>();
                if (book?.Levels == null || !subscriptions.TryGetValue(book.SymbolName, out var sub))
                    break;
                if (Has(sub, HyperliquidSubscriptionType.Quote) && sub.UpdateBestPrices(book))
                    foreach (var p in Processors<HyperliquidQuoteHandler>())
                        p.Handler(sub.Symbol.AssetId, sub.BestAsk, sub.BestBid, book.Time);
                if (Has(sub, HyperliquidSubscriptionType.Level2))
                    foreach (var p in Processors<HyperliquidDomHandler>())
                        p.Handler(sub.Symbol.AssetId, book);
                break;
            default:
                OnChannelMessage((string)message["channel"], message["data"]);
                break;
        }
    }

    /// <summary>Whether a symbol's kinds (which Subscribe and Unsubscribe change under its lock) hold a kind.</summary>
    private static bool Has(HyperliquidSymbolSubscription subscription, HyperliquidSubscriptionType type)
    {
        lock (subscription)
            return subscription.SubscriptionTypes.Contains(type);
    }

    /// <summary>
    /// A message of another channel (the trading client's user streams).
    /// </summary>
    protected virtual void OnChannelMessage(string channel, JToken data)
    {
    }

    /// <summary>
    /// Subscribes a stream of the wallet (keyed by the user instead of a coin).
    /// </summary>
    protected void SubscribeUser(string channel, string user)
    {
        if (IsConnected)
            socket.Send(JsonConvert.SerializeObject(new { method = "subscribe", subscription = new HyperliquidUserSubscriptionRequest(channel, user) }));
    }

    #endregion
}
