// Stand-in for the dxFeed .NET API's candle symbols (com.dxfeed.api.candle), order sources and market-event symbol
// helpers (com.dxfeed.api.events.market), as 070_DxFeedVendor calls them. A candle symbol is written
// "BASE[&X]{=attr,key=value,...}": the base symbol, an optional exchange code and the attributes.
using System.Globalization;

namespace com.dxfeed.api.events.market
{
    public static class MarketEventSymbols
    {
        /// <summary>Sets (or, with a null value, removes) one "key=value" attribute inside the braces.</summary>
        public static string ChangeAttributeStringByKey(string symbol, string key, string value)
        {
            var (head, attrs) = Split(symbol);
            attrs.RemoveAll(a => KeyOf(a) == key);
            if (value != null)
                attrs.Add(key.Length == 0 ? "=" + value : key + "=" + value);
            return Join(head, attrs);
        }

        public static string GetAttributeStringByKey(string symbol, string key)
        {
            var (_, attrs) = Split(symbol);
            var a = attrs.FirstOrDefault(x => KeyOf(x) == key);
            return a?.Substring(a.IndexOf('=') + 1);
        }

        public static string GetBaseSymbol(string symbol)
        {
            var head = Split(symbol).head;
            var amp = head.LastIndexOf('&');
            return amp > 0 && amp == head.Length - 2 ? head.Substring(0, amp) : head;
        }

        public static char GetExchangeCode(string symbol)
        {
            var head = Split(symbol).head;
            var amp = head.LastIndexOf('&');
            return amp > 0 && amp == head.Length - 2 ? head[amp + 1] : '\0';
        }

        public static string ChangeExchangeCode(string symbol, char exchangeCode)
        {
            var (_, attrs) = Split(symbol);
            var baseSymbol = GetBaseSymbol(symbol);
            return Join(exchangeCode == '\0' ? baseSymbol : baseSymbol + "&" + exchangeCode, attrs);
        }

        internal static string KeyOf(string attr) => attr.IndexOf('=') is var i and >= 0 ? attr.Substring(0, i) : attr;

        internal static (string head, List<string> attrs) Split(string symbol)
        {
            var open = symbol.IndexOf('{');
            if (open < 0 || !symbol.EndsWith("}"))
                return (symbol, new List<string>());
            var inner = symbol.Substring(open + 1, symbol.Length - open - 2);
            return (symbol.Substring(0, open), inner.Split(',', StringSplitOptions.RemoveEmptyEntries).ToList());
        }

        private static string Join(string head, List<string> attrs)
        {
            // The period attribute ("=value") comes first, the others sorted by key.
            var ordered = attrs.Where(a => a.StartsWith("=")).Concat(attrs.Where(a => !a.StartsWith("=")).OrderBy(KeyOf, StringComparer.Ordinal));
            return attrs.Count == 0 ? head : head + "{" + string.Join(",", ordered) + "}";
        }
    }
}

namespace com.dxfeed.api.candle
{
    using com.dxfeed.api.events.market;

    public interface ICandleSymbolAttribute
    {
        string ChangeAttributeForSymbol(string symbol);
        void CheckInAttributeImpl(CandleSymbol candleSymbol);
    }

    public enum CandleType { TICK, SECOND, MINUTE, HOUR, DAY, WEEK, MONTH, OPTEXP, YEAR, VOLUME, PRICE, PRICE_MOMENTUM, PRICE_RENKO }

    public sealed class CandleSymbol
    {
        private readonly string symbol;

        private CandleSymbol(string symbol) => this.symbol = symbol;

        public string BaseSymbol => MarketEventSymbols.GetBaseSymbol(symbol);

        public char ExchangeCode => MarketEventSymbols.GetExchangeCode(symbol);

        public static CandleSymbol ValueOf(string symbol) => new CandleSymbol(symbol);

        public static CandleSymbol ValueOf(string symbol, ICandleSymbolAttribute attribute) => ValueOf(symbol, attribute, Array.Empty<ICandleSymbolAttribute>());

        public static CandleSymbol ValueOf(string symbol, ICandleSymbolAttribute attribute, params ICandleSymbolAttribute[] attributes)
        {
            var s = attribute.ChangeAttributeForSymbol(symbol);
            foreach (var a in attributes)
                s = a.ChangeAttributeForSymbol(s);
            return new CandleSymbol(s);
        }

        public override string ToString() => symbol;
        public override bool Equals(object obj) => obj is CandleSymbol c && c.symbol == symbol;
        public override int GetHashCode() => symbol.GetHashCode();
    }

    /// <summary>The attributes a candle symbol can carry.</summary>
    public static class CandleSymbolAttributes
    {
        private sealed class KeyAttribute(string key, string value) : ICandleSymbolAttribute
        {
            public string ChangeAttributeForSymbol(string symbol) => MarketEventSymbols.ChangeAttributeStringByKey(symbol, key, value);
            public void CheckInAttributeImpl(CandleSymbol candleSymbol) { }
            public override string ToString() => value;
        }

        public static class Exchange
        {
            public static ICandleSymbolAttribute NewExchange(char code) => new ExchangeAttribute(code);

