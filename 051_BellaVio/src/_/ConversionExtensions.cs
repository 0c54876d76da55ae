/*
 * Translates between the Valratec API's enums and records and the TradingPlatform business-layer
 * types, in both directions. Most methods are single switch expressions, and each one chooses for
 * itself whether an unmapped or null input falls to a neutral default or throws an
 * ArgumentException. ToOppositeOrderSide chains ToSide, Opposite and ToOrderSide, so it depends on
 * all three mappings. ToVariableTicks builds the tick-size table for a contract and calls
 * GetTickCost for each row. The remaining helpers parse text, compare stop-loss and take-profit
 * lists, and build display strings and keys.
 */
using System.Globalization;
using System.Runtime.CompilerServices;

using Newtonsoft.Json;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using 낭;

namespace 낒
{
    /// <summary>
    /// Offers some usable extensions.
    /// </summary>
    internal static class ConversionExtensions
    {
        /// <summary>
        /// Futures and FutureSpread both become Futures; every other symbol type becomes Unknown
        /// rather than throwing.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.SymbolType ToSymbolType(this BellaVio.API.ValratecSymbolType symbolType) {
            return symbolType switch
            {
                BellaVio.API.ValratecSymbolType.Futures or BellaVio.API.ValratecSymbolType.FutureSpread => TradingPlatform.BusinessLayer.SymbolType.Futures,
                BellaVio.API.ValratecSymbolType.Option => TradingPlatform.BusinessLayer.SymbolType.Options,
                _ => TradingPlatform.BusinessLayer.SymbolType.Unknown,
            };
        }

