/*
 * Talks to the exchange over REST through HttpClient and over a websocket stream. Subscribe and
 * unsubscribe calls are queued in CoinbaseSubscriptionProcessor, which raises GetNewRequests.
 * OnSubscriptionRequestReady then turns each request into a channel message sent on the socket.
 * Incoming socket messages are routed by type: level-2 changes and snapshots are re-raised
 * directly, while ticker messages are checked against the processor's per-product subscriber cache
 * to raise quote, trade and bar events. Connect must precede any REST call because it creates the
 * HttpClient that Request uses, and DisConnect disposes it.
 */
using CoinbaseProVendor.API;
using CoinbaseProVendor.Base;
using CoinbaseProVendor.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Threading;

namespace CoinbaseProVendor.Net;

internal class Coinbase
{
    private readonly CoinbaseWebsocket _coinbaseWebsocket;

    /// <summary>
    /// Only the Open state counts as connected; connecting or closing states report false.
    /// </summary>
    public bool IsConnected => _coinbaseWebsocket.State == WebSocket4Net.WebSocketState.Open;

    public event Action<ICoinbaseQuote> OnQuote;
    public event Action<ICoinbaseTrade> OnTrade;
    /// <summary>
    /// The bool argument is true when the subscriber had no day bar before this ticker arrived.
    /// </summary>
    public event Action<ICoinbaseDayBar, bool> OnBar;
    public event Action<CoinbaseLevel2ChangeMessage> OnLevel2;
    public event Action<CoinbaseLevel2Snaphot> OnLevel2Snapshot;
    public event Action<string> OnTerminalMessage;

    private HttpClient _httpClient;
    private readonly Ping _ping;
    private readonly CoinbaseSubscriptionProcessor _processor;

    public Coinbase()
    {
        _coinbaseWebsocket = new CoinbaseWebsocket(Api.GetWsUrl());

        _ping = new Ping();
        _processor = new CoinbaseSubscriptionProcessor();

        // The handler is attached here and again in Connect, so subscriptions pushed before
        // Connect are still forwarded.
        _processor.GetNewRequests += OnSubscriptionRequestReady;
    }

    internal bool Connect(CancellationToken token)
    {
        // A new client is created on every Connect, which replaces the one DisConnect disposed.
        _httpClient = new HttpClient();

        _httpClient.DefaultRequestHeaders.Add(Api.GetUserAgentH(), Api.GetUserAgent());

        _coinbaseWebsocket.Connect();
        // Detaching before attaching keeps exactly one copy of the handler, whether it came from
        // the constructor or survived no DisConnect.
        _processor.GetNewRequests -= OnSubscriptionRequestReady;
        _processor.GetNewRequests += OnSubscriptionRequestReady;
        _processor.Start();
        _coinbaseWebsocket.OnReceived += OnNetMessageReceived;

        // Blocks the caller, polling until the socket opens, the token is cancelled, or the
        // 30-second timeout passes.
        WaitConnection(token);

        // Cancellation returns false even if the socket happened to open meanwhile.
        if (token.IsCancellationRequested)
            return false;

        return IsConnected;
    }

    internal PingReply Ping()
    {
        // Sends an ICMP echo to the API host with a one-second timeout.
        return _ping.Send(Api.GetHost(), 1000);
    }

    /// <summary>
    /// Detaching OnSubscriptionRequestReady here stops subscriptions from being forwarded until a
    /// later Connect on the same instance attaches it again.
    /// </summary>
    internal void DisConnect()
    {
        // The null-conditional covers a DisConnect that runs before any Connect.
        _httpClient?.Dispose();

        _processor.Stop();
        _coinbaseWebsocket.OnReceived -= OnNetMessageReceived;
        _processor.GetNewRequests -= OnSubscriptionRequestReady;

        _coinbaseWebsocket.Disconnect();
    }

