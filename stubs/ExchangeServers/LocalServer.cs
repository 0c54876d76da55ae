// Stands in for: the exchanges' HTTP and WebSocket front ends. A small server on 127.0.0.1 (free
// port) that answers plain HTTP requests through a handler and upgrades WebSocket requests to
// sessions (System.Net.WebSockets over a TcpListener).
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;

namespace ExchangeServers;

public sealed class HttpRequestData
{
    public string Method { get; init; }
    public string Path { get; init; }
    public string Query { get; init; }
    public IReadOnlyDictionary<string, string> Headers { get; init; }
    public string Body { get; init; }

    /// <summary>
    /// Query parameters, URL-decoded.
    /// </summary>
    public IReadOnlyDictionary<string, string> QueryParameters =>
        (Query ?? string.Empty).Split('&', StringSplitOptions.RemoveEmptyEntries)
            .Select(p => p.Split('=', 2))
            .ToDictionary(p => p[0], p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);

    public string Header(string name) => Headers.TryGetValue(name.ToLowerInvariant(), out var v) ? v : null;
}

public sealed record HttpResponseData(int Status, string Body, string ContentType = "application/json");

public sealed class WebSocketSession
{
    private readonly WebSocket socket;
    private readonly TcpClient client;
    private readonly SemaphoreSlim sendLock = new(1, 1);

    internal WebSocketSession(WebSocket socket, TcpClient client, string path)
    {
        this.socket = socket;
        this.client = client;
        Path = path;
    }

    public string Path { get; }

    /// <summary>
    /// Free per-session state of the server logic (subscriptions, authorisation).
    /// </summary>
    public ConcurrentDictionary<string, object> State { get; } = new();

    public bool IsOpen => socket.State == WebSocketState.Open;

    public void Send(string text)
    {
        sendLock.Wait();
        try
        {
            if (socket.State == WebSocketState.Open)
                socket.SendAsync(Encoding.UTF8.GetBytes(text), WebSocketMessageType.Text, true, CancellationToken.None).GetAwaiter().GetResult();
        }
        catch
        {
            // the peer went away
        }
        finally
        {
            sendLock.Release();
        }
    }

    /// <summary>
    /// Cuts the TCP connection without a close handshake, as a network failure would.
    /// </summary>
    public void Drop()
    {
        try { client.Client.Shutdown(SocketShutdown.Both); } catch { }
        client.Close();
        socket.Abort();
    }

    internal Task ReceiveAsync(Func<WebSocketSession, string, Task> onMessage) => ReceiveLoop(onMessage);

    private async Task ReceiveLoop(Func<WebSocketSession, string, Task> onMessage)
    {
        var buffer = new byte[64 * 1024];
        var message = new MemoryStream();
        try
        {
            while (socket.State == WebSocketState.Open)
            {
                var result = await socket.ReceiveAsync(buffer, CancellationToken.None);
                if (result.MessageType == WebSocketMessageType.Close)
                {
                    await socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None);
                    break;
                }

                message.Write(buffer, 0, result.Count);
                if (!result.EndOfMessage)
                    continue;

                // Text and binary frames both carry UTF-8 JSON here.
                var text = Encoding.UTF8.GetString(message.ToArray());
                message.SetLength(0);
                await onMessage(this, text);
            }
        }
        catch
        {
            // connection ended
        }
        finally
        {
            client.Close();
        }
    }
}

/// <summary>
/// One listener for HTTP and WebSocket on 127.0.0.1 and a free port.
/// </summary>
public class LocalServer : IDisposable
{
    private readonly TcpListener listener;
    private readonly CancellationTokenSource stop = new();
    private readonly ConcurrentDictionary<WebSocketSession, byte> sessions = new();

    public LocalServer()
    {
        listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Port = ((IPEndPoint)listener.LocalEndpoint).Port;
        _ = AcceptLoop();
    }

    public int Port { get; }

    public string HttpUrl => $"http://127.0.0.1:{Port}";

    // By host name: WebSocket4Net's client (on SuperSocket.ClientEngine 0.9.0) now and then never completes a connect to
    // an IP address (about 1 in 500 opens under load, stuck in Connecting); to a host name it takes another path that does.
    public string WsUrl(string path) => $"ws://localhost:{Port}{path}";

    public WebSocketSession[] Sessions => sessions.Keys.Where(s => s.IsOpen).ToArray();

    /// <summary>
    /// Number of WebSocket connections accepted so far.
    /// </summary>
    public int AcceptedSessions;

    protected virtual HttpResponseData OnHttp(HttpRequestData request) => new(404, "{}");

    protected virtual void OnConnected(WebSocketSession session) { }

    /// <summary>
    /// The subprotocol a server answers to the one a client asks for; none by default.
    /// </summary>
    protected virtual string SubProtocol(string requested) => null;

    protected virtual void OnMessage(WebSocketSession session, string text) { }

    private async Task AcceptLoop()
    {
        while (!stop.IsCancellationRequested)
        {
            TcpClient client;
            try
            {
                client = await listener.AcceptTcpClientAsync(stop.Token);
            }
            catch
            {
                return;
            }

            _ = Task.Run(() => Serve(client));
        }
    }

