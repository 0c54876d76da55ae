// Stand-in for the dxFeed .NET API's connection and subscriptions (com.dxfeed.api, com.dxfeed.native,
// com.dxfeed.api.connection) as 070_DxFeedVendor calls them. NativeConnection opens a TCP connection to "host:port",
// sends "AUTH\t<token>" and becomes Authorized on "AUTH\tOK". Subscriptions send "SUB\t<id>\t<Type>\t<symbol>" /
// "UNSUB..."; the server answers with records "EVENT\t<Type>\t<symbol>\tkey=value...". A candle snapshot sends
// "SNAPSHOT\t<id>\t<candle symbol>\t<from, ms since 1970>" and gets "EVENT\tCandle\t..." lines ended by "END\t<id>".
using System.IO.Compression;
using System.Net.Sockets;
using System.Text;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;

namespace com.dxfeed.api.connection
{
    public enum ConnectionStatus { NotConnected, Connected, LoginRequired, Authorized }
}

namespace com.dxfeed.api
{
    using com.dxfeed.api.connection;

    public interface IDxEventListener { }
    public interface IDxQuoteListener : IDxEventListener { void OnQuote<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxQuote; }
    public interface IDxTradeListener : IDxEventListener { void OnTrade<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxTrade; }
    public interface IDxTradeETHListener : IDxEventListener { void OnTradeETH<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxTradeETH; }
    public interface IDxSummaryListener : IDxEventListener { void OnSummary<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxSummary; }
    public interface IDxProfileListener : IDxEventListener { void OnProfile<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxProfile; }
    public interface IDxTimeAndSaleListener : IDxEventListener { void OnTimeAndSale<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxTimeAndSale; }
    public interface IDxOrderListener : IDxEventListener { void OnOrder<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxOrder; }
    public interface IDxCandleSnapshotListener : IDxEventListener { void OnCandleSnapshot<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxCandle; }
    public interface IDxIncOrderSnapshotListener : IDxEventListener { void OnOrderSnapshot<TB, TE>(TB buf, bool newSnapshot) where TB : IDxEventBuf<TE> where TE : IDxOrder; }

    public interface IDxConnection : IDisposable
    {
        ConnectionStatus Status { get; }
        string ConnectedAddress { get; }
        void Disconnect();
    }

    public interface IDxSubscription : IDisposable
    {
        void AddSymbol(string symbol);
        void AddSymbol(CandleSymbol symbol);
        void AddSymbols(params string[] symbols);
        void RemoveSymbols(params string[] symbols);
        void SetSource(params string[] sources);
        void AddSource(params string[] sources);
        IList<string> GetSymbols();
        void Clear();
    }
}

namespace com.dxfeed.native
{
    using com.dxfeed.api;
    using com.dxfeed.api.connection;

    public delegate void ServerHeartbeatHandler(IDxConnection connection, DateTime serverDateTime, int serverLagMark, int connectionRtt);

    public static class NativeTools
    {
        public static string LogPath { get; private set; }

        /// <summary>Where the client would log; only remembered here.</summary>
        public static void InitializeLogging(string logPath, bool noDebug, bool noInfo, bool noError) => LogPath = logPath;
    }

    public sealed class NativeConnection : IDxConnection
    {
        private readonly TcpClient tcp;
        private readonly StreamWriter writer;
        private readonly object writeLock = new();
        private readonly Dictionary<int, NativeSubscription> subscriptions = new();
        private readonly Action<IDxConnection> disconnectListener;
        private readonly Action<IDxConnection, ConnectionStatus, ConnectionStatus> statusListener;
        private ServerHeartbeatHandler heartbeat;
        private int nextId;
        private volatile ConnectionStatus status;

        public event EventHandler OnCreation;

        public NativeConnection(string address, string token, Action<IDxConnection> disconnectListener,
            Action<IDxConnection, ConnectionStatus, ConnectionStatus> connectionStatusListener)
        {
            ConnectedAddress = address;
            this.disconnectListener = disconnectListener;
            statusListener = connectionStatusListener;
            var sep = address.LastIndexOf(':');
            try
            {
                tcp = new TcpClient();
                tcp.Connect(address.Substring(0, sep), int.Parse(address.Substring(sep + 1)));
                var stream = tcp.GetStream();
                writer = new StreamWriter(stream, new UTF8Encoding(false)) { AutoFlush = true, NewLine = "\n" };
                SetStatus(ConnectionStatus.Connected);
                new Thread(() => ReadLoop(new StreamReader(stream, Encoding.UTF8))) { IsBackground = true }.Start();
                SetStatus(ConnectionStatus.LoginRequired);
                Send("AUTH\t" + token);
            }
            catch (Exception)
            {
                SetStatus(ConnectionStatus.NotConnected);
            }
        }