    private void OnNetMessageReceived(JsonResponse message)
    {
        // Message types other than these three are ignored.
        switch (message.Type)
        {
            case CoinbaseMessageType.Level2ChangeMessage:
                if (message is CoinbaseLevel2ChangeMessage level2Update)
                    OnLevel2?.Invoke(level2Update);
                break;

            case CoinbaseMessageType.Level2SnapshotNew:
                if (message is CoinbaseLevel2Snaphot level2Snapshot)
                    OnLevel2Snapshot?.Invoke(level2Snapshot);
                break;

            case CoinbaseMessageType.Ticker:
                if (message is not CoinbaseDayBarMessage tickerMessage)
                    break;

                // Tickers for products without a subscriber entry are dropped.
                if (!_processor.SubscriberCache.ContainsKey(tickerMessage.ProductId))
                    break;

                var subscriber = _processor.SubscriberCache[tickerMessage.ProductId];
                // This is computed before subscriber.Update runs, so it reflects the state before
                // this message.
                bool isFirstBar = subscriber.DayBar == null;

                // Only tickers that carry a trade id produce quote or trade events; tickers
                // without one still go on to the bar update below.
                if (!string.IsNullOrEmpty(tickerMessage.TradeId))
                {
                    var ticker = new CoinbaseTicker
                    {
                        ProductId = tickerMessage.ProductId,
                        Time = tickerMessage.Time,
                        Price = tickerMessage.Price,
                        Size = tickerMessage.LastSize,
                        Side = tickerMessage.Side
                    };

                    // Both sides must be present. Otherwise Ask and Bid keep their defaults and no
                    // quote is raised.
                    bool hasBidAsk = tickerMessage.BestAsk.HasValue && tickerMessage.BestBid.HasValue;
                    if (hasBidAsk)
                    {
                        ticker.Ask = tickerMessage.BestAsk.Value;
                        ticker.Bid = tickerMessage.BestBid.Value;
                    }

                    // The first ticker for a subscriber only seeds the bar. For example, a ticker
                    // with a trade id arrives while DayBar is null: isFirstBar is true, so neither
                    // OnQuote nor OnTrade fires, and OnBar fires with true if Update accepts the
                    // message. Later tickers raise quotes and trades.
                    if (subscriber.ReceiveQuote && hasBidAsk && !isFirstBar)
                        OnQuote?.Invoke(ticker);

                    if (subscriber.ReceiveLast && !isFirstBar)
                        OnTrade?.Invoke(ticker);
                }

                // The bar event is raised only when Update reports that the message was accepted.
                if (subscriber.Update(tickerMessage))
                    OnBar?.Invoke(tickerMessage, isFirstBar);
                break;
        }
    }

    private void OnSubscriptionRequestReady(CoinbaseSubscribeMessage item)
    {
        // Only the subscribed request type maps to Subscribe; any other type becomes Unsubscribe.
        var data = new CoinbaseChannelsJsonResponse
        {
            Type = item.RequestType == CoinbaseRequestType.subscribed
                ? CoinbaseSubscriptionType.Subscribe
                : CoinbaseSubscriptionType.Unsubscribe,
            Channels = new List<CoinbaseChannels>()
        };

        // Last and quote share the Ticker channel, and level2 uses the snapshot channel. Any other
        // quote type sends a message with no channels.
        if (item.QuoteType == CoinbaseQuoteType.last || item.QuoteType == CoinbaseQuoteType.quote)
        {
            data.Channels.Add(new CoinbaseChannels { Channel = CoinbaseMessageType.Ticker, ProductIds = new[] { item.SymbolId } });
        }
        else if (item.QuoteType == CoinbaseQuoteType.level2)
        {
            data.Channels.Add(new CoinbaseChannels { Channel = CoinbaseMessageType.Level2Snapshot, ProductIds = new[] { item.SymbolId } });
        }

        _coinbaseWebsocket.Send(data);
    }

    internal IList<CoinbaseProductDetails> GetProducts(CancellationToken token, out CoinbaseServiceError error)
    {
        var result = Request<List<CoinbaseProductDetails>>(Api.Endpoints.Products, token);

        error = result.Error;
        return result.Content;
    }

    internal IList<CoinbaseProduct> GetCurrencies(CancellationToken token, out CoinbaseServiceError error)
    {
        var result = Request<List<CoinbaseProduct>>(Api.Endpoints.Currencies, token);

        error = result.Error;
        return result.Content;
    }

    internal IList<CoinbaseCandle> GetCandles(string symbol, DateTime from, DateTime to, long granularity,
        CancellationToken token, out CoinbaseServiceError error)
    {
        // Both bounds are formatted with seven fractional-second digits and no zone suffix.
        // Granularity is passed through unchanged.
        var result = Request<List<CoinbaseCandle>>(
            $"{Api.Endpoints.Products}/{symbol}{Api.Endpoints.Candles}?" +
            $"start={from:yyyy-MM-ddTHH:mm:ss.fffffff}&" +
            $"end={to:yyyy-MM-ddTHH:mm:ss.fffffff}&" +
            $"granularity={granularity}", token);

        error = result.Error;
        return result.Content;
    }

