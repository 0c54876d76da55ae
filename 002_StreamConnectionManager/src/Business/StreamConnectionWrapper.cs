using System.Net.WebSockets;
using System.Text;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace StreamConnectionManager.Business;

/// <summary>
/// One WebSocket connection of a manager (System.Net.WebSockets.ClientWebSocket). The exchange
/// framing is left to the adapter the config's StreamAdapterFactory makes for this connection;
/// the wrapper is the adapter's IStreamSender, runs the receive loop, keeps the set of streams
/// subscribed here and reports messages, errors and an unexpected close.
/// </summary>
internal class StreamConnectionWrapper : IStreamSender
{
    private static readonly TimeSpan ConnectTimeout = TimeSpan.FromSeconds(15);
    private static readonly TimeSpan CloseTimeout = TimeSpan.FromSeconds(2);

    private readonly StreamConnectionManagerConfig config;
    private readonly StreamConnectionLibrary library;
    private readonly HashSet<StreamMetadata> subscribedStreams;
    private readonly object streamsLocker = new();
    private readonly SemaphoreSlim sendLocker = new(1, 1);

    private ClientWebSocket socket;
    private IStreamConnectionAdapter adapter;
    private Uri uri;
    private volatile bool closing;

    public StreamConnectionWrapper(StreamConnectionKey key, StreamConnectionLibrary library, StreamConnectionManagerConfig config)
    {
        Key = key;
        this.library = library;
        this.config = config;
        Id = Guid.NewGuid().ToString("N");
        subscribedStreams = new HashSet<StreamMetadata>();
    }

    public event EventHandler<StreamConnectionEventArgs> Message;
    public event EventHandler<StreamConnectionEventArgs> Error;
    public event EventHandler<StreamConnectionEventArgs> Disconnected;
    public event EventHandler<StreamConnectionEventArgs> DebugLog;

    public string Id { get; }

    public StreamConnectionKey Key { get; }

    public bool IsConnected => socket?.State == WebSocketState.Open;

    /// <summary>
    /// When the current socket opened (UTC); default until the first connect.
    /// </summary>
    public DateTime ConnectedTime { get; private set; }

    public StreamMetadata[] SubscribedStreams
    {
        get
        {
            lock (streamsLocker)
                return subscribedStreams.ToArray();
        }
    }

    public bool Connect(Uri uri, CancellationToken cancellationToken)
    {
        this.uri = uri;

        try
        {
            var (newSocket, newAdapter) = Open(cancellationToken);
            socket = newSocket;
            adapter = newAdapter;
            ConnectedTime = DateTime.UtcNow;

            OnDebugLog("Connected: " + Format());
            StartReceiving(newSocket, newAdapter);
            return true;
        }
        catch (Exception ex)
        {
            OnError(new StreamConnectionError(ex));
            return false;
        }
    }

    public void Disconnect()
    {
        closing = true;
        var current = socket;
        OnDebugLog("Disconnect: " + Format());
        Close(current);
    }

    public void Subscribe(StreamMetadata[] streams, CancellationToken cancellationToken)
    {
        lock (streamsLocker)
        {
            foreach (var stream in streams)
                subscribedStreams.Add(stream);
        }

        adapter.Subscribe(streams, cancellationToken);
    }

    public void Unsubscribe(StreamMetadata[] streams, CancellationToken cancellationToken)
    {
        lock (streamsLocker)
        {
            foreach (var stream in streams)
                subscribedStreams.Remove(stream);
        }

        if (IsConnected)
            adapter.Unsubscribe(streams, cancellationToken);
    }

    public object SendRequest(object message, CancellationToken cancellationToken)
    {
        return adapter.SendRequest(message, cancellationToken);
    }

    public void Ping(CancellationToken cancellationToken)
    {
        adapter.Ping(cancellationToken);
    }

    /// <summary>
    /// Opens a fresh socket with a fresh adapter, subscribes this connection's streams on it and
    /// then drops the old socket without reporting a disconnect.
    /// </summary>
    public void SilentReconnect()
    {
        var oldSocket = socket;

        var (newSocket, newAdapter) = Open(CancellationToken.None);
        socket = newSocket;
        adapter = newAdapter;
        ConnectedTime = DateTime.UtcNow;
        StartReceiving(newSocket, newAdapter);

        var streams = SubscribedStreams;
        if (streams.Length > 0)
            newAdapter.Subscribe(streams, CancellationToken.None);

        Close(oldSocket);
    }

    public string Format()
    {
        return $"Id: {Id}, Topic: {Key?.Topic}, Arguments: {Key?.Arguments}, Library: {library}, Url: {uri}, Streams: {SubscribedStreams.Length}";
    }

    #region IStreamSender

    public void Send(string message, CancellationToken cancellationToken)
    {
        Send(Encoding.UTF8.GetBytes(message), WebSocketMessageType.Text, cancellationToken);
    }

