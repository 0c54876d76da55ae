// Stands in for: the ddfplus .NET streaming library's shared connection (static ddfplus.Connection) and its client
// (ddfplus.Client), only the members 003_JaldeNor calls. The connection opens when a client first asks for symbols: it
// logs in with Username/Password, then sends the union of all clients' symbol lists whenever one changes; the stream
// server's quote, book and OHLC messages go to every client as events. Its wire form is this stand-in's own: JSON text
// frames over a WebSocket at ws://Server:Port/stream. A Server that is not a host name (e.g. empty) or Port 0 means the
// library's default endpoint, DefaultServer/DefaultPort here (set them to point the library at a server).
using System.Net.WebSockets;
using System.Text;
using System.Text.Json.Nodes;
using ddfplus.Net;

namespace ddfplus
{
    public static class Connection
    {
        public delegate void StatusChangeEventHandler(object sender, StatusChangeEventArgs e);

        public static event StatusChangeEventHandler StatusChange;

        /// <summary>The endpoint used when Server is not a host name / Port is 0.</summary>
        public static string DefaultServer = "127.0.0.1";
        public static int DefaultPort;

        public static Dictionary<string, string> Properties { get; } = new();
        public static string Username { get; set; }
        public static string Password { get; set; }
        public static ConnectionMode Mode { get; set; }
        public static string Server { get; set; }
        public static int Port { get; set; }

        public static Status Status { get; private set; } = Status.Disconnected;

        private static readonly object Locker = new();
        private static readonly List<WeakReference<Client>> Clients = new();
        private static ClientWebSocket socket;
        private static string sentSymbols;

        internal static void Register(Client client)
        {
            lock (Locker)
                Clients.Add(new WeakReference<Client>(client));
        }

        private static Client[] LiveClients()
        {
            lock (Locker)
            {
                Clients.RemoveAll(w => !w.TryGetTarget(out _));
                return Clients.Select(w => w.TryGetTarget(out var c) ? c : null).Where(c => c != null).ToArray();
            }
        }

        /// <summary>Sends the union of the clients' symbol lists, opening the connection first when there is any.</summary>
        internal static void SymbolsChanged()
        {
            var symbols = string.Join(",", LiveClients().SelectMany(c => Split(c.Symbols)).Distinct());
            ClientWebSocket open;
            lock (Locker)
            {
                if (socket == null || socket.State != WebSocketState.Open)
                {
                    if (symbols.Length == 0)
                        return;
                    if (!Open())
                        return;
                }
                if (symbols == sentSymbols)
                    return;
                sentSymbols = symbols;
                open = socket;
            }
            Send(open, new JsonObject { ["op"] = "symbols", ["symbols"] = symbols });
        }

        private static IEnumerable<string> Split(string symbols)
            => (symbols ?? string.Empty).Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);

        private static bool Open()
        {
            var host = Uri.CheckHostName(Server) == UriHostNameType.Unknown ? DefaultServer : Server;
            var port = Port == 0 ? DefaultPort : Port;
            SetStatus(Status.Connecting);
            var ws = new ClientWebSocket();
            try
            {
                ws.ConnectAsync(new Uri($"ws://{host}:{port}/stream"), new CancellationTokenSource(5000).Token).GetAwaiter().GetResult();
                var properties = new JsonObject();
                foreach (var p in Properties)
                    properties[p.Key] = p.Value;
                Send(ws, new JsonObject { ["op"] = "login", ["username"] = Username, ["password"] = Password, ["mode"] = Mode.ToString(), ["properties"] = properties });
                var reply = Receive(ws, new CancellationTokenSource(5000).Token).GetAwaiter().GetResult();
                if (reply == null || (string)reply["status"] != "connected")
                {
                    ws.Dispose();
                    SetStatus(Status.Error);
                    return false;
                }
            }
            catch (Exception)
            {
                ws.Dispose();
                SetStatus(Status.Error);
                return false;
            }

            socket = ws;
            sentSymbols = null;
            SetStatus(Status.Connected);
            _ = Task.Run(() => ReceiveLoop(ws));
            return true;
        }

