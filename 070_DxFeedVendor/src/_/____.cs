/*
 * Static extension helpers that translate dxFeed types into trading platform types and back. The
 * dxFeed types are instrument profiles, candle symbols, orders and quotes; the platform types are
 * periods, symbol and option types, aggressor flags, order sources and variable tick tables. Most
 * helpers are switch or string-comparison mappings that fall back to a default such as Unknown,
 * NotSet, Put or EMPTY for unmatched input. The candle period and price helpers throw
 * ArgumentException instead. Order source resolution reads a MessageSymbol's Id or ExchangeId and
 * can pass the result through the pair table that the static constructor fills once and
 * MapOrderSource reads.
 */
using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using com.dxfeed.api.parser;
using com.dxfeed.ipf;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using ScreenerDataModelsLibrary.Enums;

namespace 냡
{
    static class 냡냥
    {
        /// <summary>
        /// Pairs uppercase sources with their lowercase counterparts; it is written only in the
        /// static constructor and afterwards only read, by MapOrderSource.
        /// </summary>
        private static Map<OrderSource, OrderSource> orderSourceMap;

        static 냡냥()
        {
            var map = new Map<OrderSource, OrderSource>();
            map.Add(OrderSource.NTV, OrderSource.ntv);
            map.Add(OrderSource.GLBX, OrderSource.glbx);
            map.Add(OrderSource.XEUR, OrderSource.xeur);
            map.Add(OrderSource.SMFE, OrderSource.smfe);
            map.Add(OrderSource.MEMX, OrderSource.memx);
            orderSourceMap = map;
        }

        /// <summary>
        /// Combines the period multiplier with the mapped base type, so a base period the switch
        /// below does not list makes this throw ArgumentException.
        /// </summary>
        internal static ICandleSymbolAttribute 낿(this Period period)
        {
            return CandleSymbolAttributes.Period.NewPeriod(period.PeriodMultiplier, 낿(period.BasePeriod));
        }
        internal static CandleType 낿(this BasePeriod basePeriod) =>
            basePeriod switch
            {
                BasePeriod.Tick => CandleType.TICK,
                BasePeriod.Second => CandleType.SECOND,
                BasePeriod.Minute => CandleType.MINUTE,
                BasePeriod.Hour => CandleType.HOUR,
                BasePeriod.Day => CandleType.DAY,
                BasePeriod.Week => CandleType.WEEK,
                BasePeriod.Month => CandleType.MONTH,
                BasePeriod.Year => CandleType.YEAR,
                _ => throw new ArgumentException(a.z.낺냌() + basePeriod)
            };
        /// <summary>
        /// Only Bid, Ask and Last have a candle price attribute; any other history type throws.
        /// </summary>
        internal static ICandleSymbolAttribute 낿(this HistoryType historyType) =>
            historyType switch
            {
                HistoryType.Bid => CandleSymbolAttributes.Price.BID,
                HistoryType.Ask => CandleSymbolAttributes.Price.ASK,
                HistoryType.Last => CandleSymbolAttributes.Price.LAST,
                _ => throw new ArgumentException(a.z.낺냊() + historyType)
            };
        /// <summary>
        /// Exact, case-sensitive type-name comparisons; three different names all map to Futures,
        /// and any name matched by none gives Unknown.
        /// </summary>
        internal static SymbolType 낿(this InstrumentProfile profile)
        {
            var typeName = profile.GetTypeName();
            if (typeName == a.z.낺냸() || typeName == a.z.낺낸() || typeName == a.z.낺낦())
                return SymbolType.Futures;
            if (typeName == a.z.낺낽())
                return SymbolType.Options;
            if (typeName == a.z.낺냲())
                return SymbolType.Equities;
            if (typeName == a.z.낺넂())
                return SymbolType.Forex;
            if (typeName == a.z.낺냏())
                return SymbolType.Indexes;
            if (typeName == a.z.낺냛())
                return SymbolType.ETF;
            if (typeName == a.z.낺낧())
                return SymbolType.Bonds;
            return SymbolType.Unknown;
        }
        /// <summary>
        /// Only the CFI prefix test decides, so any profile whose CFI lacks that prefix, option or
        /// not, is reported as Put.
        /// </summary>
        internal static OptionType 낒(this InstrumentProfile profile) =>
            profile.GetCFI().StartsWith(a.z.낺널()) ? OptionType.Call : OptionType.Put;
        /// <summary>
        /// Converts a day count to milliseconds before the Unix conversion, e.g. 2 days becomes
        /// 172,800,000.
        /// </summary>
        internal static DateTime 낿(this long days) => Tools.UnixTimeToDate(days * 86400000L);
        /// <summary>
        /// Parses ';'-separated "tick breakup" pairs into consecutive price bands. For example,
        /// "0.01 10; 0.05" with multiplier 50 gives a band from -infinity to 10 with tick 0.01 and
        /// value 0.5, then a band from 10 to +infinity with tick 0.05 and value 2.5.
        /// </summary>
        internal static bool 낿(this InstrumentProfile profile, out List<VariableTick> ticks)
        {
            var priceIncrements = profile.GetPriceIncrements().Split(';');

            ticks = new List<VariableTick>();
            double previousBreakup = double.NegativeInfinity;
            double multiplier = profile.GetMultiplier();
            foreach (var priceIncrement in priceIncrements)
            {
                // TrimStart removes the space after each ';' so the tick is always the first
                // token.
                var priceIncrementToArray = priceIncrement.TrimStart(' ').Split(' ');
                // A segment whose first token is not a number adds no band and leaves the lower
                // bound where it was; an empty increments string therefore yields false.
                if (priceIncrementToArray.Length != 0 && double.TryParse(priceIncrementToArray[0], NumberStyles.Float, CultureInfo.InvariantCulture, out var tick))
                {
                    // A multiplier of zero or below leaves the tick value at 1 instead of scaling
                    // it.
                    double valueToMinTick = 1d;
                    if (multiplier > 0)
                    {
                        valueToMinTick = tick * multiplier;
                    }

                    // A missing or unparseable breakup makes this band open-ended upward.
                    if (!(priceIncrementToArray.Length > 1 && double.TryParse(priceIncrementToArray[1], NumberStyles.Float, CultureInfo.InvariantCulture, out var nextBreakup)))
                        nextBreakup = double.PositiveInfinity;

                    ticks.Add(new VariableTick(previousBreakup, nextBreakup, true, tick, valueToMinTick, null));
                    // Each band starts where the previous one ended, so the bands chain without
                    // gaps.
                    previousBreakup = nextBreakup;
                }
            }
            return ticks.Count > 0;
        }