    /// <summary>
    /// The int.MaxValue defaults mean "not set", so those cursors are left out of the query. For
    /// example, count 250 with before 5 gives "?limit=100&amp;before=5".
    /// </summary>
    internal IList<CoinbaseTrade> GetTrades(string symbol, CancellationToken token, out CoinbaseServiceError error,
        long before = int.MaxValue, long after = int.MaxValue, int count = 100)
    {
        // endpoint max value
        if (count > 100)
            count = 100;

        var requestBuilder = $"?limit={count}";

        if (before != int.MaxValue)
            requestBuilder += $"&before={before}";

        if (after != int.MaxValue)
            requestBuilder += $"&after={after}";

        var result = Request<List<CoinbaseTrade>>(Api.Endpoints.Products + "/" + symbol + Api.Endpoints.Trades + requestBuilder, token);
        error = result.Error;
        return result.Content;
    }

    internal CoinbaseTicker GetTicker(string symbol, CancellationToken token, out CoinbaseServiceError error)
    {
        var result = Request<CoinbaseTicker>(Api.Endpoints.Products + "/" + symbol + Api.Endpoints.Ticker, token);

        error = result.Error;
        return result.Content;
    }

    /// <summary>
    /// These methods only queue a request. The socket message is sent later, when the processor
    /// raises GetNewRequests.
    /// </summary>
    internal void SubscribeLiveQuote(string symbolId, CancellationToken token)
    {
        _processor.Push(new CoinbaseSubscribeMessage(CoinbaseRequestType.subscribed, symbolId, CoinbaseQuoteType.quote));
    }

    internal void SubscribeLevel2(string symbolId, CancellationToken token)
    {
        _processor.Push(new CoinbaseSubscribeMessage(CoinbaseRequestType.subscribed, symbolId, CoinbaseQuoteType.level2));
    }

    internal void SubscribeLast(string symbolId, CancellationToken token)
    {
        _processor.Push(new CoinbaseSubscribeMessage(CoinbaseRequestType.subscribed, symbolId, CoinbaseQuoteType.last));
    }

    internal void UnsubscribeLast(string symbolId, CancellationToken token)
    {
        _processor.Push(new CoinbaseSubscribeMessage(CoinbaseRequestType.unsubscribed, symbolId, CoinbaseQuoteType.last));
    }

    internal void UnsubscribeLevel2(string symbolId, CancellationToken token)
    {
        _processor.Push(new CoinbaseSubscribeMessage(CoinbaseRequestType.unsubscribed, symbolId, CoinbaseQuoteType.level2));
    }

    internal void UnsubscribeLiveQuote(string symbolId, CancellationToken token)
    {
        _processor.Push(new CoinbaseSubscribeMessage(CoinbaseRequestType.unsubscribed, symbolId, CoinbaseQuoteType.quote));
    }

    private void WaitConnection(CancellationToken token)
    {
        // This separate 30-second source bounds the wait even when the caller's token is never
        // cancelled. The loop checks every 100 ms.
        var reserCancelationToken = new CancellationTokenSource
            ( TimeSpan.FromMilliseconds( CoinbaseConstants.WaitingOperationTimeoutMs ) );

        while (!token.IsCancellationRequested &&
               !reserCancelationToken.IsCancellationRequested &&
               !IsConnected)
        {
            Thread.Sleep(100);
        }
    }

    /// <summary>
    /// Sends a synchronous GET to the base URL combined with the endpoint. On a non-success status
    /// it fills Error with the reason phrase and numeric code and leaves Content at its default. On
    /// success it deserializes the body by streaming it.
    /// </summary>
    private CoinbaseWebsocketResult<TResult> Request<TResult>(string endPoint, CancellationToken token)
    {
        var url = new Uri(new Uri(Api.GetBaseUrl()), endPoint);
        var request = new HttpRequestMessage(HttpMethod.Get, url);

        var response = _httpClient.Send(request, token);
        var result = new CoinbaseWebsocketResult<TResult>();

        if (!response.IsSuccessStatusCode)
        {
            result.Error = new CoinbaseServiceError
            {
                ErrorMessage = response.ReasonPhrase,
                StatusCode = (int)response.StatusCode
            };
            return result;
        }

        using var contentStream = response.Content.ReadAsStream(token);
        using var streamReader = new StreamReader(contentStream);
        using var jsonTextReader = new JsonTextReader(streamReader);

        var serializer = new JsonSerializer();
        var content = serializer.Deserialize<TResult>(jsonTextReader);

        result.Content = content;
        return result;
    }
}