    public void Send(byte[] data, CancellationToken cancellationToken)
    {
        Send(data, WebSocketMessageType.Binary, cancellationToken);
    }

    private void Send(byte[] data, WebSocketMessageType type, CancellationToken cancellationToken)
    {
        var current = socket ?? throw new InvalidOperationException("Not connected");

        sendLocker.Wait(cancellationToken);
        try
        {
            current.SendAsync(new ArraySegment<byte>(data), type, true, cancellationToken).GetAwaiter().GetResult();
        }
        finally
        {
            sendLocker.Release();
        }
    }

    #endregion

    #region Private

    private (ClientWebSocket, IStreamConnectionAdapter) Open(CancellationToken cancellationToken)
    {
        var newAdapter = config.StreamAdapterFactory?.Invoke(Key?.Topic)
                         ?? throw new InvalidOperationException("No stream adapter for " + Key);

        var newSocket = new ClientWebSocket();

        using var timeout = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
        timeout.CancelAfter(ConnectTimeout);

        try
        {
            newSocket.ConnectAsync(uri, timeout.Token).GetAwaiter().GetResult();
        }
        catch
        {
            newSocket.Dispose();
            throw;
        }

        // Sends of the new adapter go to whichever socket is current, which is the new one once
        // it is swapped in.
        newAdapter.StreamSender = this;
        return (newSocket, newAdapter);
    }

    private void StartReceiving(ClientWebSocket webSocket, IStreamConnectionAdapter webSocketAdapter)
    {
        var thread = new Thread(() => ReceiveLoop(webSocket, webSocketAdapter))
        {
            IsBackground = true,
            Name = "Stream " + Id
        };
        thread.Start();
    }

    private void ReceiveLoop(ClientWebSocket webSocket, IStreamConnectionAdapter webSocketAdapter)
    {
        var buffer = new byte[16 * 1024];
        var message = new MemoryStream();
        StreamConnectionError closeError = null;

        try
        {
            while (webSocket.State == WebSocketState.Open)
            {
                var result = webSocket.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None).GetAwaiter().GetResult();

                if (result.MessageType == WebSocketMessageType.Close)
                {
                    closeError = new StreamConnectionError("Connection closed by the server: " + result.CloseStatus + " " + result.CloseStatusDescription)
                    {
                        Code = (int?)result.CloseStatus
                    };
                    break;
                }

                message.Write(buffer, 0, result.Count);

                if (!result.EndOfMessage)
                    continue;

                var data = message.ToArray();
                message.SetLength(0);

                ProcessMessage(webSocketAdapter, result.MessageType, data);
            }
        }
        catch (Exception ex)
        {
            closeError = new StreamConnectionError(ex);
        }

        // A socket replaced by a silent reconnection, or closed on request, ends quietly.
        if (closing || !ReferenceEquals(webSocket, socket))
            return;

        Close(webSocket);

        OnDebugLog("Disconnected: " + Format());
        Disconnected?.Invoke(this, new StreamConnectionEventArgs
        {
            Error = closeError ?? new StreamConnectionError("Connection closed")
        });
    }

    private void ProcessMessage(IStreamConnectionAdapter webSocketAdapter, WebSocketMessageType type, byte[] data)
    {
        try
        {
            bool parsed;
            StreamMetadata streamMetadata;
            object parsedMessage;
            string text = null;

            if (type == WebSocketMessageType.Text)
            {
                text = Encoding.UTF8.GetString(data);
                parsed = webSocketAdapter.TryParseMessage(text, out streamMetadata, out parsedMessage);
            }
            else
            {
                parsed = webSocketAdapter.TryParseMessage(data, out streamMetadata, out parsedMessage);
            }

            if (parsed)
            {
                Message?.Invoke(this, new StreamConnectionEventArgs
                {
                    Text = text,
                    Data = text == null ? data : null,
                    StreamMetadata = streamMetadata,
                    ParsedMessage = parsedMessage
                });
            }
        }
        catch (Exception ex)
        {
            OnError(new StreamConnectionError(ex));
        }
    }

    private static void Close(ClientWebSocket webSocket)
    {
        if (webSocket is null)
            return;

        try
        {
            if (webSocket.State == WebSocketState.Open)
            {
                using var cts = new CancellationTokenSource(CloseTimeout);
                webSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, cts.Token).GetAwaiter().GetResult();
            }
        }
        catch
        {
            // the socket is dropped below anyway
        }
        finally
        {
            webSocket.Abort();
            webSocket.Dispose();
        }
    }

    private void OnError(StreamConnectionError error)
    {
        Error?.Invoke(this, new StreamConnectionEventArgs { Error = error });
    }

    private void OnDebugLog(string text)
    {
        DebugLog?.Invoke(this, new StreamConnectionEventArgs { Text = text });
    }

    #endregion
}
