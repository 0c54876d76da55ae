// Stands in for: the quote records of the ddfplus .NET streaming library (Quote, Session, BookQuote, OHLCQuote), only
// the members 003_JaldeNor reads. Times are the exchange's local times, as the stream sends them.
using System.Text.Json.Nodes;

namespace ddfplus
{
    public sealed class Session
    {
        public float Open1 { get; internal set; }
        public float High { get; internal set; }
        public float Low { get; internal set; }
        public float Last { get; internal set; }
        public int LastSize { get; internal set; }
        public float Previous { get; internal set; }
        /// <summary>float.MinValue when the stream sent no change.</summary>
        public float Change { get; internal set; } = float.MinValue;
        public int Volume { get; internal set; }
        public int OpenInterest { get; internal set; }
        public DateTime Timestamp { get; internal set; }

        internal static Session FromJson(JsonObject o) => new()
        {
            Open1 = Num(o, "open"), High = Num(o, "high"), Low = Num(o, "low"), Last = Num(o, "last"),
            LastSize = (int)Num(o, "lastSize"), Previous = Num(o, "previous"),
            Change = o["change"] == null ? float.MinValue : Num(o, "change"),
            Volume = (int)Num(o, "volume"), OpenInterest = (int)Num(o, "openInterest"), Timestamp = Time(o)
        };

        internal static float Num(JsonObject o, string name) => o[name] == null ? 0f : o[name].GetValue<float>();
        internal static DateTime Time(JsonObject o) => o["time"] == null ? DateTime.MinValue : DateTime.Parse((string)o["time"], System.Globalization.CultureInfo.InvariantCulture);
    }

    /// <summary>The sessions of a quote by key; a key the quote doesn't carry gives null.</summary>
    public sealed class SessionCollection
    {
        private readonly Dictionary<string, Session> sessions = new();

        public Session this[string key] => key != null && sessions.TryGetValue(key, out var s) ? s : null;

        internal void Add(string key, Session session) => sessions[key] = session;
    }

    public sealed class Quote
    {
        public string Symbol { get; internal set; }
        /// <summary>The one-letter ddf exchange code.</summary>
        public char Exchange { get; internal set; }
        /// <summary>The exchange's name.</summary>
        public string ExchangeCode { get; internal set; }
        /// <summary>A full snapshot (refresh) rather than an update.</summary>
        public bool IsRefresh { get; internal set; }
        public bool IsTrade { get; internal set; }
        public float Bid { get; internal set; }
        public int BidSize { get; internal set; }
        public float Ask { get; internal set; }
        public int AskSize { get; internal set; }
        public DateTime Timestamp { get; internal set; }
        public SessionCollection Sessions { get; } = new();
    }

    public sealed class BookQuote
    {
        public string Symbol { get; internal set; }
        public DateTime Timestamp { get; internal set; }
        public float[] AskPrices { get; internal set; } = Array.Empty<float>();
        public int[] AskSizes { get; internal set; } = Array.Empty<int>();
        public float[] BidPrices { get; internal set; } = Array.Empty<float>();
        public int[] BidSizes { get; internal set; } = Array.Empty<int>();
    }

    public sealed class OHLCQuote
    {
        public string Symbol { get; internal set; }
        public float Open { get; internal set; }
        public float High { get; internal set; }
        public float Low { get; internal set; }
        public float Close { get; internal set; }
        public int Volume { get; internal set; }
        public DateTime Timestamp { get; internal set; }
    }

    public enum ConnectionMode
    {
        Live,
        Delayed
    }
}

namespace ddfplus.Net
{
    public enum Status
    {
        Connecting,
        Connected,
        Disconnecting,
        Disconnected,
        Error
    }

    public sealed class StatusChangeEventArgs : EventArgs
    {
        public StatusChangeEventArgs(Status oldStatus, Status newStatus)
        {
            OldStatus = oldStatus;
            NewStatus = newStatus;
        }

        public Status OldStatus { get; }
        public Status NewStatus { get; }
    }
}
