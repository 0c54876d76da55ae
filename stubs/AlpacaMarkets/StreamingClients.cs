// Stands in for: the streaming clients of the broker's C# SDK (Alpaca.Markets) that 039_AlpacaVendor calls: the
// trading stream (order updates) and the stock and crypto data streams with their per-symbol subscriptions. Each is
// one WebSocket: it authenticates with the key, sends subscribe/unsubscribe messages and hands every data message to
// the subscription of its channel and symbol.
using System.Collections.Concurrent;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;

namespace Alpaca.Markets;

public interface IStreamingClientBase : IDisposable
{
    event Action SocketOpened;
    event Action SocketClosed;
    event Action<Exception> OnError;
    Task<AuthStatus> ConnectAndAuthenticateAsync(CancellationToken cancellationToken = default);
    Task DisconnectAsync(CancellationToken cancellationToken = default);
}

public interface IAlpacaStreamingClient : IStreamingClientBase
{
    event Action<ITradeUpdate> OnTradeUpdate;
}

public interface IAlpacaDataSubscription
{
    IReadOnlyList<string> Streams { get; }
}

public interface IAlpacaDataSubscription<out TItem> : IAlpacaDataSubscription
{
    event Action<TItem> Received;
}

public interface ISubscriptionHandler : IStreamingClientBase
{
    ValueTask SubscribeAsync(IAlpacaDataSubscription subscription, CancellationToken cancellationToken = default);
    ValueTask UnsubscribeAsync(IAlpacaDataSubscription subscription, CancellationToken cancellationToken = default);
}

public interface IAlpacaDataStreamingClient : ISubscriptionHandler
{
    IAlpacaDataSubscription<ITrade> GetTradeSubscription(string symbol);
    IAlpacaDataSubscription<IQuote> GetQuoteSubscription(string symbol);
    IAlpacaDataSubscription<IBar> GetMinuteBarSubscription(string symbol);
    IAlpacaDataSubscription<IBar> GetDailyBarSubscription(string symbol);
}

public interface IAlpacaCryptoStreamingClient : IAlpacaDataStreamingClient
{
    IAlpacaDataSubscription<IOrderBook> GetOrderBookSubscription(string symbol);
}

internal abstract class StreamingClient : IStreamingClientBase
{
    private readonly Uri address;
    private readonly SemaphoreSlim sendLock = new(1, 1);
    private ClientWebSocket socket;
    private bool closing;

    protected StreamingClient(Uri address, SecurityKey key)
    {
        this.address = address;
        Key = key;
    }

    protected SecurityKey Key { get; }

    /// <summary>Completed with the server's answer to the authentication.</summary>
    protected TaskCompletionSource<AuthStatus> Authentication { get; private set; }

    public event Action SocketOpened;
    public event Action SocketClosed;
    public event Action<Exception> OnError;

    public async Task<AuthStatus> ConnectAndAuthenticateAsync(CancellationToken cancellationToken = default)
    {
        closing = false;
        Authentication = new TaskCompletionSource<AuthStatus>(TaskCreationOptions.RunContinuationsAsynchronously);
        socket = new ClientWebSocket();
        await socket.ConnectAsync(address, cancellationToken).ConfigureAwait(false);
        SocketOpened?.Invoke();
        _ = Task.Run(() => ReceiveLoop(socket));
        await SendAsync(Key.AuthMessage, cancellationToken).ConfigureAwait(false);
        return await Authentication.Task.WaitAsync(cancellationToken).ConfigureAwait(false);
    }

    public async Task DisconnectAsync(CancellationToken cancellationToken = default)
    {
        closing = true;
        var current = socket;
        if (current is { State: WebSocketState.Open })
        {
            try
            {
                await current.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, cancellationToken).ConfigureAwait(false);
            }
            catch (Exception)
            {
                // the socket went away during the close handshake
            }
        }
    }

    protected async Task SendAsync(object message, CancellationToken cancellationToken = default)
    {
        var bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(message));
        await sendLock.WaitAsync(cancellationToken).ConfigureAwait(false);
        try
        {
            await socket.SendAsync(bytes, WebSocketMessageType.Text, true, cancellationToken).ConfigureAwait(false);
        }
        finally
        {
            sendLock.Release();
        }
    }

    protected abstract void OnMessage(JsonElement message);

    protected void RaiseError(Exception exception) => OnError?.Invoke(exception);

    private async Task ReceiveLoop(ClientWebSocket current)
    {
        var buffer = new byte[64 * 1024];
        var message = new MemoryStream();
        try
        {
            while (current.State == WebSocketState.Open)
            {
                var result = await current.ReceiveAsync(buffer, CancellationToken.None).ConfigureAwait(false);
                if (result.MessageType == WebSocketMessageType.Close)
                    break;
                message.Write(buffer, 0, result.Count);
                if (!result.EndOfMessage)
                    continue;

                using (var document = JsonDocument.Parse(message.ToArray()))
                {
                    if (document.RootElement.ValueKind == JsonValueKind.Array)
                        foreach (var item in document.RootElement.EnumerateArray())
                            Handle(item);
                    else
                        Handle(document.RootElement);
                }
                message.SetLength(0);
            }
        }
        catch (Exception exception) when (!closing)
        {
            RaiseError(exception);
        }
        catch (Exception)
        {
            // closed by this side
        }

        Authentication.TrySetResult(AuthStatus.Unauthorized);
        SocketClosed?.Invoke();
    }

    private void Handle(JsonElement item)
    {
        try
        {
            OnMessage(item);
        }
        catch (Exception exception)
        {
            RaiseError(exception);
        }
    }

    public void Dispose()
    {
        closing = true;
        socket?.Dispose();
    }
}

