/*
 * Extension and helper methods that translate between platform types (periods, history types,
 * aggressor flags, screener value types) and dxFeed types, read instrument profile fields (type,
 * option side and style, tick bands, exchanges, root), and read or add entries in a
 * MessageSymbol's additional info. ToDxFeedOrderSource picks an order-book source from a symbol's
 * exchange code and then passes it through GetCorrectOrderSource, which uses the static
 * upper/lower-case source map to match the requested DOM aggregation. Unknown periods and history
 * types throw ArgumentException; other lookups fall back to Unknown, NoFlag, General, String or
 * EMPTY.
 */
using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using Side = com.dxfeed.api.data.Side;
using com.dxfeed.api.events;
using com.dxfeed.ipf;
using DxFeedVendor.API.Models;
using ScreenerDataModelsLibrary.Enums;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.Utils
{
    internal static class Extensions
    {
        /// <summary>
        /// Two-way map with the upper-case sources as direct keys and their lower-case counterparts
        /// as reverse keys; it is filled once and only GetCorrectOrderSource reads it.
        /// </summary>
        private static Map<OrderSource, OrderSource> orderSourceMapper;

        static Extensions()
        {
            orderSourceMapper = new Map<OrderSource, OrderSource>();
            orderSourceMapper.Add(OrderSource.NTV, OrderSource.ntv);
            orderSourceMapper.Add(OrderSource.GLBX, OrderSource.glbx);
            orderSourceMapper.Add(OrderSource.XEUR, OrderSource.xeur);
            orderSourceMapper.Add(OrderSource.SMFE, OrderSource.smfe);
            orderSourceMapper.Add(OrderSource.MEMX, OrderSource.memx);
        }

        /// <summary>
        /// Keeps the period's multiplier and converts its base with the switch below, so multiplier
        /// 5 with base Minute becomes a 5 MINUTE candle period.
        /// </summary>
        internal static ICandleSymbolAttribute ToDxFeed(this Period period)
        {
            return CandleSymbolAttributes.Period.NewPeriod(period.PeriodMultiplier, period.BasePeriod.ToDxFeed());
        }

        internal static CandleType ToDxFeed(this BasePeriod basePeriod)
        {
            switch (basePeriod)
            {
                case BasePeriod.Tick:
                    return CandleType.TICK;
                case BasePeriod.Second:
                    return CandleType.SECOND;
                case BasePeriod.Minute:
                    return CandleType.MINUTE;
                case BasePeriod.Hour:
                    return CandleType.HOUR;
                case BasePeriod.Day:
                    return CandleType.DAY;
                case BasePeriod.Week:
                    return CandleType.WEEK;
                case BasePeriod.Month:
                    return CandleType.MONTH;
                case BasePeriod.Year:
                    return CandleType.YEAR;
                default:
                    throw new ArgumentException($"Unknown base period - {basePeriod}");
            }
        }

        /// <summary>
        /// Only Bid, Ask and Last have candle price attributes here; any other history type throws.
        /// </summary>
        internal static ICandleSymbolAttribute ToDxFeed(this HistoryType historyType)
        {
            switch (historyType)
            {
                case HistoryType.Bid:
                    return CandleSymbolAttributes.Price.BID;
                case HistoryType.Ask:
                    return CandleSymbolAttributes.Price.ASK;
                case HistoryType.Last:
                    return CandleSymbolAttributes.Price.LAST;
                default:
                    throw new ArgumentException($"Unsupported history type - {historyType}");
            }
        }

        /// <summary>
        /// Matches the profile's type name exactly; SPREAD and PRODUCT are grouped with FUTURE as
        /// Futures, and any other name, in any other case, gives Unknown.
        /// </summary>
        internal static SymbolType GetSymbolType(this InstrumentProfile ip)
        {
            switch (ip.GetTypeName())
            {
                case "FUTURE":
                    return SymbolType.Futures;
                case "SPREAD":
                    return SymbolType.Futures;
                case "PRODUCT":
                    return SymbolType.Futures;
                case "ETF":
                    return SymbolType.ETF;
                case "BOND":
                    return SymbolType.Bonds;
                case "STOCK":
                    return SymbolType.Equities;
                case "FOREX":
                    return SymbolType.Forex;
                case "OPTION":
                    return SymbolType.Options;
                case "INDEX":
                    return SymbolType.Indexes;
                default:
                    return SymbolType.Unknown;
            }
        }

        internal static OptionType ToTerminalOptionType(this InstrumentProfile ip)
        {
            // A CFI code starting with "OC" is a call; any other code, even one that is not an
            // option code, is reported as Put.
            return ip.GetCFI().StartsWith("OC") ? OptionType.Call : OptionType.Put;
        }

        internal static DateTime ToDxFeedDateTime(this long value)
        {
            // 86,400,000 is the number of milliseconds in a day, so the value is read as a day
            // count and passed on as milliseconds, e.g. 2 becomes 172,800,000.
            return Tools.UnixTimeToDate(value * 86400000L);
        }

        /// <summary>
        /// Reads price increments as "increment [upper]" entries separated by ';'. Each band runs
        /// from the previous entry's upper bound to its own, starting at negative infinity, and an
        /// entry with no readable upper bound reaches positive infinity. Example: "0.01 1; 0.05"
        /// with multiplier 100 gives one band up to 1 with step 0.01 and tick value 1, and one band
        /// from 1 up with step 0.05 and tick value 5.
        /// </summary>
        internal static bool TryParseVariableTicks(this InstrumentProfile ip, out List<VariableTick> variableTicks)
        {
            var tickSizes = ip.GetPriceIncrements().Split(';');
            variableTicks = new List<VariableTick>();
            var lower = double.NegativeInfinity;
            var multipler = ip.GetMultiplier();
            foreach (var tick in tickSizes)
            {
                // Leading spaces are removed so that an entry after "; " splits with the increment
                // as its first token rather than an empty string.
                var trimmedTick = tick.TrimStart(' ');
                var values = trimmedTick.Split(' ');
                if (values.Length == 0)
                {
                    continue;
                }
                if (double.TryParse(values[0], NumberStyles.Float, CultureInfo.InvariantCulture, out var priceIncrement))
                {
                    var tickSize = 1.0;
                    // Without a positive multiplier, each tick is given a value of 1 instead of
                    // increment times multiplier.
                    if (multipler > 0)
                    {
                        tickSize = priceIncrement * multipler;
                    }

                    if (values.Length <= 1 || !double.TryParse(values[1], NumberStyles.Float, CultureInfo.InvariantCulture, out var upper))
                    {
                        upper = double.PositiveInfinity;
                    }
                    variableTicks.Add(new VariableTick(lower, upper, true, priceIncrement, tickSize));

                    // An entry whose increment does not parse is skipped and does not move the
                    // lower bound, so the next band starts where the last parsed one ended.
                    lower = upper;
                }
            }

            // False when no entry parsed, e.g. for an empty increments string; the list is still
            // set, but empty.
            return variableTicks.Count > 0;
        }

        /// <summary>
        /// A PRODUCT profile is its own root; any other profile takes its root from its product
        /// field.
        /// </summary>
        internal static string GetRoot(this InstrumentProfile ip)
            => ip.GetTypeName() == "PRODUCT"
            ? ip.GetSymbol()
            : ip.GetProduct();

        internal static string[] GetAvailableExchanges(this InstrumentProfile ip)
        {
            // Both lists are ';'-separated; empty entries from leading, trailing or doubled
            // separators are dropped.
            var mainExchanges = ip.GetExchanges().Split(';').Where(e => !string.IsNullOrEmpty(e));
            var optionRootsExchanges = ip.GetOPOL().Split(';').Where(e => !string.IsNullOrEmpty(e));
            // Duplicates that appear in both lists are kept once, in order of first appearance,
            // main exchanges first.
            return mainExchanges.Concat(optionRootsExchanges).Distinct().ToArray();
        }

        /// <summary>
        /// Only Buy and Sell carry over; every other side value gives NoFlag.
        /// </summary>
        internal static AggressorFlag ToTerminal(this Side side)
            => side switch
            {
                Side.Buy => AggressorFlag.Buy,
                Side.Sell => AggressorFlag.Sell,
                _ => AggressorFlag.NoFlag
            };

        internal static AggressorFlag ToTerminal(this DxFeedAggressorFlag flag)
            => flag switch
            {
                DxFeedAggressorFlag.Buy => AggressorFlag.Buy,
                DxFeedAggressorFlag.Sell => AggressorFlag.Sell,
                _ => AggressorFlag.NoFlag
            };

        /// <summary>
        /// Exchange codes are matched exactly and case-sensitively; any other code, including null,
        /// gives General.
        /// </summary>
        internal static DxFeedTickDataType ToTickDataType(this string exchangeId)
            => exchangeId switch
            {
                "XIST" => DxFeedTickDataType.Bist,
                "XEUR" => DxFeedTickDataType.Eurex,
                _ => DxFeedTickDataType.General
            };

        /// <summary>
        /// The first band whose CheckPrice accepts the price sets the rounding precision (a band without one rounds to 15 digits). With no
        /// symbol or no matching band, the price is returned unrounded.
        /// </summary>
        internal static double RoundToTicksize(this double price, MessageSymbol symbol)
        {
            if (symbol == null)
            {
                return price;
            }

            var variableTicks = symbol.VariableTickList;
            foreach (var variableTick in variableTicks)
            {
                if (variableTick.CheckPrice(price))
                {
                    return Math.Round(price, variableTick.Precision ?? 15);
                }
            }

            return price;
        }

        internal static double ToDouble(this string value)
        {
            // Returns 0 for null, empty or non-numeric text, so a failed parse cannot be told
            // apart from a real zero.
            if (TryParseInvariantDouble(value, out var result))
            {
                return result;
            }

            return 0d;
        }

        internal static bool TryParseInvariantDouble(this string str, out double value)
            => double.TryParse(str, NumberStyles.Float, CultureInfo.InvariantCulture, out value);

        internal static bool TryParseInvariantInt(this string str, out int value)
            => int.TryParse(str, NumberStyles.Integer, CultureInfo.InvariantCulture, out value);

        /// <summary>
        /// Case-insensitive substring test on the trading-hours text; a null profile or null hours
        /// gives false.
        /// </summary>
        internal static bool IsOPRAExchange(this InstrumentProfile ip)
            => ip?.GetTradingHours()?.Contains("OPRA", StringComparison.InvariantCultureIgnoreCase) == true;

        internal static bool IsOTCExchange(this InstrumentProfile ip)
            => ip?.GetTradingHours()?.Contains("OTC", StringComparison.InvariantCultureIgnoreCase) == true;

        /// <summary>
        /// Only the presence of an item with this Id counts, not its value; a null symbol or a null
        /// info list gives false.
        /// </summary>
        internal static bool IsOPRAExchange(this MessageSymbol message)
            => message?.SymbolAdditionalInfo?.Exists(i => i.Id == "IS_OPRA_SYMBOL") == true;

        internal static bool IsOTCExchange(this MessageSymbol message)
            => message?.SymbolAdditionalInfo?.Exists(i => i.Id == "IS_OTC_SYMBOL") == true;

        internal static bool TryGetTradingHours(this MessageSymbol message, out string scheduleId)
        {
            scheduleId = null;
            if (message?.SymbolAdditionalInfo == null)
            {
                return false;
            }

            var tradingHours = message.SymbolAdditionalInfo.FirstOrDefault(i => i.Id == "TRADING_HOURS")?.Value as string;
            // Only a non-empty string counts, and a value ending in "()" is treated as having no
            // schedule.
            if (tradingHours != null && !string.IsNullOrEmpty(tradingHours) && !tradingHours.EndsWith("()"))
            {
                scheduleId = tradingHours;
                return true;
            }
            return false;
        }

        internal static bool IsValid(this IDxOrder order)
            => !double.IsNaN(order.Price) && order.Side != Side.Undefined;

        /// <summary>
        /// For ids like "ABC:XCBT", the text after the last colon is the exchange code: CME group
        /// codes map to GLBX, XCBF to CFE, ICE codes to ICE, XEUR and TR to AGGREGATE_BID whatever
        /// the aggregation, and any other code is compared by name with the fixed source list. Ids
        /// without a colon are decided by ExchangeId and then by symbol type. Anything unmatched
        /// gives EMPTY.
        /// </summary>
        internal static OrderSource ToDxFeedOrderSource(this MessageSymbol symbol, DxFeedDomAggregation aggregation = DxFeedDomAggregation.MarketByOrder)
        {
            var exchBreakup = symbol.Id.Split(':');
            if (exchBreakup.Length > 1)
            {
                var exchid = exchBreakup[exchBreakup.Length - 1];
                switch (exchid)
                {
                    case "XCME":
                    case "XCEC":
                    case "XCBT":
                    case "XNYM":
                        return GetCorrectOrderSource(OrderSource.GLBX, aggregation);
                    case "XCBF":
                        return GetCorrectOrderSource(OrderSource.CFE, aggregation);
                    case "XEUR":
                    case "TR":
                        return OrderSource.AGGREGATE_BID;
                    case "IFEU":
                    case "IFLL":
                    case "IFLO":
                    case "IFLX":
                    case "IFUS":
                        return GetCorrectOrderSource(OrderSource.ICE, aggregation);
                    default:
                        foreach (var orderSource in GetAvailableOrderBookSources)
                        {
                            if (exchid.Equals((string)orderSource))
                            {
                                return GetCorrectOrderSource(orderSource, aggregation);
                            }
                        }
                        break;
                }
            }
            else
            {
                switch (symbol.ExchangeId)
                {
                    case "XOTC":
                    case "OOTC":
                        return OrderSource.AGGREGATE_BID;
                    case "EDGX":
                        return GetCorrectOrderSource(OrderSource.DEX, aggregation);
                }

                // Equities and ETFs on an exchange not handled above use the NTV book.
                if (symbol.SymbolType == SymbolType.Equities || symbol.SymbolType == SymbolType.ETF)
                {
                    return GetCorrectOrderSource(OrderSource.NTV, aggregation);
                }
            }
            return OrderSource.EMPTY;
        }

        /// <summary>
        /// MarketByPrice turns an upper-case source into its lower-case partner, and MarketByOrder
        /// turns a lower-case one back into upper case. Sources with no partner, or already in the
        /// requested form, are returned as they are: GLBX becomes glbx for MarketByPrice and stays
        /// GLBX for MarketByOrder, while CFE stays CFE either way.
        /// </summary>
        private static OrderSource GetCorrectOrderSource(OrderSource orderSource, DxFeedDomAggregation aggregation)
        {
            if (aggregation == DxFeedDomAggregation.MarketByPrice)
            {
                if (orderSourceMapper.TryGetDirect(orderSource, out var aggregatedSource))
                {
                    return aggregatedSource;
                }
            }
            else if (aggregation == DxFeedDomAggregation.MarketByOrder)
            {
                if (orderSourceMapper.TryGetReverse(orderSource, out var reversedSource))
                {
                    return reversedSource;
                }
            }

            return orderSource;
        }

        /// <summary>
        /// A new array is built on every read; the entries are compared one by one by their string
        /// form in ToDxFeedOrderSource.
        /// </summary>
        private static OrderSource[] GetAvailableOrderBookSources
        {
            get
            {
                return new[]
                {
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
                    OrderSource.XNFI
                };
            }
        }

        public static string HttpEncode(this CandleSymbol candleSymbol)
        {
            // Only '&' and '#' are replaced, with "[%26]" and "[%23]"; every other character of
            // the candle symbol is left as it is.
            return candleSymbol.ToString().Replace("&", "[%26]").Replace("#", "[%23]");
        }

        public static DateTime GetQuoteTime(this IDxQuote quote)
        {
            // The later of the ask and bid times; when they are equal, the bid time is used.
            return quote.AskTime > quote.BidTime
                           ? quote.AskTime
                           : quote.BidTime;
        }

        /// <summary>
        /// Only Number maps to a numeric operand; every other value type is treated as a string.
        /// </summary>
        public static QScreenerOperandValueType ToQScreenerValueType(this DxFeedScreenerValueType valueType)
            => valueType switch
            {
                DxFeedScreenerValueType.Number => QScreenerOperandValueType.Number,
                _ => QScreenerOperandValueType.String,
            };

        /// <summary>
        /// Lazily yields consecutive copies of up to nSize items, the last one possibly shorter,
        /// e.g. 65 items with the default 30 give 30, 30 and 5; an empty list yields nothing.
        /// </summary>
        public static IEnumerable<List<T>> SplitList<T>(List<T> locations, int nSize = 30)
        {
            for (var i = 0; i < locations.Count; i += nSize)
            {
                yield return locations.GetRange(i, Math.Min(nSize, locations.Count - i));
            }
        }

        public static void SetTradingSymbol(this MessageSymbol symbol, string tradingSymbolId)
        {
            // Creates the info list when absent; each call appends a new hidden item, so calling
            // twice leaves two TradingSymbol entries.
            symbol.SymbolAdditionalInfo ??= new();
            symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
            {
                GroupInfo = "#10.General",
                Id = "TradingSymbol",
                DataType = ComparingType.String,
                Value = tradingSymbolId,
                Hidden = true,
                SortIndex = 190
            });
        }

        public static DxFeedOptionExpirationStyle TryGetOptionStyle(this InstrumentProfile ip)
        {
            var cfi = ip.GetCFI();
            var result = DxFeedOptionExpirationStyle.Unknown;
            // Among the listed codes, 'A' in the third position marks American style and 'E' marks
            // European; any code not in the list, including other option codes, gives Unknown.
            switch (cfi)
            {
                case "OCAFPS":
                case "OCAXPS":
                case "OPAFPS":
                case "OPAXPS":
                    result = DxFeedOptionExpirationStyle.American;
                    break;
                case "OCEFPS":
                case "OCEXPS":
                case "OCEFCS":
                case "OPEFPS":
                case "OPEXPS":
                case "OPEFCS":
                    result = DxFeedOptionExpirationStyle.European;
                    break;
                default:
                    result = DxFeedOptionExpirationStyle.Unknown;
                    break;
            }
            return result;
        }
    }
}
