// Stand-in for the dxFeed .NET API's event model (com.dxfeed.api.data / com.dxfeed.api.events): the enums and event
// interfaces 070_DxFeedVendor reads, and one event class that reads its fields from a stubs/DxFeedServer record line.
using System.Collections;
using System.Globalization;

namespace com.dxfeed.api.data
{
    public enum Scope { Composite, Regional, Aggregate, Order }
    public enum Side { Undefined, Buy, Sell }
    public enum PriceType { Regular, Indicative, Preliminary, Final }

    [Flags]
    public enum EventFlag
    {
        TxPending = 0x01, RemoveEvent = 0x02, SnapshotBegin = 0x04, SnapshotEnd = 0x08, SnapshotSnip = 0x10, RemoveSymbol = 0x20
    }

    [Flags]
    public enum EventType
    {
        None = 0, Trade = 1, Quote = 2, Summary = 4, Profile = 8, Order = 16, TimeAndSale = 32, Candle = 64, TradeETH = 128,
        SpreadOrder = 256, Greeks = 512, TheoPrice = 1024, Underlying = 2048, Series = 4096, Configuration = 8192
    }

    public enum EventSubscriptionFlag { Default = 0, ForceTicker = 1, ForceStream = 2, ForceHistory = 4 }
}

namespace com.dxfeed.api.events
{
    using com.dxfeed.api.data;

    public interface IDxEventType { string EventSymbol { get; } }

    public interface IDxMarketEvent : IDxEventType { }

    public interface IDxQuote : IDxMarketEvent
    {
        Scope Scope { get; }
        DateTime Time { get; }
        DateTime BidTime { get; }
        char BidExchangeCode { get; }
        double BidPrice { get; }
        double BidSize { get; }
        DateTime AskTime { get; }
        char AskExchangeCode { get; }
        double AskPrice { get; }
        double AskSize { get; }
    }

    public interface IDxTradeBase : IDxMarketEvent
    {
        Scope Scope { get; }
        DateTime Time { get; }
        char ExchangeCode { get; }
        double Price { get; }
        double Size { get; }
        double Change { get; }
        double DayVolume { get; }
        bool IsExtendedTradingHours { get; }
    }

    public interface IDxTrade : IDxTradeBase { }
    public interface IDxTradeETH : IDxTradeBase { }

    public interface IDxTimeAndSale : IDxMarketEvent
    {
        Scope Scope { get; }
        EventFlag EventFlags { get; }
        long Index { get; }
        DateTime Time { get; }
        char ExchangeCode { get; }
        double Price { get; }
        double Size { get; }
        double BidPrice { get; }
        double AskPrice { get; }
        string ExchangeSaleConditions { get; }
        Side AggressorSide { get; }
        bool IsValidTick { get; }
        string Buyer { get; }
        string Seller { get; }
    }

    public interface IDxSummary : IDxMarketEvent
    {
        Scope Scope { get; }
        char ExchangeCode { get; }
        double DayOpenPrice { get; }
        double DayHighPrice { get; }
        double DayLowPrice { get; }
        double DayClosePrice { get; }
        double PrevDayClosePrice { get; }
        PriceType PrevDayClosePriceType { get; }
        double OpenInterest { get; }
    }

    public interface IDxProfile : IDxMarketEvent
    {
        string Description { get; }
        double HighLimitPrice { get; }
        double LowLimitPrice { get; }
    }

    public interface IDxOrderBase : IDxMarketEvent
    {
        Scope Scope { get; }
        EventFlag EventFlags { get; }
        long Index { get; }
        DateTime Time { get; }
        char ExchangeCode { get; }
        Side Side { get; }
        double Price { get; }
        double Size { get; }
        long Count { get; }
        OrderSource Source { get; }
    }

    public interface IDxOrder : IDxOrderBase { string MarketMaker { get; } }

    public interface IDxCandle : IDxMarketEvent
    {
        EventFlag EventFlags { get; }
        long Index { get; }
        DateTime Time { get; }
        long Count { get; }
        double Open { get; }
        double High { get; }
        double Low { get; }
        double Close { get; }
        double Volume { get; }
        double VWAP { get; }
        double BidVolume { get; }
        double AskVolume { get; }
        double OpenInterest { get; }
        double ImpVolatility { get; }
    }

