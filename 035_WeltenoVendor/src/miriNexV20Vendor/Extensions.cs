/*
 * Translates values between the terminal's business-layer types and the miriNex protobuf types, in
 * both directions, through extension methods on the enums and messages. Period lookups go through
 * a fixed dictionary, while the other conversions use switch expressions; some turn every
 * unmatched value into one fixed result and others throw on it. CalculateOffsets rebuilds absolute
 * tick values from a list of relative ones, and the monetary helpers scale by 100 between long and
 * double. The position helpers test both that a protective level is present and that it is
 * non-zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using miriNex.ProtoFiles;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    /// <summary>
    /// Conversions between terminal enums and miriNex Open API protobuf enums, plus tick and money
    /// helpers.
    /// </summary>
    static class Extensions
    {
        /// <summary>
        /// Fourteen supported bar periods; a Period not listed here cannot be converted by ToProto.
        /// </summary>
        private static readonly Dictionary<Period, ProtoOATrendbarPeriod> PeriodMatchDictionary = new Dictionary<Period, ProtoOATrendbarPeriod>
        {
            { Period.MIN1, ProtoOATrendbarPeriod.M1 },
            { Period.MIN2, ProtoOATrendbarPeriod.M2 },
            { Period.MIN3, ProtoOATrendbarPeriod.M3 },
            { Period.MIN4, ProtoOATrendbarPeriod.M4 },
            { Period.MIN5, ProtoOATrendbarPeriod.M5 },
            { Period.MIN10, ProtoOATrendbarPeriod.M10 },
            { Period.MIN15, ProtoOATrendbarPeriod.M15 },
            { Period.MIN30, ProtoOATrendbarPeriod.M30 },
            { Period.HOUR1, ProtoOATrendbarPeriod.H1 },
            { Period.HOUR4, ProtoOATrendbarPeriod.H4 },
            { Period.HOUR12, ProtoOATrendbarPeriod.H12 },
            { Period.DAY1, ProtoOATrendbarPeriod.D1 },
            { Period.WEEK1, ProtoOATrendbarPeriod.W1 },
            { Period.MONTH1, ProtoOATrendbarPeriod.Mn1 }
        };

        public static ProtoOATrendbarPeriod ToProto(this Period period)
        {
            // A period missing from the dictionary throws instead of falling back to a default.
            if (PeriodMatchDictionary.ContainsKey(period))
                return PeriodMatchDictionary[period];

            throw new ArgumentOutOfRangeException("Unsupported period");
        }


        /// <summary>
        /// Only Buy maps to Buy; every other Side value becomes Sell.
        /// </summary>
        public static ProtoOATradeSide ToProto(this Side side) => side switch
        {
            Side.Buy => ProtoOATradeSide.Buy,
            _ => ProtoOATradeSide.Sell,
        };

        /// <summary>
        /// Covers four time-in-force values; any other value throws ArgumentException.
        /// </summary>
        public static ProtoOATimeInForce ToProto(this TimeInForce tif) => tif switch
        {
            TimeInForce.GTC => ProtoOATimeInForce.GoodTillCancel,
            TimeInForce.GTD => ProtoOATimeInForce.GoodTillDate,
            TimeInForce.IOC => ProtoOATimeInForce.ImmediateOrCancel,
            TimeInForce.FOK => ProtoOATimeInForce.FillOrKill,
            _ => throw new ArgumentException($"Unsupported time in force {tif}"),
        };

        /// <summary>
        /// Inverse of the time-in-force ToProto for the same four values, with the same throwing
        /// rule for anything else.
        /// </summary>
        public static TimeInForce ToTerminalTIF(this ProtoOATimeInForce tif) => tif switch
        {
            ProtoOATimeInForce.GoodTillCancel => TimeInForce.GTC,
            ProtoOATimeInForce.GoodTillDate => TimeInForce.GTD,
            ProtoOATimeInForce.ImmediateOrCancel => TimeInForce.IOC,
            ProtoOATimeInForce.FillOrKill => TimeInForce.FOK,
            _ => throw new ArgumentException($"Unsupported time in force {tif}"),
        };

        /// <summary>
        /// Only Buy maps to Buy; every other protobuf side becomes Sell.
        /// </summary>
        public static Side ToTerminalSide(this ProtoOATradeSide side) => side switch
        {
            ProtoOATradeSide.Buy => Side.Buy,
            _ => Side.Sell
        };

        /// <summary>
        /// Hedged accounts map to OneWay and Netted ones to Net; any other account type yields
        /// Undefined rather than throwing.
        /// </summary>
        public static NettingType ToTerminalNettingType(this ProtoOAAccountType type) => type switch
        {
            ProtoOAAccountType.Hedged => NettingType.OneWay,
            ProtoOAAccountType.Netted => NettingType.Net,
            _ => NettingType.Undefined,
        };

        /// <summary>
        /// Returns the terminal order type as a name string; MarketRange is reported as plain
        /// Market, so the range distinction is not kept in the result.
        /// </summary>
        public static string ToTerminalOrderType(this ProtoOAOrderType miriNexOrderType)
        {
            return miriNexOrderType switch
            {
                ProtoOAOrderType.Market or ProtoOAOrderType.MarketRange => "Market",
                ProtoOAOrderType.Limit => "Limit",
                ProtoOAOrderType.Stop => "Stop",
                ProtoOAOrderType.StopLimit => "StopLimit",
                _ => throw new ArgumentException($"Unknown order type - {miriNexOrderType}"),
            };
        }

        /// <summary>
        /// Accept and replace both mean the order is open, cancel and expiry both mean Cancelled,
        /// and both kinds of rejection mean Refused; any other execution type throws.
        /// </summary>
        public static OrderStatus ToTerminalOrderStatus(this ProtoOAExecutionType type)
        {
            switch (type)
            {
                case ProtoOAExecutionType.OrderAccepted:
                case ProtoOAExecutionType.OrderReplaced:
                    return OrderStatus.Opened;
                case ProtoOAExecutionType.OrderCancelled:
                case ProtoOAExecutionType.OrderExpired:
                    return OrderStatus.Cancelled;
                case ProtoOAExecutionType.OrderFilled:
                    return OrderStatus.Filled;
                case ProtoOAExecutionType.OrderRejected:
                case ProtoOAExecutionType.OrderCancelRejected:
                    return OrderStatus.Refused;
                default:
                    throw new ArgumentException($"Unsupported execution type - {type}");
            }
        }

        /// <summary>
        /// Each entry's Tick and Timestamp are added to the totals of the previously rebuilt tick,
        /// starting from a new miriNexTick. For example, timestamp entries 1000, 5 and 3 accumulate
        /// to 1000, 1005 and 1008 when the starting totals are zero. Null or empty input returns
        /// null, not an empty list, and the result is sorted ascending by timestamp only after
        /// accumulation.
        /// </summary>
        public static IList<miriNexTick> CalculateOffsets(this IList<ProtoOATickData> protoOATicks)
        {
            if (protoOATicks == null || protoOATicks.Count == 0)
                return null;

            miriNexTick prevTick = new();
            List<miriNexTick> result = new();

            for (int i = 0; i < protoOATicks.Count; i++)
            {
                var tick = new miriNexTick
                {
                    Tick = prevTick.Tick + protoOATicks[i].Tick,
                    Timestamp = prevTick.Timestamp + protoOATicks[i].Timestamp,
                };
                result.Add(tick);
                prevTick = tick;
            }

            return result.OrderBy(i => i.Timestamp).ToList();
        }

        /// <summary>
        /// Divides by 100, so 12345 becomes 123.45.
        /// </summary>
        public static double FromMonetary(this long value) => value / 100.0;

        /// <summary>
        /// Multiplies by 100 and casts; the cast truncates toward zero, so 1.239 becomes 123 and
        /// -1.239 becomes -123.
        /// </summary>
        public static long ToMonetary(this double value) => (long)(value * 100.0);

        /// <summary>
        /// A stop loss counts only if the stopLoss field is set and stopLoss is non-zero.
        /// </summary>
        public static bool HasStopLoss(this ProtoOAPosition position) => position.ShouldSerializestopLoss() && position.stopLoss != 0;

        /// <summary>
        /// Same rule as HasStopLoss, applied to takeProfit.
        /// </summary>
        public static bool HasTakeProfit(this ProtoOAPosition position) => position.ShouldSerializetakeProfit() && position.takeProfit != 0;
    }
}