            private sealed class ExchangeAttribute(char code) : ICandleSymbolAttribute
            {
                public string ChangeAttributeForSymbol(string symbol) => MarketEventSymbols.ChangeExchangeCode(symbol, code);
                public void CheckInAttributeImpl(CandleSymbol candleSymbol) { }
            }
        }

        public static class Period
        {
            public static ICandleSymbolAttribute NewPeriod(double value, CandleType type)
            {
                var unit = type switch
                {
                    CandleType.TICK => "t", CandleType.SECOND => "s", CandleType.MINUTE => "m", CandleType.HOUR => "h",
                    CandleType.DAY => "d", CandleType.WEEK => "w", CandleType.MONTH => "mo", CandleType.OPTEXP => "o",
                    CandleType.YEAR => "y", CandleType.VOLUME => "v", CandleType.PRICE => "p", CandleType.PRICE_MOMENTUM => "pm",
                    _ => "pr"
                };
                return new KeyAttribute(string.Empty, value.ToString(CultureInfo.InvariantCulture) + unit);
            }
        }

        public static class Price
        {
            public static readonly ICandleSymbolAttribute LAST = new KeyAttribute("price", "last");
            public static readonly ICandleSymbolAttribute BID = new KeyAttribute("price", "bid");
            public static readonly ICandleSymbolAttribute ASK = new KeyAttribute("price", "ask");
            public static readonly ICandleSymbolAttribute MARK = new KeyAttribute("price", "mark");
            public static readonly ICandleSymbolAttribute SETTLEMENT = new KeyAttribute("price", "s");
        }

        public static class Session
        {
            public static readonly ICandleSymbolAttribute ANY = new KeyAttribute("tho", null);
            public static readonly ICandleSymbolAttribute REGULAR = new KeyAttribute("tho", "true");
        }

        public static class PriceLevel
        {
            public static ICandleSymbolAttribute NewPriceLevel(double value) =>
                new KeyAttribute("pl", value.ToString(CultureInfo.InvariantCulture));
        }
    }
}

namespace com.dxfeed.api.events
{
    /// <summary>A named source of order events; ValueOf gives one instance per name.</summary>
    public sealed class OrderSource
    {
        private static readonly Dictionary<string, OrderSource> byName = new();

        private OrderSource(string name) => Name = name;

        public string Name { get; }

        public static OrderSource ValueOf(string name)
        {
            lock (byName)
            {
                if (!byName.TryGetValue(name, out var s))
                    byName[name] = s = new OrderSource(name);
                return s;
            }
        }

        public static implicit operator string(OrderSource source) => source?.Name;

        public override string ToString() => Name;

        public static readonly OrderSource EMPTY = ValueOf(string.Empty);
        public static readonly OrderSource DEFAULT = ValueOf("DEFAULT");
        public static readonly OrderSource COMPOSITE_BID = ValueOf("COMPOSITE_BID");
        public static readonly OrderSource COMPOSITE_ASK = ValueOf("COMPOSITE_ASK");
        public static readonly OrderSource REGIONAL_BID = ValueOf("REGIONAL_BID");
        public static readonly OrderSource REGIONAL_ASK = ValueOf("REGIONAL_ASK");
        public static readonly OrderSource AGGREGATE_BID = ValueOf("AGGREGATE_BID");
        public static readonly OrderSource AGGREGATE_ASK = ValueOf("AGGREGATE_ASK");
        public static readonly OrderSource NTV = ValueOf("NTV");
        public static readonly OrderSource ntv = ValueOf("ntv");
        public static readonly OrderSource GLBX = ValueOf("GLBX");
        public static readonly OrderSource glbx = ValueOf("glbx");
        public static readonly OrderSource XEUR = ValueOf("XEUR");
        public static readonly OrderSource xeur = ValueOf("xeur");
        public static readonly OrderSource SMFE = ValueOf("SMFE");
        public static readonly OrderSource smfe = ValueOf("smfe");
        public static readonly OrderSource MEMX = ValueOf("MEMX");
        public static readonly OrderSource memx = ValueOf("memx");
        public static readonly OrderSource ABE = ValueOf("ABE");
        public static readonly OrderSource BATE = ValueOf("BATE");
        public static readonly OrderSource BI20 = ValueOf("BI20");
        public static readonly OrderSource BXTR = ValueOf("BXTR");
        public static readonly OrderSource BYX = ValueOf("BYX");
        public static readonly OrderSource BZX = ValueOf("BZX");
        public static readonly OrderSource CEUX = ValueOf("CEUX");
        public static readonly OrderSource CFE = ValueOf("CFE");
        public static readonly OrderSource CHIX = ValueOf("CHIX");
        public static readonly OrderSource DEA = ValueOf("DEA");
        public static readonly OrderSource DEX = ValueOf("DEX");
        public static readonly OrderSource ERIS = ValueOf("ERIS");
        public static readonly OrderSource ESPD = ValueOf("ESPD");
        public static readonly OrderSource FAIR = ValueOf("FAIR");
        public static readonly OrderSource ICE = ValueOf("ICE");
        public static readonly OrderSource ISE = ValueOf("ISE");
        public static readonly OrderSource IST = ValueOf("IST");
        public static readonly OrderSource NFX = ValueOf("NFX");
        public static readonly OrderSource XNFI = ValueOf("XNFI");
    }
}