    /// <summary>Events of one symbol delivered together to a listener.</summary>
    public interface IDxEventBuf<T> : IEnumerable<T>
    {
        EventType EventType { get; }
        string Symbol { get; }
        int Size { get; }
    }

    /// <summary>One record received from the server: "Type\tSymbol\tkey=value\t...".</summary>
    public sealed class DxEvent : IDxQuote, IDxTrade, IDxTradeETH, IDxTimeAndSale, IDxSummary, IDxProfile, IDxOrder, IDxCandle
    {
        private readonly Dictionary<string, string> f;

        public DxEvent(string eventSymbol, Dictionary<string, string> fields)
        {
            EventSymbol = eventSymbol;
            f = fields;
        }

        public string EventSymbol { get; }

        private double D(string k) => f.TryGetValue(k, out var v) && double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : double.NaN;
        private long L(string k) => f.TryGetValue(k, out var v) && long.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, out var l) ? l : 0;
        private string S(string k) => f.TryGetValue(k, out var v) && v != "\\NULL" ? v : null;
        private char C(string k) => f.TryGetValue(k, out var v) && v.Length > 0 ? v[0] : '\0';
        private DateTime T(string k) => f.ContainsKey(k) ? DateTime.UnixEpoch.AddMilliseconds(L(k)) : DateTime.UnixEpoch;
        private TEnum E<TEnum>(string k) where TEnum : struct => f.TryGetValue(k, out var v) && Enum.TryParse<TEnum>(v, true, out var e) ? e : default;

        public Scope Scope => E<Scope>("Scope");
        public DateTime Time => T("Time");
        public DateTime BidTime => f.ContainsKey("BidTime") ? T("BidTime") : Time;
        public char BidExchangeCode => C("BidExchangeCode");
        public double BidPrice => D("BidPrice");
        public double BidSize => D("BidSize");
        public DateTime AskTime => f.ContainsKey("AskTime") ? T("AskTime") : Time;
        public char AskExchangeCode => C("AskExchangeCode");
        public double AskPrice => D("AskPrice");
        public double AskSize => D("AskSize");
        public char ExchangeCode => C("ExchangeCode");
        public double Price => D("Price");
        double IDxTradeBase.Size => D("Size");
        double IDxTimeAndSale.Size => D("Size");
        double IDxOrderBase.Size => D("Size");
        public double Change => D("Change");
        public double DayVolume => D("DayVolume");
        public bool IsExtendedTradingHours => S("ETH") == "true";
        public EventFlag EventFlags => (EventFlag)L("Flags");
        public long Index => L("Index");
        public string ExchangeSaleConditions => S("SaleConditions");
        public Side AggressorSide => E<Side>("Side");
        public bool IsValidTick => S("Valid") != "false";
        public string Buyer => S("Buyer");
        public string Seller => S("Seller");
        public double DayOpenPrice => D("DayOpen");
        public double DayHighPrice => D("DayHigh");
        public double DayLowPrice => D("DayLow");
        public double DayClosePrice => D("DayClose");
        public double PrevDayClosePrice => D("PrevDayClose");
        public PriceType PrevDayClosePriceType => E<PriceType>("PrevDayClosePriceType");
        public double OpenInterest => D("OpenInterest");
        public string Description => S("Description");
        public double HighLimitPrice => D("HighLimitPrice");
        public double LowLimitPrice => D("LowLimitPrice");
        public Side Side => E<Side>("Side");
        public long Count => L("Count");
        public OrderSource Source => OrderSource.ValueOf(S("Source") ?? string.Empty);
        public string MarketMaker => S("MarketMaker");
        public double Open => D("Open");
        public double High => D("High");
        public double Low => D("Low");
        public double Close => D("Close");
        public double Volume => D("Volume");
        public double VWAP => D("VWAP");
        public double BidVolume => D("BidVolume");
        public double AskVolume => D("AskVolume");
        public double ImpVolatility => D("ImpVolatility");
    }

    /// <summary>A buffer of events of one type and symbol.</summary>
    public sealed class DxEventBuf<T> : IDxEventBuf<T>
    {
        private readonly List<T> events;

        public DxEventBuf(EventType type, string symbol, List<T> events)
        {
            EventType = type;
            Symbol = symbol;
            this.events = events;
        }

        public EventType EventType { get; }
        public string Symbol { get; }
        public int Size => events.Count;
        public IEnumerator<T> GetEnumerator() => events.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