/// <summary>The trading stream: authorization, then listening to order updates.</summary>
internal sealed class AlpacaStreamingClient(Uri address, SecurityKey key) : StreamingClient(address, key), IAlpacaStreamingClient
{
    public event Action<ITradeUpdate> OnTradeUpdate;

    protected override void OnMessage(JsonElement message)
    {
        var data = message.TryGetProperty("data", out var d) ? d : default;
        switch (message.GetProperty("stream").GetString())
        {
            case "authorization":
                if (data.GetProperty("status").GetString() == "authorized")
                    _ = SendAsync(new { action = "listen", data = new { streams = new[] { "trade_updates" } } });
                else
                    Authentication.TrySetResult(AuthStatus.Unauthorized);
                break;
            case "listening":
                Authentication.TrySetResult(AuthStatus.Authorized);
                break;
            case "trade_updates":
                OnTradeUpdate?.Invoke(Json.Read<JsonTradeUpdate>(data));
                break;
        }
    }
}

/// <summary>The stock or crypto data stream: its messages carry a type "T" and a symbol "S".</summary>
internal sealed class AlpacaDataStreamingClient(Uri address, SecurityKey key) : StreamingClient(address, key), IAlpacaCryptoStreamingClient
{
    private readonly ConcurrentDictionary<string, IDispatch> subscriptions = new();

    private interface IDispatch
    {
        void Dispatch(JsonElement message);
    }

    private sealed class Subscription<T, TJson>(string channel, string symbol) : IAlpacaDataSubscription<T>, IDispatch where TJson : T
    {
        public string Channel { get; } = channel;
        public string Symbol { get; } = symbol;
        public IReadOnlyList<string> Streams => new[] { Channel + "." + Symbol };

        public event Action<T> Received;

        public void Dispatch(JsonElement message) => Received?.Invoke(Json.Read<TJson>(message));
    }

    private IAlpacaDataSubscription<T> Get<T, TJson>(string channel, string symbol) where TJson : T
        => (IAlpacaDataSubscription<T>)subscriptions.GetOrAdd(channel + "." + symbol, _ => new Subscription<T, TJson>(channel, symbol));

    public IAlpacaDataSubscription<ITrade> GetTradeSubscription(string symbol) => Get<ITrade, JsonTrade>("trades", symbol);

    public IAlpacaDataSubscription<IQuote> GetQuoteSubscription(string symbol) => Get<IQuote, JsonQuote>("quotes", symbol);

    public IAlpacaDataSubscription<IBar> GetMinuteBarSubscription(string symbol) => Get<IBar, JsonBar>("bars", symbol);

    public IAlpacaDataSubscription<IBar> GetDailyBarSubscription(string symbol) => Get<IBar, JsonBar>("dailyBars", symbol);

    public IAlpacaDataSubscription<IOrderBook> GetOrderBookSubscription(string symbol) => Get<IOrderBook, JsonOrderBook>("orderbooks", symbol);

    public ValueTask SubscribeAsync(IAlpacaDataSubscription subscription, CancellationToken cancellationToken = default)
        => Change("subscribe", subscription, cancellationToken);

    public ValueTask UnsubscribeAsync(IAlpacaDataSubscription subscription, CancellationToken cancellationToken = default)
        => Change("unsubscribe", subscription, cancellationToken);

    private ValueTask Change(string action, IAlpacaDataSubscription subscription, CancellationToken cancellationToken)
    {
        var message = new Dictionary<string, object> { ["action"] = action };
        foreach (var stream in subscription.Streams)
        {
            var parts = stream.Split('.', 2);
            message[parts[0]] = new[] { parts[1] };
        }
        return new ValueTask(SendAsync(message, cancellationToken));
    }

    private static readonly Dictionary<string, string> Channels = new()
    {
        ["t"] = "trades", ["q"] = "quotes", ["b"] = "bars", ["d"] = "dailyBars", ["o"] = "orderbooks"
    };

    protected override void OnMessage(JsonElement message)
    {
        var type = message.GetProperty("T").GetString();
        switch (type)
        {
            case "success":
                if (message.GetProperty("msg").GetString() == "authenticated")
                    Authentication.TrySetResult(AuthStatus.Authorized);
                return;
            case "error":
                var code = message.TryGetProperty("code", out var c) ? c.GetInt32() : 0;
                var text = message.TryGetProperty("msg", out var m) ? m.GetString() : type;
                if (!Authentication.Task.IsCompleted && code is 401 or 402 or 406)
                    Authentication.TrySetResult(code == 406 ? AuthStatus.TooManyConnections : AuthStatus.Unauthorized);
                else
                    RaiseError(new RestClientErrorException(code, text));
                return;
        }

        if (Channels.TryGetValue(type, out var channel)
            && subscriptions.TryGetValue(channel + "." + message.GetProperty("S").GetString(), out var subscription))
            subscription.Dispatch(message);
    }
}