        /// <summary>
        /// One particular type name uses the symbol itself; every other type uses the product.
        /// </summary>
        internal static string 낭(this InstrumentProfile profile) => profile.GetTypeName() == a.z.낺낦() ? profile.GetSymbol() : profile.GetProduct();
        /// <summary>
        /// Exchanges come first, then OPOL entries; empty entries are dropped and repeats removed.
        /// For example, "A;B;" and "B;C" give A, B, C.
        /// </summary>
        internal static string[] 넌(this InstrumentProfile profile) => profile.GetExchanges().Split(';').Where(x => !string.IsNullOrEmpty(x)).Concat(profile.GetOPOL().Split(';').Where(x => !string.IsNullOrEmpty(x))).Distinct().ToArray();
        internal static AggressorFlag 낿(this Side side) => side switch
        {
            Side.Buy => AggressorFlag.Buy,
            Side.Sell => AggressorFlag.Sell,
            _ => AggressorFlag.NotSet
        };
        internal static AggressorFlag 낿(this 낙.낙납 direction) => direction switch
        {
            낙.낙납.낒넃넋 => AggressorFlag.Buy,
            낙.낙납.낒넃냍 => AggressorFlag.Sell,
            _ => AggressorFlag.NotSet
        };
        internal static 낙.낙냬 낿(this string chainSide) =>
            chainSide == a.z.낺냢() ? 낙.낙냬.낒넃냦 :
            chainSide == a.z.낺냙() ? 낙.낙냬.낒넃넃 :
            낙.낙냬.낒넃낖;
        /// <summary>
        /// Rounds to the precision of the first tick band whose CheckPrice accepts the price. A
        /// null symbol or no matching band returns the price unchanged, and a non-null symbol must
        /// be a MessageSymbolInfo.
        /// </summary>
        internal static double 낿(this double price, MessageSymbol symbol)
        {
            if (symbol == null) return price;
            foreach (var priceIncrement in ((MessageSymbolInfo)symbol).VariableTickList)
                if (priceIncrement.CheckPrice(price))
                    return Math.Round(price, priceIncrement.Precision);
            return price;
        }
        /// <summary>
        /// Any unparseable text, including null, becomes 0.
        /// </summary>
        internal static double 낒(this string text) => 낿(text, out double x) ? x : 0;
        /// <summary>
        /// NumberStyles.Float with the invariant culture reads "1.5" the same under every current
        /// culture, but rejects thousands separators such as "1,000".
        /// </summary>
        internal static bool 낿(this string text, out double number) => double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
        internal static bool 낿(this string text, out int number) => int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out number);
        /// <summary>
        /// Null-safe: a null profile or null trading hours gives false; the substring match ignores
        /// case.
        /// </summary>
        internal static bool 냶(this InstrumentProfile profile) => profile?.GetTradingHours()?.Contains(a.z.낺넅(), StringComparison.InvariantCultureIgnoreCase) == true;
        internal static bool 냎(this InstrumentProfile profile) => profile?.GetTradingHours()?.Contains(a.z.낺냑(), StringComparison.InvariantCultureIgnoreCase) == true;
        internal static bool 낿(this MessageSymbol symbol) => symbol?.SymbolAdditionalInfo?.Exists(x => x.Id == a.z.낚넀()) == true;
        internal static bool 낒(this MessageSymbol symbol) => symbol?.SymbolAdditionalInfo?.Exists(x => x.Id == a.z.낚냹()) == true;
        /// <summary>
        /// Yields a value only when the matching item's value is a non-empty string without the
        /// excluded suffix; a non-string value becomes null through the as cast and gives false.
        /// </summary>
        internal static bool 낿(this MessageSymbol symbol, out string value)
        {
            value = null;
            if (symbol?.SymbolAdditionalInfo == null) return false;
            var align = symbol.SymbolAdditionalInfo.FirstOrDefault(x => x.Id == a.z.낚넉())?.Value as string;
            if (align != null && !string.IsNullOrEmpty(align) && !align.EndsWith(a.z.낺나()))
            {
                value = align;
                return true;
            }
            return false;
        }
        /// <summary>
        /// An order counts only when its price is a number and its side is not zero.
        /// </summary>
        internal static bool 낿(this IDxOrder order) => !double.IsNaN(order.Price) && order.Side != 0;
        /// <summary>
        /// For an Id with ':' the last segment is taken as the exchange code. Codes are checked
        /// against fixed groups first, then against the listed order book sources in order. Ids
        /// without ':' fall back to ExchangeId and then to the equity or ETF symbol type.
        /// AGGREGATE_BID is returned without mode mapping, and nothing matched gives EMPTY.
        /// </summary>
        internal static OrderSource 낿(this MessageSymbol symbol, 낙.낙냭 mode = 낙.낙냭.낒넃냈)
        {
            var c = ((MessageSymbolInfo)symbol).Id.Split(':');
            if (c.Length > 1)
            {
                var exchange = c[c.Length - 1];
                if (exchange == a.z.낺넍() || exchange == a.z.낺냅() || exchange == a.z.낺낞() || exchange == a.z.낺낮())
                    return MapOrderSource(OrderSource.GLBX, mode);
                if (exchange == a.z.낚낿())
                    return MapOrderSource(OrderSource.CFE, mode);
                if (exchange == a.z.낺냙() || exchange == a.z.낚낰())
                    return OrderSource.AGGREGATE_BID;
                if (exchange == a.z.낚낒() || exchange == a.z.낚낭() || exchange == a.z.낚넌() || exchange == a.z.낚냶() || exchange == a.z.낚냎())
                    return MapOrderSource(OrderSource.ICE, mode);

                foreach (var order in GetAvailableOrderBookSources)
                    if (exchange.Equals((string)order))
                        return MapOrderSource(order, mode);
            }
            else
            {
                var exchangeId = ((MessageSymbolInfo)symbol).ExchangeId;
                if (exchangeId == a.z.낚낣() || exchangeId == a.z.낚냯())
                    return OrderSource.AGGREGATE_BID;
                if (exchangeId == a.z.냉())
                    return MapOrderSource(OrderSource.DEX, mode);
                if (((MessageSymbolInfo)symbol).SymbolType == SymbolType.Equities || ((MessageSymbolInfo)symbol).SymbolType == SymbolType.ETF)
                    return MapOrderSource(OrderSource.NTV, mode);
            }
            return OrderSource.EMPTY;
        }