        public ConnectionStatus Status => status;
        public string ConnectedAddress { get; }

        public void SetOnServerHeartbeatHandler(ServerHeartbeatHandler handler) => heartbeat = handler;

        public IDxSubscription CreateSubscription(EventType types, EventSubscriptionFlag flag, IDxEventListener listener) =>
            Register(new NativeSubscription(this, types, listener, null));

        public IDxSubscription CreateSnapshotSubscription(DateTime time, IDxCandleSnapshotListener listener) =>
            Register(new NativeSubscription(this, EventType.Candle, listener, time));

        public IDxSubscription CreateIncOrderSnapshotSubscription(IDxIncOrderSnapshotListener listener) =>
            Register(new NativeSubscription(this, EventType.Order, listener, null));

        private NativeSubscription Register(NativeSubscription s)
        {
            lock (subscriptions)
            {
                s.Id = ++nextId;
                subscriptions[s.Id] = s;
            }
            return s;
        }

        internal void Unregister(NativeSubscription s)
        {
            lock (subscriptions)
                subscriptions.Remove(s.Id);
        }

        internal void Send(string line)
        {
            if (writer == null)
                return;
            try
            {
                lock (writeLock)
                    writer.WriteLine(line);
            }
            catch (Exception)
            {
                SetStatus(ConnectionStatus.NotConnected);
            }
        }

        private void SetStatus(ConnectionStatus value)
        {
            var old = status;
            status = value;
            if (old != value)
                statusListener?.Invoke(this, old, value);
        }

        private void ReadLoop(StreamReader reader)
        {
            try
            {
                OnCreation?.Invoke(this, EventArgs.Empty);
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    var parts = line.Split('\t');
                    switch (parts[0])
                    {
                        case "AUTH":
                            SetStatus(parts.Length > 1 && parts[1] == "OK" ? ConnectionStatus.Authorized : ConnectionStatus.LoginRequired);
                            break;
                        case "HEARTBEAT":
                            heartbeat?.Invoke(this, DateTime.UtcNow, 0, parts.Length > 1 && int.TryParse(parts[1], out var rtt) ? rtt : 0);
                            break;
                        case "EVENT":
                            Dispatch(parts);
                            break;
                        case "END":
                            if (int.TryParse(parts[1], out var id))
                                Find(id)?.EndSnapshot();
                            break;
                    }
                }
            }
            catch (Exception)
            {
            }
            SetStatus(ConnectionStatus.NotConnected);
            disconnectListener?.Invoke(this);
        }

        private NativeSubscription Find(int id)
        {
            lock (subscriptions)
                return subscriptions.TryGetValue(id, out var s) ? s : null;
        }

        private void Dispatch(string[] parts)
        {
            // EVENT, type, symbol, [sub=<id>,] key=value...
            if (!Enum.TryParse<EventType>(parts[1], out var type))
                return;
            var fields = new Dictionary<string, string>();
            for (var i = 3; i < parts.Length; i++)
            {
                var eq = parts[i].IndexOf('=');
                if (eq > 0)
                    fields[parts[i].Substring(0, eq)] = parts[i].Substring(eq + 1);
            }
            var ev = new DxEvent(parts[2], fields);
            NativeSubscription[] targets;
            lock (subscriptions)
                targets = subscriptions.Values.ToArray();
            foreach (var s in targets)
            {
                if (fields.TryGetValue("sub", out var sub) ? sub == s.Id.ToString() : s.Wants(type, parts[2]))
                    s.Deliver(type, ev);
            }
        }

        public void Disconnect()
        {
            try { tcp?.Close(); } catch (Exception) { }
            SetStatus(ConnectionStatus.NotConnected);
        }