        public static void Close()
        {
            ClientWebSocket ws;
            lock (Locker)
            {
                ws = socket;
                socket = null;
                sentSymbols = null;
            }
            if (ws == null)
                return;
            SetStatus(Status.Disconnecting);
            try
            {
                if (ws.State == WebSocketState.Open)
                    ws.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, new CancellationTokenSource(2000).Token).GetAwaiter().GetResult();
            }
            catch (Exception)
            {
            }
            ws.Dispose();
            SetStatus(Status.Disconnected);
        }

        private static void SetStatus(Status status)
        {
            var old = Status;
            Status = status;
            StatusChange?.Invoke(null, new StatusChangeEventArgs(old, status));
        }

        private static async Task ReceiveLoop(ClientWebSocket ws)
        {
            while (true)
            {
                JsonObject message;
                try
                {
                    message = await Receive(ws, CancellationToken.None);
                }
                catch (Exception)
                {
                    message = null;
                }
                if (message == null)
                    break;
                foreach (var client in LiveClients())
                    client.Dispatch(message);
            }

            bool ours;
            lock (Locker)
            {
                ours = socket == ws;
                if (ours)
                    socket = null;
            }
            if (ours)
            {
                ws.Dispose();
                SetStatus(Status.Disconnected);
            }
        }

        private static void Send(ClientWebSocket ws, JsonObject message)
        {
            var bytes = Encoding.UTF8.GetBytes(message.ToJsonString());
            lock (ws)
                ws.SendAsync(bytes, WebSocketMessageType.Text, true, CancellationToken.None).GetAwaiter().GetResult();
        }

        private static async Task<JsonObject> Receive(ClientWebSocket ws, CancellationToken token)
        {
            var buffer = new byte[8192];
            using var text = new MemoryStream();
            while (true)
            {
                var result = await ws.ReceiveAsync(buffer, token);
                if (result.MessageType == WebSocketMessageType.Close)
                    return null;
                text.Write(buffer, 0, result.Count);
                if (result.EndOfMessage)
                    return JsonNode.Parse(text.ToArray())?.AsObject();
            }
        }
    }

    public sealed class Client
    {
        public delegate void NewQuoteEventHandler(object sender, NewQuoteEventArgs e);
        public delegate void NewBookQuoteEventHandler(object sender, NewBookQuoteEventArgs e);
        public delegate void NewOHLCQuoteEventHandler(object sender, NewOHLCQuoteEventArgs e);

        public sealed class NewQuoteEventArgs : EventArgs
        {
            public NewQuoteEventArgs(Quote quote) => Quote = quote;
            public Quote Quote { get; }
        }

        public sealed class NewBookQuoteEventArgs : EventArgs
        {
            public NewBookQuoteEventArgs(BookQuote bookQuote) => BookQuote = bookQuote;
            public BookQuote BookQuote { get; }
        }

        public sealed class NewOHLCQuoteEventArgs : EventArgs
        {
            public NewOHLCQuoteEventArgs(OHLCQuote quote) => OHLCQuote = quote;
            public OHLCQuote OHLCQuote { get; }
        }

        public event NewQuoteEventHandler NewQuote;
        public event NewBookQuoteEventHandler NewBookQuote;
        public event NewOHLCQuoteEventHandler NewOHLCQuote;

        private string symbols = string.Empty;

        public Client() => Connection.Register(this);

        /// <summary>The comma-separated symbols this client wants; setting it updates the stream.</summary>
        public string Symbols
        {
            get => symbols;
            set
            {
                symbols = value ?? string.Empty;
                Connection.SymbolsChanged();
            }
        }

        internal void Dispatch(JsonObject m)
        {
            var symbol = (string)m["symbol"];
            switch ((string)m["type"])
            {
                case "quote":
                {
                    var quote = new Quote
                    {
                        Symbol = symbol,
                        Exchange = ((string)m["exchange"] ?? " ")[0],
                        ExchangeCode = (string)m["exchangeCode"],
                        IsRefresh = m["refresh"]?.GetValue<bool>() ?? false,
                        IsTrade = m["trade"]?.GetValue<bool>() ?? false,
                        Bid = Session.Num(m, "bid"), BidSize = (int)Session.Num(m, "bidSize"),
                        Ask = Session.Num(m, "ask"), AskSize = (int)Session.Num(m, "askSize"),
                        Timestamp = Session.Time(m)
                    };
                    if (m["sessions"] is JsonObject sessions)
                        foreach (var s in sessions)
                            quote.Sessions.Add(s.Key, Session.FromJson(s.Value.AsObject()));
                    NewQuote?.Invoke(this, new NewQuoteEventArgs(quote));
                    break;
                }
                case "book":
                {
                    var asks = m["asks"]?.AsArray() ?? new JsonArray();
                    var bids = m["bids"]?.AsArray() ?? new JsonArray();
                    NewBookQuote?.Invoke(this, new NewBookQuoteEventArgs(new BookQuote
                    {
                        Symbol = symbol,
                        Timestamp = Session.Time(m),
                        AskPrices = asks.Select(l => l[0].GetValue<float>()).ToArray(),
                        AskSizes = asks.Select(l => l[1].GetValue<int>()).ToArray(),
                        BidPrices = bids.Select(l => l[0].GetValue<float>()).ToArray(),
                        BidSizes = bids.Select(l => l[1].GetValue<int>()).ToArray()
                    }));
                    break;
                }
                case "ohlc":
                    NewOHLCQuote?.Invoke(this, new NewOHLCQuoteEventArgs(new OHLCQuote
                    {
                        Symbol = symbol, Open = Session.Num(m, "open"), High = Session.Num(m, "high"), Low = Session.Num(m, "low"),
                        Close = Session.Num(m, "close"), Volume = (int)Session.Num(m, "volume"), Timestamp = Session.Time(m)
                    }));
                    break;
            }
        }
    }
}