        /// <summary>
        /// The mode picks a forward lookup, a reverse lookup or none; sources without a pair, such
        /// as CFE, ICE or DEX, come back unchanged in every mode.
        /// </summary>
        private static OrderSource MapOrderSource(OrderSource source, 낙.낙냭 mode)
        {
            OrderSource x = default;
            if (mode == 낙.낙냭.낒넃낛 && orderSourceMap.TryGetDirect(source, out x))
            {
                return x;
            }
            if (mode == 낙.낙냭.낒넃낺 && orderSourceMap.TryGetReverse(source, ref x))
            {
                return x;
            }
            return source;
        }

        /// <summary>
        /// A new array is built on each access; the first entry whose string form equals the
        /// exchange code wins.
        /// </summary>
        private static OrderSource[] GetAvailableOrderBookSources =>
            new OrderSource[]{
                OrderSource.ABE,
                OrderSource.BATE,
                OrderSource.BI20,
                OrderSource.BXTR,
                OrderSource.BYX,
                OrderSource.BZX,
                OrderSource.CEUX,
                OrderSource.CFE,
                OrderSource.CHIX,
                OrderSource.DEA,
                OrderSource.DEX,
                OrderSource.ERIS,
                OrderSource.ESPD,
                OrderSource.FAIR,
                OrderSource.GLBX,
                OrderSource.ICE,
                OrderSource.ISE,
                OrderSource.IST,
                OrderSource.NFX,
                OrderSource.NTV,
                OrderSource.SMFE,
                OrderSource.XEUR,
                OrderSource.XNFI,
            };