    private async Task Serve(TcpClient client)
    {
        try
        {
            var stream = client.GetStream();
            var (method, target, headers) = ReadHead(stream);
            if (method == null)
            {
                client.Close();
                return;
            }

            var queryStart = target.IndexOf('?');
            var path = queryStart < 0 ? target : target[..queryStart];
            var query = queryStart < 0 ? string.Empty : target[(queryStart + 1)..];

            if (headers.TryGetValue("upgrade", out var upgrade) && upgrade.Equals("websocket", StringComparison.OrdinalIgnoreCase))
            {
                var accept = Convert.ToBase64String(SHA1.HashData(Encoding.ASCII.GetBytes(headers["sec-websocket-key"] + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                var protocol = headers.TryGetValue("sec-websocket-protocol", out var requested) ? SubProtocol(requested) : null;
                var handshake = "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept +
                    (protocol == null ? string.Empty : "\r\nSec-WebSocket-Protocol: " + protocol) + "\r\n\r\n";
                stream.Write(Encoding.UTF8.GetBytes(handshake));

                var socket = WebSocket.CreateFromStream(stream, new WebSocketCreationOptions { IsServer = true, KeepAliveInterval = TimeSpan.Zero });
                var session = new WebSocketSession(socket, client, path);
                sessions[session] = 0;
                Interlocked.Increment(ref AcceptedSessions);
                OnConnected(session);
                await session.ReceiveAsync((s, text) =>
                {
                    OnMessage(s, text);
                    return Task.CompletedTask;
                });
                sessions.TryRemove(session, out _);
                return;
            }

            var length = headers.TryGetValue("content-length", out var cl) ? int.Parse(cl) : 0;
            var body = new byte[length];
            var read = 0;
            while (read < length)
            {
                var n = stream.Read(body, read, length - read);
                if (n == 0) break;
                read += n;
            }

            // A body sent in chunks (no Content-Length, e.g. HttpClient's JsonContent): read chunk by chunk.
            if (headers.TryGetValue("transfer-encoding", out var te) && te.Contains("chunked", StringComparison.OrdinalIgnoreCase))
                (body, read) = ReadChunked(stream);

            HttpResponseData response;
            try
            {
                response = OnHttp(new HttpRequestData
                {
                    Method = method,
                    Path = path,
                    Query = query,
                    Headers = headers,
                    Body = Encoding.UTF8.GetString(body, 0, read)
                });
            }
            catch (Exception ex)
            {
                response = new HttpResponseData(500, "{\"error\":\"" + ex.Message.Replace("\"", "'") + "\"}");
            }

            var payload = Encoding.UTF8.GetBytes(response.Body ?? string.Empty);
            var head = $"HTTP/1.1 {response.Status} {(HttpStatusCode)response.Status}\r\nContent-Type: {response.ContentType}\r\nContent-Length: {payload.Length}\r\nConnection: close\r\n\r\n";
            stream.Write(Encoding.ASCII.GetBytes(head));
            stream.Write(payload);
            stream.Flush();
            client.Close();
        }
        catch
        {
            client.Close();
        }
    }

    private static (string method, string target, Dictionary<string, string> headers) ReadHead(NetworkStream stream)
    {
        var bytes = new List<byte>();
        var last4 = 0u;
        while (true)
        {
            var b = stream.ReadByte();
            if (b < 0)
                return (null, null, null);
            bytes.Add((byte)b);
            last4 = (last4 << 8) | (byte)b;
            if (last4 == 0x0D0A0D0A)
                break;
        }

        var lines = Encoding.UTF8.GetString(bytes.ToArray()).Split("\r\n", StringSplitOptions.RemoveEmptyEntries);
        var first = lines[0].Split(' ');
        var headers = new Dictionary<string, string>();
        foreach (var line in lines.Skip(1))
        {
            var colon = line.IndexOf(':');
            if (colon > 0)
                headers[line[..colon].Trim().ToLowerInvariant()] = line[(colon + 1)..].Trim();
        }

        return (first[0], first[1], headers);
    }

    private static (byte[] Body, int Length) ReadChunked(Stream stream)
    {
        var all = new MemoryStream();
        while (true)
        {
            var line = new StringBuilder();
            int c;
            while ((c = stream.ReadByte()) >= 0 && c != '\n')
                if (c != '\r') line.Append((char)c);
            var size = int.Parse(line.ToString().Split(';')[0].Trim(), System.Globalization.NumberStyles.HexNumber);
            var chunk = new byte[size + 2];
            var got = 0;
            while (got < chunk.Length)
            {
                var n = stream.Read(chunk, got, chunk.Length - got);
                if (n == 0) break;
                got += n;
            }
            if (size == 0) break;
            all.Write(chunk, 0, size);
        }
        return (all.ToArray(), (int)all.Length);
    }

    public void Dispose()
    {
        stop.Cancel();
        listener.Stop();
        foreach (var session in sessions.Keys)
            session.Drop();
    }

    protected static string Hmac(string secret, string text) =>
        Convert.ToHexString(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(text))).ToLowerInvariant();
}
