// Stand-in for the TAI-PAN RTD client library (TPRAccess): this stand-in's wire format with the RTD server.
// TCP, one JSON object per line (UTF-8). Requests carry "op"; each request gets one reply {"ok":..,"error":..,"data":..}.
//   login {clientId, server, password, language} -> {ok, session | error}
//   userinfo | search {searchType, pattern, symbolType, exchange} | candles {symbolNo, period, from}
//   | intraday {symbolNo, from, to, quoteType} | depth {symbolNo} | options {symbolNo} | logout
// The push feed opens its own connection: feed {session} -> {ok}; then subscribe/unsubscribe {symbolNo} (no reply),
// and the server pushes {"push":"QuoteTick"|"MarketDepth"|"Correction"|"Connection", symbolNo, quoteType, tick, ...}.
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;

namespace TPRAccess
{
    public static class TPRProtocol
    {
        public static readonly JsonSerializerOptions Options = new JsonSerializerOptions
        {
            PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
            NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
            Converters = { new JsonStringEnumConverter() }
        };

        public static JsonNode ToNode<T>(T value) => JsonSerializer.SerializeToNode(value, Options);

        public static T FromNode<T>(JsonNode node) => node == null ? default : node.Deserialize<T>(Options);

        /// <summary>Splits "host[:port]"; the port defaults to the given one.</summary>
        public static (string Host, int Port) ParseServer(string server, int defaultPort)
        {
            server = (server ?? string.Empty).Trim();
            var colon = server.LastIndexOf(':');
            if (colon > 0 && int.TryParse(server.Substring(colon + 1), out var port))
                return (server.Substring(0, colon), port);
            return (server, defaultPort);
        }
    }

    /// <summary>A line-based JSON connection (used by the server connection and the push feed).</summary>
    internal sealed class TPRLineConnection : IDisposable
    {
        private readonly TcpClient client;
        private readonly StreamReader reader;
        private readonly StreamWriter writer;
        private readonly object sendLock = new object();

        public TPRLineConnection(string host, int port, int timeoutMs)
        {
            client = new TcpClient();
            if (!client.ConnectAsync(host, port).Wait(timeoutMs))
            {
                client.Dispose();
                throw new TimeoutException($"The RTD server {host}:{port} does not answer");
            }
            client.NoDelay = true;
            var stream = client.GetStream();
            reader = new StreamReader(stream, new UTF8Encoding(false));
            writer = new StreamWriter(stream, new UTF8Encoding(false)) { AutoFlush = true, NewLine = "\n" };
        }

        public void Send(JsonObject message)
        {
            lock (sendLock)
                writer.WriteLine(message.ToJsonString());
        }

        /// <summary>The next line as JSON; null when the server closed the connection.</summary>
        public JsonObject Receive()
        {
            var line = reader.ReadLine();
            return line == null ? null : JsonNode.Parse(line) as JsonObject;
        }

        /// <summary>Sends a request and waits for its reply; a refused request throws with the server's text.</summary>
        public JsonNode Request(JsonObject message)
        {
            lock (sendLock)
            {
                writer.WriteLine(message.ToJsonString());
                var reply = Receive() ?? throw new IOException("The RTD server closed the connection");
                if (reply["ok"]?.GetValue<bool>() != true)
                    throw new InvalidOperationException((string)reply["error"] ?? "The RTD server refused the request");
                return reply["data"];
            }
        }

        public void Dispose()
        {
            try { client.Client?.Shutdown(SocketShutdown.Both); } catch (Exception) { }
            client.Dispose();
        }
    }
}