        /// <summary>
        /// The two replacements run in order, so the second also sees text produced by the first.
        /// </summary>
        public static string 낿(this CandleSymbol candleSymbol) => candleSymbol.ToString().Replace(a.z.낺넄(), a.z.낚냬()).Replace(a.z.낚납(), a.z.낚낷());

        /// <summary>
        /// Takes the later of the ask and bid times; on a tie the bid time is returned.
        /// </summary>
        public static DateTime 낿(this IDxQuote quote) => quote.AskTime > quote.BidTime ? quote.AskTime : quote.BidTime;

        /// <summary>
        /// Only one value type is numerical; every other value maps to String.
        /// </summary>
        public static QScreenerOperandValueType 낿(this 낙.낙낷 valueType) =>
             valueType switch
             {
                 낙.낙낷.낒넃냉 => QScreenerOperandValueType.Numerical,
                 _ => QScreenerOperandValueType.String
             };
        /// <summary>
        /// Splits the list into copies of at most size items, e.g. 65 items give batches of 30, 30
        /// and 5; an empty list yields nothing.
        /// </summary>
        public static IEnumerable<List<T>> 낿<T>(List<T> items, int size = 30)
        {
            for (int i = 0; i < items.Count; i += size)
            {
                yield return items.GetRange(i, Math.Min(size, items.Count - i));
            }
        }
        /// <summary>
        /// Creates the additional-info list when it is null, then appends a hidden string item;
        /// each call adds another item even if one with the same Id exists.
        /// </summary>
        public static void 낿(this MessageSymbol symbol, string value) => (symbol.SymbolAdditionalInfo ??= new List<AdditionalInfoItem>()).Add(new AdditionalInfoItem
        {
            GroupInfo = a.z.낚냂(),
            Id = a.z.낚낤(),
            DataType = ComparingType.String,
            Value = value,
            Hidden = true,
            SortIndex = 190,
        });

        /// <summary>
        /// Exact CFI matches select one of two groups; any other CFI, including an unlisted one,
        /// gets the third value.
        /// </summary>
        public static 낙.낙너 낰(this InstrumentProfile profile)
        {
            var productTyle = profile.GetCFI();
            if (productTyle == a.z.낚냭() || productTyle == a.z.낚너() ||
                productTyle == a.z.낚냤() || productTyle == a.z.낚냡())
                return 낙.낙너.낒넃냹;
            if (productTyle == a.z.낚난() || productTyle == a.z.낚냣() || productTyle == a.z.낚넎() ||
                productTyle == a.z.낚낙() || productTyle == a.z.낚낗() || productTyle == a.z.낚냕())
                return 낙.낙너.낒넃넀;
            return 낙.낙너.낒넃냫;
        }
    }
}
