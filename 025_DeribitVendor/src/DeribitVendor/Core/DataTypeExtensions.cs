/*
 * Converts values between the trading platform's types and the exchange's types, in both
 * directions. Side and time-in-force conversions share two dictionaries: the outbound direction
 * reads them by key and the inbound direction searches their values, so each pair works as a
 * one-to-one map. Order status, order type and option kind use switches instead. Every conversion
 * except ToAggressorFlag throws ArgumentException with a resource message on an unmapped input.
 * The class also holds number formatting, the period abbreviation, checks for which query methods
 * edit or cancel orders, and a weekday-skipping date helper.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using DeribitVendor.Core.Enums;
using DeribitVendor.Interfaces;
using DeribitVendor.Models;
using DeribitVendor.Properties;
using TradingPlatform.BusinessLayer;
using OrderType = TradingPlatform.BusinessLayer.OrderType;
using TimeInForce = TradingPlatform.BusinessLayer.TimeInForce;
using static System.Math;

namespace DeribitVendor.Core
{
    internal static class DataTypeExtensions
    {
        /// <summary>
        /// Keyed by the platform value. ToMarketTimeInForce scans the values, so each exchange
        /// value must appear at most once, or only one of its keys could ever be returned.
        /// </summary>
        private static readonly
            Dictionary<TimeInForce, DeribitTimeInForce>
            DeribitToMarketTimeInForce =
                new Dictionary<TimeInForce, DeribitTimeInForce>
                {
                    {TimeInForce.GTC, DeribitTimeInForce.GoodTillCancel},
                    {TimeInForce.IOC, DeribitTimeInForce.ImmediateOrCancel},
                    {TimeInForce.FOK, DeribitTimeInForce.FillOrKill}
                };

        /// <summary>
        /// Used the same two ways as the time-in-force map: by key for outbound conversion, by
        /// value for inbound.
        /// </summary>
        private static readonly Dictionary<Side, MarketSide> DeribitSidesToMarketSides = new Dictionary<Side, MarketSide>
        {
            {Side.Buy, MarketSide.buy},
            {Side.Sell, MarketSide.sell}
        };

        /// <summary>
        /// Buy and sell are listed along with the edit calls, so a query that places an order also
        /// reports CanBeModified as true.
        /// </summary>
        private static readonly HashSet<string>
            ModifyMessageMethods = new HashSet<string> {Resources.V_2_PRIVATE_EDIT, Resources.V_2_PRIVATE_EDIT_BY_LABEL, Resources.V_2_PRIVATE_BUY, Resources.V_2_PRIVATE_SELL};

        private static readonly HashSet<string> CancelMessageMethods = new HashSet<string>
            {
                Resources.V_2_PRIVATE_CANCEL,
                Resources.V_2_PRIVATE_CANCEL_ALL, 
                Resources.V_2_PRIVATE_CANCEL_ALL_BY_CURRENCY,
                Resources.V_2_PRIVATE_CANCEL_ALL_BY_KIND_OR_TYPE,
                Resources.V_2_PRIVATE_CANCEL_ALL_BY_INSTRUMENT,
                Resources.V_2_PRIVATE_CANCEL_BY_LABEL
            };

        public static string ToAbbreviation(this Period period)
        {
            // Day periods use the resource abbreviation. Any other period gives its length in
            // whole minutes, and the int cast drops any fraction. For example, a period whose
            // Ticks span one hour gives 60.
            return period.BasePeriod == BasePeriod.Day
                ? Resources.ONE_DAY_ABBREVIATION
                : ((int)(period.Ticks / TimeSpan.TicksPerMinute)).ToString();
        }

        public static string ToString(this decimal value, int digitsAfterFloatingPoint, string suffix = "") {
            string v;
            // Math.Round on a decimal rounds half to even by default, so 2.345 with 2 digits gives
            // 2.34 and 2.355 gives 2.36.
            decimal d = ToNiceDigit(value, digitsAfterFloatingPoint);
            // No culture is passed, so the current culture chooses the decimal separator. Abs
            // keeps the precision in the format string non-negative.
            v = d.ToString($"{Resources.NUMBER_FORMAT_PREFIX}{Abs(digitsAfterFloatingPoint)}") + Resources.ONE_EMPTY_CHAR_STRING + suffix;
            return v;
        }

        public static decimal ToNiceDigit(this decimal value, int digits)
        {
            return Round(value, digits);
        }

        public static string ToString(this decimal value)
        {
            return value.ToString(Resources.STRING_NUMBER_FORMAT,
                CultureInfo.InvariantCulture);
        }

        public static Side ToMarketSide(this MarketSide side)
        {
            KeyValuePair<Side, MarketSide>
                resultPair;
            // The ContainsValue check makes an unmapped side throw ArgumentException rather than
            // the InvalidOperationException that First would raise on no match.
            if (DeribitSidesToMarketSides.ContainsValue(side))
            {
                resultPair = DeribitSidesToMarketSides.First(pair => pair.Value.Equals(side));

                return resultPair.Key;
            }

            throw new ArgumentException(Resources.INVALID_ORDER_SIDE_VALUE_EXCEPTION_MESSAGE +
                                        side);
        }

        public static OrderStatus ToMarketOrderStatus(this DeribitOrder order)
        {
            switch (order.OrderState)
            {
                case DeribitOrderState.Open:
                // A stop or take order that has not triggered yet is resting, as an open one is.
                case DeribitOrderState.Untriggered:
                    return OrderStatus.Opened;
                case DeribitOrderState.PartiallyFilled:
                    _ = order.Replaced;
                    return OrderStatus.PartiallyFilled;
                case DeribitOrderState.Filled:
                    return OrderStatus.Filled;
                case DeribitOrderState.Rejected:
                    return OrderStatus.Refused;
                case DeribitOrderState.Cancelled:
                // A cancel that is still in progress is reported as already cancelled.
                case DeribitOrderState.Cancelling:
                    return OrderStatus.Cancelled;
                // Any state not listed above throws, so a new exchange state makes the conversion
                // fail until it gets a case here.
                default:
                    throw new ArgumentException(
                        Resources.INVALID_ORDER_STATUS_EXCEPTION_MESSAGE +
                        order.OrderState);
            }
        }

        public static TimeInForce ToMarketTimeInForce(this DeribitTimeInForce tif)
        {
            KeyValuePair<TimeInForce, DeribitTimeInForce>
                resultPair;
            if (DeribitToMarketTimeInForce.ContainsValue(tif))
            {
                resultPair = DeribitToMarketTimeInForce.First(pair => pair.Value.Equals(tif));

                return resultPair.Key;
            }

            throw new ArgumentException(Resources.INVALID_TIME_IN_FORCE_VALUE_EXCEPTION_MESSAGE +
                                        tif);
        }

        public static string ToMarketOrderTypeId(this DeribitOrderType type)
        {
            switch (type)
            {
                case DeribitOrderType.Limit:
                    return Resources.LIMIT_TYPE;
                // Several exchange types fold into one platform type, so the round trip loses
                // information. For example, TakeLimit gives STOP_LIMIT_TYPE, which
                // ToDeribitOrderType turns back into StopLimit.
                case DeribitOrderType.StopLimit:
                case DeribitOrderType.TakeLimit:
                    return Resources.STOP_LIMIT_TYPE;
                case DeribitOrderType.StopMarket:
                case DeribitOrderType.TakeMarket:
                    return Resources.STOP_MARKET_TYPE;
                // A market-if-touched order is shown as a plain market order.
                case DeribitOrderType.MarketIfTouched:
                case DeribitOrderType.Market:
                    return Resources.MARKET_TYPE;
                default:
                    throw new ArgumentException(Resources.UNSUPPORTED_ORDER_TYPE +
                                                type);
            }
        }

        public static OptionType ToMarketOptionType(this OptionKind kind)
        {
            OptionType v;
            switch (kind)
            {
                case OptionKind.put:
                    v = OptionType.Put;
                    break;
                    case OptionKind.call:
                    v = OptionType.Call;
                    break;
                default:
                    throw new ArgumentException(Resources.INVALID_OPTION_TYPE_EXCEPTION_MESSAGE +
                                                kind);
            }
            return v;
        }

        public static AggressorFlag ToAggressorFlag(this MarketSide side)
        {
            AggressorFlag v;
            switch (side)
            {
                case MarketSide.sell:
                    v = AggressorFlag.Sell;
                    break;
                case MarketSide.buy:
                    v = AggressorFlag.Buy;
                    break;
                // An unlisted side yields None rather than throwing, unlike ToMarketSide.
                default:
                    v = AggressorFlag.None;
                    break;
            }
            return v;
        }

        public static DeribitOrderType ToDeribitOrderType(this OrderType type)
        {
            // The Id is compared exactly against the four resource type names, and any other Id
            // throws. Take and market-if-touched types therefore have no outbound form.
            string s = type.Id;
            if (s == Resources.LIMIT_TYPE)
                return DeribitOrderType.Limit;
            if (s == Resources.STOP_LIMIT_TYPE)
                return DeribitOrderType.StopLimit;
            if (s == Resources.STOP_MARKET_TYPE)
                return DeribitOrderType.StopMarket;
            if (s == Resources.MARKET_TYPE)
                return DeribitOrderType.Market;

            throw new ArgumentException(Resources.UNSUPPORTED_ORDER_TYPE + type.Id);
        }

        public static DeribitTimeInForce ToDeribitTimeInForce(this TimeInForce tif)
        {
            // Only the three mapped values convert; any other TimeInForce throws.
            if (DeribitToMarketTimeInForce.ContainsKey(tif))
            {
                return DeribitToMarketTimeInForce[tif];
            }

            throw new ArgumentException(Resources.INVALID_TIME_IN_FORCE_VALUE_EXCEPTION_MESSAGE +
                                        tif);
        }

        public static MarketSide ToDeribitSide(this Side side)
        {
            if (DeribitSidesToMarketSides.ContainsKey(side))
            {
                return DeribitSidesToMarketSides[side];
            }

            throw new ArgumentException(Resources.INVALID_ORDER_SIDE_VALUE_EXCEPTION_MESSAGE +
                                        side);
        }

        /// <summary>
        /// Uses an exact, case-sensitive match of the query's Method against the set, through the
        /// default string comparer.
        /// </summary>
        public static bool CanBeModified(this DeribitQuery query)
        {
            return ModifyMessageMethods.Contains(query.Method);
        }

        public static bool CanBeCanceled(this DeribitQuery query)
        {
            return CancelMessageMethods.Contains(query.Method);
        }
        
        public static DateTime SkipDaysBackward(this DateTime dt, params DayOfWeek[] weekDays)
        {
            // With no days given, this returns the input date unchanged.
            if (weekDays.Length == 0)
                return dt;
            // Walks back one day at a time while the date falls on a listed weekday, keeping the
            // time of day. For example, a Sunday with Saturday and Sunday listed gives the Friday
            // before it.
            var current = dt;
            while (weekDays.Contains(current.DayOfWeek))
                current = current.AddDays(-1);
            return current;
        }
    }
}