        /// <summary>
        /// Null and any value other than Put or Call throw an ArgumentException whose message ends
        /// with the input.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.OptionType ToOptionType(this BellaVio.API.ValratecOptionType? optionType) {
            return optionType switch
            {
                null => throw new ArgumentException(a.v.넁() + optionType),
                BellaVio.API.ValratecOptionType.Put => TradingPlatform.BusinessLayer.OptionType.Put,
                BellaVio.API.ValratecOptionType.Call => TradingPlatform.BusinessLayer.OptionType.Call,
                _ => throw new ArgumentException(a.v.넁() + optionType),
            };
        }

        /// <summary>
        /// Null or any value other than Buy or Sell becomes AggressorFlag.None, so trades with no
        /// side still convert.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.AggressorFlag ToAggressorFlag(this BellaVio.API.ValratecSide? side) {
            return side switch
            {
                BellaVio.API.ValratecSide.Buy => TradingPlatform.BusinessLayer.AggressorFlag.Buy,
                BellaVio.API.ValratecSide.Sell => TradingPlatform.BusinessLayer.AggressorFlag.Sell,
                _ => TradingPlatform.BusinessLayer.AggressorFlag.None
            };
        }

        /// <summary>
        /// The switch reads tickDirection.Value, so a null input throws InvalidOperationException
        /// before the default arm is reached; a non-null unmapped value becomes Steady.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.TickDirection ToTickDirection(this BellaVio.API.ValratecTickDirection? tickDirection) {
            return tickDirection.Value switch
            {
                BellaVio.API.ValratecTickDirection.Plus => TradingPlatform.BusinessLayer.TickDirection.Uptick,
                BellaVio.API.ValratecTickDirection.Same => TradingPlatform.BusinessLayer.TickDirection.Steady,
                BellaVio.API.ValratecTickDirection.Minus => TradingPlatform.BusinessLayer.TickDirection.Downtick,
                _ => TradingPlatform.BusinessLayer.TickDirection.Steady,
            };
        }

        /// <summary>
        /// Depth levels have no neutral quote type, so null or an unknown side throws instead of
        /// returning a default.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.QuotePriceType ToQuotePriceType(this BellaVio.API.ValratecDepthLevelSide? side) {
            return side switch
            {
                BellaVio.API.ValratecDepthLevelSide.Buy => TradingPlatform.BusinessLayer.QuotePriceType.Bid,
                BellaVio.API.ValratecDepthLevelSide.Sell => TradingPlatform.BusinessLayer.QuotePriceType.Ask,
                _ => throw new ArgumentException(a.v.넏() + side),
            };
        }

        /// <summary>
        /// Only the Tick, Minute, Hour and Day base periods are supported; any other period throws,
        /// so callers must request history in one of these four.
        /// </summary>
        internal static BellaVio.API.ValratecHistoryPeriod ToHistoryPeriod(this TradingPlatform.BusinessLayer.BasePeriod period) {
            return period switch
            {
                TradingPlatform.BusinessLayer.BasePeriod.Tick => BellaVio.API.ValratecHistoryPeriod.Tick,
                TradingPlatform.BusinessLayer.BasePeriod.Minute => BellaVio.API.ValratecHistoryPeriod.Minute,
                TradingPlatform.BusinessLayer.BasePeriod.Hour => BellaVio.API.ValratecHistoryPeriod.Hour,
                TradingPlatform.BusinessLayer.BasePeriod.Day => BellaVio.API.ValratecHistoryPeriod.Day,
                _ => throw new ArgumentException(a.v.냧() + period),
            };
        }

        /// <summary>
        /// The key joins UnderlierId and Group with a fixed separator. Positions that share both
        /// values produce the same key.
        /// </summary>
        internal static string ToGroupKey(this 낭.낭낕 position)
        {
            return string.Concat(position.UnderlierId, a.v.냪(), position.Group);
        }

        /// <summary>
        /// Null or an unlisted order type throws. The StrategyOrder overload below returns the same
        /// names, except that it can also report a trailing stop.
        /// </summary>
        internal static string ToOrderTypeName(this BellaVio.API.ValratecOrderType? orderType)
        {
            return orderType switch
            {
                BellaVio.API.ValratecOrderType.Market => a.v.냟(),
                BellaVio.API.ValratecOrderType.Limit => a.v.넑(),
                BellaVio.API.ValratecOrderType.Stop => a.v.낵(),
                BellaVio.API.ValratecOrderType.StopLimit => a.v.났(),
                BellaVio.API.ValratecOrderType.MarketIfTouched => a.v.낡(),
                _ => throw new ArgumentException(a.v.낲() + orderType),
            };
        }

        /// <summary>
        /// A Stop order gets a separate name when IsTrailing is set; all other types match the
        /// nullable-enum overload above.
        /// </summary>
        internal static string ToOrderTypeName(this StrategyOrder order)
        {
            return order.OrderType switch
            {
                BellaVio.API.ValratecOrderType.Market => a.v.냟(),
                BellaVio.API.ValratecOrderType.Limit => a.v.넑(),
                BellaVio.API.ValratecOrderType.Stop => order.IsTrailing ? a.v.낕() : a.v.낵(),
                BellaVio.API.ValratecOrderType.StopLimit => a.v.났(),
                BellaVio.API.ValratecOrderType.MarketIfTouched => a.v.낡(),
                _ => throw new ArgumentException(a.v.낲() + order.OrderType),
            };
        }

        /// <summary>
        /// New and Replaced both count as Opened. Null or any unlisted status becomes None instead
        /// of throwing.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.OrderStatus ToOrderStatus(this BellaVio.API.ValratecOrderStatus? status)
        {
            return status switch
            {
                BellaVio.API.ValratecOrderStatus.New or BellaVio.API.ValratecOrderStatus.Replaced => TradingPlatform.BusinessLayer.OrderStatus.Opened,
                BellaVio.API.ValratecOrderStatus.PartiallyFilled => TradingPlatform.BusinessLayer.OrderStatus.PartlyFilled,
                BellaVio.API.ValratecOrderStatus.Filled => TradingPlatform.BusinessLayer.OrderStatus.Filled,
                BellaVio.API.ValratecOrderStatus.Canceled => TradingPlatform.BusinessLayer.OrderStatus.Cancelled,
                BellaVio.API.ValratecOrderStatus.Rejected => TradingPlatform.BusinessLayer.OrderStatus.Rejected,
                _ => TradingPlatform.BusinessLayer.OrderStatus.None,
            };
        }

        /// <summary>
        /// Buy and BuyMinus become Buy; Sell and all four short or cross-short variants become
        /// Sell. Null or any other value throws.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.Side ToSide(this BellaVio.API.ValratecOrderSide? side)
        {
            return side switch
            {
                BellaVio.API.ValratecOrderSide.Buy or BellaVio.API.ValratecOrderSide.BuyMinus => TradingPlatform.BusinessLayer.Side.Buy,
                BellaVio.API.ValratecOrderSide.Sell or BellaVio.API.ValratecOrderSide.SellPlus or BellaVio.API.ValratecOrderSide.SellShort or BellaVio.API.ValratecOrderSide.SellShortExempt or BellaVio.API.ValratecOrderSide.CrossShort or BellaVio.API.ValratecOrderSide.CrossShortExempt => TradingPlatform.BusinessLayer.Side.Sell,
                _ => throw new ArgumentException(a.v.낢() + side),
            };
        }

        /// <summary>
        /// The side is reduced to plain Buy or Sell before it is flipped, so the result is always
        /// plain Buy or Sell. For example, SellShort gives Buy and BuyMinus gives Sell. A null
        /// input throws from ToSide.
        /// </summary>
        internal static BellaVio.API.ValratecOrderSide ToOppositeOrderSide(this BellaVio.API.ValratecOrderSide? side)
        {
            return ToOrderSide(Opposite(ToSide(side)));
        }
        /// <summary>
        /// Any value other than Buy maps to Buy.
        /// </summary>
        internal static Side Opposite(this Side side) {
            return side == Side.Buy ? Side.Sell : Side.Buy;
        }

        internal static BellaVio.API.ValratecOrderSide ToOrderSide(this Side side)
        {
            return side switch {
                Side.Buy => BellaVio.API.ValratecOrderSide.Buy,
                Side.Sell => BellaVio.API.ValratecOrderSide.Sell,
                _ => throw new ArgumentException(a.v.낢() + side),
            };
        }

        /// <summary>
        /// UnknownTimeInForce is sent as Day, so an order with no explicit time in force is placed
        /// as a day order.
        /// </summary>
        internal static BellaVio.API.ValratecOrderDuration ToOrderDuration(this TradingPlatform.BusinessLayer.TimeInForce timeInForce)
        {
            return timeInForce switch
            {
                TimeInForce.UnknownTimeInForce or TimeInForce.Day => BellaVio.API.ValratecOrderDuration.Day,
                TimeInForce.FOK => BellaVio.API.ValratecOrderDuration.FOK,
                TimeInForce.GTC => BellaVio.API.ValratecOrderDuration.GTC,
                TimeInForce.IOC => BellaVio.API.ValratecOrderDuration.IOC,
                TimeInForce.GTT => BellaVio.API.ValratecOrderDuration.GTT,
                TimeInForce.ATO => BellaVio.API.ValratecOrderDuration.ATO,
                TimeInForce.ATC => BellaVio.API.ValratecOrderDuration.ATC,
                _ => throw new ArgumentException(a.v.낶() + timeInForce),
            };
        }

        /// <summary>
        /// GoodTillCrossing and GTC both become GTC, so a GoodTillCrossing duration that is
        /// converted and sent back through ToOrderDuration returns as plain GTC.
        /// </summary>
        internal static TradingPlatform.BusinessLayer.TimeInForce ToTimeInForce(this BellaVio.API.ValratecOrderDuration? duration)
        {
            return duration switch
            {
                BellaVio.API.ValratecOrderDuration.Day => TradingPlatform.BusinessLayer.TimeInForce.Day,
                BellaVio.API.ValratecOrderDuration.GTC or BellaVio.API.ValratecOrderDuration.GoodTillCrossing => TradingPlatform.BusinessLayer.TimeInForce.GTC,
                BellaVio.API.ValratecOrderDuration.ATO => TradingPlatform.BusinessLayer.TimeInForce.ATO,
                BellaVio.API.ValratecOrderDuration.IOC => TradingPlatform.BusinessLayer.TimeInForce.IOC,
                BellaVio.API.ValratecOrderDuration.FOK => TradingPlatform.BusinessLayer.TimeInForce.FOK,
                BellaVio.API.ValratecOrderDuration.GTT => TradingPlatform.BusinessLayer.TimeInForce.GTT,
                BellaVio.API.ValratecOrderDuration.ATC => TradingPlatform.BusinessLayer.TimeInForce.ATC,
                _ => throw new ArgumentException(a.v.낶() + duration),
            };
        }

        /// <summary>
        /// Null or empty text gives null. Only digits and a decimal point are accepted in the
        /// invariant culture, so input such as "-1.5", "1,000" or " 2" fails to parse and also
        /// gives null.
        /// </summary>
        internal static double? ToNullableDouble(this string text)
        {
            if (string.IsNullOrEmpty(text)) return null;
            return double.TryParse(text, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out double value) ? value : null;
        }

        /// <summary>
        /// Null or whitespace text returns defaultValue without trying to deserialize.
        /// </summary>
        internal static T ParseOrDefault<T>(this string text, T defaultValue) where T : struct {
            if (string.IsNullOrWhiteSpace(text))
                return defaultValue;

            try
            {
                // The text is placed between two copies of the same string and deserialized as
                // JSON into T. Any exception during deserialization is swallowed and defaultValue
                // is returned.
                return JsonConvert.DeserializeObject<T>(a.v.낾() + text + a.v.낾());
            }
            catch
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// A different count counts as a change. Otherwise the lists are compared by index and only
        /// IsTrailing is checked, so a reordered list can count as changed and other differences in
        /// the fields are ignored.
        /// </summary>
        internal static bool HasTrailingChanges(this IList<SlTpHolder> current, IList<SlTpHolder> other) {
            if (current.Count != other.Count)
                return true;

            for (var i = 0; i < current.Count; i++) {
                var left = current[i];
                var right = other[i];

                if (left.IsTrailing != right.IsTrailing)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Prefers a two-row variable tick table taken from VariableTickTableCode and falls back to
        /// a single fixed row built from MinPriceIncrement. If neither applies, it returns an empty
        /// list.
        /// </summary>
        internal static List<VariableTick> ToVariableTicks(this 낭.낭넃 contract) {
            // The code below relies on these values, not on the names: DEFAULT1000 is 500 and
            // DEFAULTQ is 25, for example.
            const int DEFAULT1000 = 500;
            const int DEFAULT100 = 5;
            const int DEFAULT10 = 10;
            const int DEFAULT1 = 1;
            const int DEFAULT2 = 2;
            const int DEFAULTQ = 25;
            const int E7 = 300;

            List<VariableTick> ticks = new();

            // VariableTickTableCode
            if (contract.VariableTickTableCode.HasValue)
            {
                // Across the cases below, below63K is used as the price threshold, below150K as
                // the tick size under it and above150K as the tick size above it.
                decimal? below63K = null, below150K = null, above150K = null;
                switch (contract.VariableTickTableCode)
                {
                    case 1:
                        below63K = DEFAULT1000;
                        below150K = DEFAULT100;
                        above150K = DEFAULT10;
                        break;

                    case 2:
                        below63K = DEFAULT100;
                        below150K = 0.5M;
                        above150K = DEFAULT1;
                        break;

                    case 3:
                        below63K = DEFAULT10;
                        below150K = DEFAULT1;
                        above150K = DEFAULT2;
                        break;

                    case 10:
                        below63K = E7;
                        below150K = DEFAULT100;
                        above150K = DEFAULTQ;
                        break;

                    case 11:
                        below63K = E7;
                        below150K = DEFAULT100;
                        above150K = DEFAULT10;
                        break;

                    case 12:
                        below63K = DEFAULT100;
                        below150K = 0.25M;
                        above150K = 0.50M;
                        break;

                    case 4:
                        below63K = DEFAULT1000;
                        below150K = DEFAULT100;
                        above150K = DEFAULTQ;
                        break;

                    // An unlisted code leaves all three values null, so the table is skipped and
                    // the MinPriceIncrement fallback is used.
                    default:
                        break;
                }

                if (below63K.HasValue && below150K.HasValue && above150K.HasValue)
                {
                    // All three values are scaled by DisplayFactor; a contract with a table code
                    // but no DisplayFactor throws here.
                    decimal displayFactor = (decimal)contract.DisplayFactor.Value;

                    // Multiplies a table value by the display factor. For example, case 1 with a
                    // display factor of 0.01 gives a threshold of 500 × 0.01 = 5, a lower tick of
                    // 0.05 and an upper tick of 0.1.
                    double Act(decimal? input)
                    {
                        return (double)(input * displayFactor).Value;
                    }

                    double lowerTickSize = Act(below150K);
                    double threshold = Act(below63K);
                    double upperTickSize = Act(above150K);

                    // Both rows are marked true at the threshold, and their ranges meet there;
                    // each row's tick cost is scaled from the contract's minimum increment value.
                    List<VariableTick> rows = new()
                    {
                        new VariableTick(double.NegativeInfinity, threshold, true, lowerTickSize, GetTickCost(contract, lowerTickSize), null),
                        new VariableTick(threshold, double.PositiveInfinity, true, upperTickSize, GetTickCost(contract, upperTickSize), null),
                    };

                    ticks = rows;
                }
            }

            // This fallback runs only when no table was built. It needs MinPriceIncrementValue to
            // be set whenever MinPriceIncrement is.
            if (contract.MinPriceIncrement.HasValue && !ticks.Any()) {
                ticks = new()
                {
                    new VariableTick(contract.MinPriceIncrement.Value, contract.MinPriceIncrementValue.Value, null)
                };
            }

            return ticks;
        }

        /// <summary>
        /// Cost per tick is the increment value per unit of price times the tick size. For example,
        /// an increment of 0.25 worth 12.5 with a tick size of 0.5 gives 12.5 / 0.25 × 0.5 = 25.
        /// The math uses decimal to limit rounding, and a zero MinPriceIncrement throws
        /// DivideByZeroException.
        /// </summary>
        private static double GetTickCost(낭.낭넃 contract, double tickSize) {
            return (double)((decimal)contract.MinPriceIncrementValue.Value / (decimal)contract.MinPriceIncrement.Value * (decimal)tickSize);
        }

        internal static string ToDisplayString(this BellaVio.API.ValratecOrderStatus status)
        {
            // Builds the enum name, then the value returned by GetEnumMember, with fixed strings
            // before and after that value.
            return $"{status}{a.v.낓()}{status.GetEnumMember()}{a.v.낻()}";
        }
    }
}
