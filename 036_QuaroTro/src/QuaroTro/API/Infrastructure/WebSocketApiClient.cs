/*
 * Runs a JSON request, reply and subscription protocol over one WebSocket connection. Connect
 * opens the socket and attaches the handlers. Authorize sends a token through SendRequest, and
 * Subscribe records which subscriber owns a channel before sending. OnMessageReceived echoes back
 * "{}" frames and splits multi-line frames into JSON documents for ProcessMessage, which completes
 * a waiting request by its id or raises DataReceived for subscription replies and channel pushes.
 * Socket errors and closes are stored in LastError and raised through ErrorOccurred, and
 * Disconnect closes the socket and clears all three lookup tables.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Text.Json;
using System.Threading;
using TradingPlatform.BusinessLayer;
using SuperSocket.ClientEngine;
using WebSocket4Net;
using ErrorEventArgs = SuperSocket.ClientEngine.ErrorEventArgs;
using TradingPlatform.BusinessLayer.Integration;
using QuaroTro.API.Messages;

namespace QuaroTro.API.Infrastructure;

internal class WebSocketApiClient
{
    private const string PingMessage = "{}";

    private const char LineSeparator = '\n';

    private const string IdProperty = "id";

    private const string PushProperty = "push";

    private const string ChannelProperty = "channel";

    private const string PubProperty = "pub";

    private const string SubscribeProperty = "subscribe";

    private readonly WebSocket webSocket;

    private readonly JsonSerializerOptions serializerOptions;

    private readonly ConcurrentDictionary<long, ResponseWaiter<JsonDocument>> responseWaiters;

    /// <summary>
    /// Maps request id to channel for subscriptions whose reply has not arrived; an entry is
    /// removed only when the matching reply carries a "subscribe" property.
    /// </summary>
    private readonly IDictionary<long, string> pendingSubscriptions;

    /// <summary>
    /// Maps channel to subscriber id; a second subscription to the same channel overwrites the
    /// earlier subscriber.
    /// </summary>
    private readonly IDictionary<string, string> channelSubscribers;

    private CancellationTokenSource connectTimeoutSource;

    private string lastError;

    internal event ChannelDataHandler DataReceived;

    internal event ConnectionErrorHandler ErrorOccurred;

    public WebSocketState State => webSocket.State;

    /// <summary>
    /// Holds the text of the latest socket error or close; Disconnect does not clear it, so it
    /// stays until the next one replaces it.
    /// </summary>
    internal string LastError
    {
        get
        {
            return lastError;
        }
        private set
        {
            lastError = value;
        }
    }

    public WebSocketApiClient(string url)
    {
        webSocket = new WebSocket(url, (string)null, (List<KeyValuePair<string, string>>)null, (List<KeyValuePair<string, string>>)null, (string)null, (string)null, WebSocketVersion.None, (EndPoint)null, System.Security.Authentication.SslProtocols.Tls12 | System.Security.Authentication.SslProtocols.Tls13);
        pendingSubscriptions = new ConcurrentDictionary<long, string>();
        channelSubscribers = new ConcurrentDictionary<string, string>();
        responseWaiters = new ConcurrentDictionary<long, ResponseWaiter<JsonDocument>>();
    }

    internal bool Connect(CancellationToken cancellationToken, out string error)
    {
        error = null;
        // The 10-second timeout is linked with the caller's token, and Wait throws
        // OperationCanceledException when either fires, so a slow or cancelled open ends in an
        // exception, not a false return.
        connectTimeoutSource = new CancellationTokenSource(TimeSpan.FromSeconds(10.0));
        using var cancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, connectTimeoutSource.Token);
        webSocket.OpenAsync().Wait(cancellationTokenSource.Token);
        // Handlers are removed before being added, so calling Connect again on the same client
        // leaves exactly one subscription per event.
        webSocket.MessageReceived -= new EventHandler<MessageReceivedEventArgs>(OnMessageReceived);
        webSocket.Error -= new EventHandler<ErrorEventArgs>(OnError);
        webSocket.Closed -= new EventHandler(OnClosed);
        webSocket.MessageReceived += new EventHandler<MessageReceivedEventArgs>(OnMessageReceived);
        webSocket.Error += new EventHandler<ErrorEventArgs>(OnError);
        webSocket.Closed += new EventHandler(OnClosed);
        return State == WebSocketState.Open;
    }

    internal void Disconnect()
    {
        // The timeout source is disposed and the tables are cleared even when the socket is
        // already closed; the socket itself is closed only while open or connecting.
        connectTimeoutSource?.Dispose();
        if (webSocket != null)
        {
            if (webSocket.State == WebSocketState.Open || webSocket.State == WebSocketState.Connecting)
            {
                webSocket.Close();
            }
        }
        pendingSubscriptions.Clear();
        channelSubscribers.Clear();
        responseWaiters.Clear();
    }

    private void OnError(object sender, ErrorEventArgs e)
    {
        LastError = e.Exception.GetFullMessageRecursive();
        ErrorOccurred?.Invoke(LastError);
    }

    private void OnMessageReceived(object sender, MessageReceivedEventArgs e)
    {
        // A frame that is exactly "{}" is sent back unchanged and never parsed.
        if (TryHandlePing(e.Message))
        {
            return;
        }
        ReadOnlySpan<char> delims = e.Message.AsSpan();
        // Only frames containing a newline are split; EnumerateLines then also breaks on other
        // line endings such as \r\n.
        if (delims.Contains('\n'))
        {
            SpanLineEnumerator enumerator = delims.EnumerateLines();
            try
            {
                while (enumerator.MoveNext())
                {
                    ReadOnlySpan<char> delim = enumerator.Current;
                    if (delim.IsWhiteSpace())
                    {
                        continue;
                    }
                    // Empty lines are skipped; invalid JSON makes Deserialize throw, which stops
                    // the remaining lines of this frame.
                    JsonDocument jsonDocument = JsonSerializer.Deserialize<JsonDocument>(delim, serializerOptions);
                    ProcessMessage(jsonDocument);
                }
                // Returning here keeps a multi-line frame from also being parsed whole below.
                return;
            }
            finally
            {
                enumerator.Dispose();
            }
        }
        JsonDocument jsonDocument2 = JsonSerializer.Deserialize<JsonDocument>(delims, serializerOptions);
        ProcessMessage(jsonDocument2);
    }

    private void OnClosed(object sender, EventArgs e)
    {
        // Only ClosedEventArgs carry a code and reason, so other close events leave LastError
        // unchanged.
        if (!(e is ClosedEventArgs closedEventArgs))
        {
            return;
        }
        // Formats as "[code] reason": code 1000 with reason "bye" gives "[1000] bye".
        LastError = new StringBuilder().Append('[').Append(closedEventArgs.Code).Append(']').Append(' ')
            .Append(closedEventArgs.Reason)
            .ToString();
        ErrorOccurred?.Invoke(LastError);
    }

    private void ProcessMessage(JsonDocument message)
    {
        // Messages with an "id" are replies; GetInt64 throws if the id is not a number that fits
        // in a long.
        if (message.RootElement.TryGetProperty(IdProperty, out var value))
        {
            long key = value.GetInt64();
            // A registered waiter takes precedence: the document is handed over and marked
            // finished, and no subscription handling runs for that id.
            if (responseWaiters.TryGetValue(key, out var value2))
            {
                value2.Response = message;
                value2.isFinish = true;
                return;
            }
            // For a subscription sent with id 7 on channel c, a reply with id 7 and a "subscribe"
            // property removes the pending entry and passes that property to c's subscriber with
            // true. A reply with id 7 but no "subscribe" property leaves the entry in place.
            if (pendingSubscriptions.TryGetValue(key, out var value3) && message.RootElement.TryGetProperty(SubscribeProperty, out var value4))
            {
                pendingSubscriptions.Remove(key);
                if (channelSubscribers.TryGetValue(value3, out var value5))
                {
                    DataReceived?.Invoke(ref value4, value3, value5, true);
                }
            }
        }
        else if (message.RootElement.TryGetProperty(PushProperty, out var value6) && value6.TryGetProperty(ChannelProperty, out value) && value6.TryGetProperty(PubProperty, out var value7))
        {
            // The reused value variable now holds the push's channel element. A JSON null channel,
            // or one with no recorded subscriber, is dropped; otherwise the "pub" element is
            // passed with false.
            if (value.GetString() is string key2 && channelSubscribers.TryGetValue(key2, out var value8))
            {
                DataReceived?.Invoke(ref value7, key2, value8, false);
            }
        }
    }

    private bool TryHandlePing(string message)
    {
        if (!message.Equals("{}"))
        {
            return false;
        }
        SendRaw(message, CancellationToken.None);
        return true;
    }

    internal bool Authorize(string token, CancellationToken cancellationToken, out string error)
    {
        ConnectRequest request = new ConnectRequest
        {
            Connect = new TokenPayload
            {
                Token = token
            }
        };
        ConnectResponse response = SendRequest<ConnectResponse>(request, cancellationToken);
        // On a null response the error falls back to LastError, which may itself be null, and the
        // result is false.
        error = response?.Error ?? LastError;
        return response?.IsSuccess ?? false;
    }

    internal void Subscribe(SubscriptionRequest request, string subscriberId, CancellationToken cancellationToken)
    {
        if (request.Subscribe != null)
        {
            // Both tables are filled before sending so that a quick reply can be matched. Requests
            // without Subscribe, such as unsubscribes, are sent without touching the tables.
            pendingSubscriptions[request.Id] = request.Subscribe.Channel;
            channelSubscribers[request.Subscribe.Channel] = subscriberId;
        }
        Send(request, cancellationToken);
    }

    public T? SendRequest<T>(WsRequest request, CancellationToken cancellationToken) where T : class
    {
        // The waiter is registered before sending so that a fast reply finds it in ProcessMessage.
        ResponseWaiter<JsonDocument> responseWaiter = new ResponseWaiter<JsonDocument>(request.Id);
        responseWaiters.TryAdd(request.Id, responseWaiter);
        Send(request, cancellationToken);
        responseWaiter.WaitForResponse(TimeSpan.FromSeconds(10.0), cancellationToken);
        // The waiter is removed whether or not a reply came, so a late reply with this id finds no
        // waiter.
        responseWaiters.TryRemove(request.Id, out var _);
        JsonDocument value = responseWaiter.Response;
        if (value == null)
        {
            return null;
        }
        return JsonSerializer.Deserialize<T>(value, serializerOptions);
    }

    private void SendRaw(string message, CancellationToken cancellationToken)
    {
        webSocket.Send(message);
    }

    private void Send(object request, CancellationToken cancellationToken)
    {
        SendRaw(JsonSerializer.Serialize(request, serializerOptions), cancellationToken);
    }
}