        public void Dispose() => Disconnect();
    }

    internal sealed class NativeSubscription : IDxSubscription
    {
        private readonly NativeConnection connection;
        private readonly EventType types;
        private readonly IDxEventListener listener;
        private readonly DateTime? snapshotTime;
        private readonly HashSet<string> symbols = new();
        private readonly List<DxEvent> snapshot = new();
        private string snapshotSymbol;

        internal int Id;

        internal NativeSubscription(NativeConnection connection, EventType types, IDxEventListener listener, DateTime? snapshotTime)
        {
            this.connection = connection;
            this.types = types;
            this.listener = listener;
            this.snapshotTime = snapshotTime;
        }

        private IEnumerable<EventType> Types => Enum.GetValues<EventType>().Where(t => t != EventType.None && types.HasFlag(t));

        internal bool Wants(EventType type, string symbol)
        {
            lock (symbols)
                return types.HasFlag(type) && symbols.Contains(symbol);
        }

        public void AddSymbol(string symbol) => AddSymbols(symbol);

        public void AddSymbol(CandleSymbol symbol)
        {
            if (snapshotTime.HasValue)
            {
                snapshotSymbol = symbol.ToString();
                var ms = (long)(snapshotTime.Value - DateTime.UnixEpoch).TotalMilliseconds;
                connection.Send($"SNAPSHOT\t{Id}\t{snapshotSymbol}\t{ms}");
            }
            else
                AddSymbols(symbol.ToString());
        }

        public void AddSymbols(params string[] list)
        {
            foreach (var symbol in list)
            {
                lock (symbols)
                    symbols.Add(symbol);
                foreach (var t in Types)
                    connection.Send($"SUB\t{Id}\t{t}\t{symbol}");
            }
        }

        public void RemoveSymbols(params string[] list)
        {
            foreach (var symbol in list)
            {
                lock (symbols)
                    symbols.Remove(symbol);
                foreach (var t in Types)
                    connection.Send($"UNSUB\t{Id}\t{t}\t{symbol}");
            }
        }

        public void SetSource(params string[] sources) { }

        public void AddSource(params string[] sources) { }

        public IList<string> GetSymbols()
        {
            lock (symbols)
                return symbols.ToList();
        }

        public void Clear()
        {
            string[] all;
            lock (symbols)
                all = symbols.ToArray();
            RemoveSymbols(all);
        }

        public void Dispose()
        {
            Clear();
            connection.Unregister(this);
        }

        internal void EndSnapshot()
        {
            List<IDxCandle> candles;
            lock (snapshot)
            {
                candles = snapshot.Cast<IDxCandle>().ToList();
                snapshot.Clear();
            }
            (listener as IDxCandleSnapshotListener)?.OnCandleSnapshot<DxEventBuf<IDxCandle>, IDxCandle>(
                new DxEventBuf<IDxCandle>(EventType.Candle, snapshotSymbol, candles));
        }

        internal void Deliver(EventType type, DxEvent ev)
        {
            var symbol = ev.EventSymbol;
            switch (type)
            {
                case EventType.Candle:
                    lock (snapshot)
                        snapshot.Add(ev);
                    break;
                case EventType.Quote:
                    (listener as IDxQuoteListener)?.OnQuote<DxEventBuf<IDxQuote>, IDxQuote>(new(type, symbol, [ev]));
                    break;
                case EventType.Trade:
                    (listener as IDxTradeListener)?.OnTrade<DxEventBuf<IDxTrade>, IDxTrade>(new(type, symbol, [ev]));
                    break;
                case EventType.TradeETH:
                    (listener as IDxTradeETHListener)?.OnTradeETH<DxEventBuf<IDxTradeETH>, IDxTradeETH>(new(type, symbol, [ev]));
                    break;
                case EventType.Summary:
                    (listener as IDxSummaryListener)?.OnSummary<DxEventBuf<IDxSummary>, IDxSummary>(new(type, symbol, [ev]));
                    break;
                case EventType.Profile:
                    (listener as IDxProfileListener)?.OnProfile<DxEventBuf<IDxProfile>, IDxProfile>(new(type, symbol, [ev]));
                    break;
                case EventType.TimeAndSale:
                    (listener as IDxTimeAndSaleListener)?.OnTimeAndSale<DxEventBuf<IDxTimeAndSale>, IDxTimeAndSale>(new(type, symbol, [ev]));
                    break;
                case EventType.Order:
                    (listener as IDxOrderListener)?.OnOrder<DxEventBuf<IDxOrder>, IDxOrder>(new(type, symbol, [ev]));
                    (listener as IDxIncOrderSnapshotListener)?.OnOrderSnapshot<DxEventBuf<IDxOrder>, IDxOrder>(new(type, symbol, [ev]),
                        ev.EventFlags.HasFlag(EventFlag.SnapshotBegin));
                    break;
            }
        }
    }
}

namespace com.dxfeed.io
{
    public sealed class StreamCompression
    {
        public static readonly StreamCompression GZIP = new();

        /// <summary>Reads the gzip body into memory and gives the plain stream (null in, null out).</summary>
        public Stream Decompress(Stream stream)
        {
            if (stream == null)
                return null;
            var output = new MemoryStream();
            using (var gz = new GZipStream(stream, CompressionMode.Decompress))
                gz.CopyTo(output);
            output.Position = 0;
            return output;
        }
    }
}
