/*
 * Converts exchange-side enums, account type strings and raw values into the trading platform's
 * own types, plus a few small formatting and batching helpers. Every mapper is a pure switch over
 * its input. For a value outside its listed cases, a mapper either throws with a message that
 * starts with a Vendor.Config업체 constant and, in most mappers, ends with the value, or falls back
 * to a default, depending on the mapper. Derivative order price types encode both how the price is
 * set and the time-in-force. Separate methods split that into an order type id, a TimeInForce and
 * a placement price type.
 */
using System;
using System.Collections.Generic;
using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;

namespace 낰
{
    /// <summary>
    /// Extension methods only. The class holds no state, so every method depends on its arguments
    /// alone.
    /// </summary>
    internal static class Extensions
    {
        /// <summary>
        /// Formatting with the invariant culture keeps the decimal separator a dot whatever the
        /// machine's regional settings are, so the text stays the same on every machine.
        /// </summary>
        internal static string ToInvariantString(this double t) => t.ToString(System.Globalization.CultureInfo.InvariantCulture);
        internal static string ToInvariantString(this short t) => t.ToString(System.Globalization.CultureInfo.InvariantCulture);



        /// <summary>
        /// Only Buy and Sell are mapped. Any other value, including an undefined cast integer,
        /// throws ArgumentException.
        /// </summary>
        internal static Side ToSide(this HoubiGlobalSide t) => t switch
        {
            HoubiGlobalSide.Buy => Side.Buy,
            HoubiGlobalSide.Sell => Side.Sell,
            _ => throw new ArgumentException($"{Vendor.Config업체.낺}{t}"),
        };

        /// <summary>
        /// A null side means the trade's aggressor is unknown.
        /// </summary>
        internal static AggressorFlag ToAggressorFlag(this HoubiGlobalSide? t)
        {
            // Null returns NotSet instead of throwing, so trades without a side still convert.
            if (t == null)
                return AggressorFlag.NotSet;
            return t switch
            {
                HoubiGlobalSide.Buy => AggressorFlag.Buy,
                HoubiGlobalSide.Sell => AggressorFlag.Sell,
                _ => throw new ArgumentException($"{Vendor.Config업체.낺}{t}"),
            };
        }

        /// <summary>
        /// Accepts only Buy or Sell. Any other Side value throws instead of being passed through.
        /// </summary>
        internal static Side Invert(this Side t) => t switch
        {
            Side.Buy => Side.Sell,
            Side.Sell => Side.Buy,
            _ => throw new ArgumentException($"{Vendor.Config업체.낺}{t}"),
        };

        /// <summary>
        /// PartialCanceled and Cancelling both count as Cancelled, like Canceled.
        /// Unknown states throw NotSupportedException, unlike the other mappers, which
        /// throw ArgumentException.
        /// </summary>
        public static OrderStatus ToOrderStatus(this HuobiSpotOrderState t) => t switch
        {
            HuobiSpotOrderState.Submitted => OrderStatus.Opened,
            HuobiSpotOrderState.PartialFilled => OrderStatus.PartiallyFilled,
            HuobiSpotOrderState.Cancelling or HuobiSpotOrderState.Canceled => OrderStatus.Cancelled,
            HuobiSpotOrderState.Filled => OrderStatus.Filled,
            HuobiSpotOrderState.PartialCanceled => OrderStatus.Cancelled,
            _ => throw new NotSupportedException(Vendor.Config업체.낚),
        };

        /// <summary>
        /// Only IOC is recognised. Every other value, including any unlisted or undefined one,
        /// returns GTC, so this method never throws.
        /// </summary>
        public static TimeInForce ToTimeInForce(this HuobiSpotOrderTif t)
        {
            if (t == HuobiSpotOrderTif.IOC)
                return TimeInForce.IOC;
            return TimeInForce.GTC;
        }

        /// <summary>
        /// Both ReadyToSubmit states and HaveSubmitted count as Opened. Cancelling and
        /// CancelledWithPartiallyMatched count as Cancelled, so a partial fill followed by a cancel
        /// is not reported as PartiallyFilled.
        /// </summary>
        internal static OrderStatus ToOrderStatus(this HoubiGlobalDirevativeOrderStatus t) => t switch
        {
            HoubiGlobalDirevativeOrderStatus.ReadyToSubmit or
            HoubiGlobalDirevativeOrderStatus.ReadyToSubmit2 or
            HoubiGlobalDirevativeOrderStatus.HaveSubmitted => OrderStatus.Opened,
            HoubiGlobalDirevativeOrderStatus.PartiallyMatched => OrderStatus.PartiallyFilled,
            HoubiGlobalDirevativeOrderStatus.FullyMatched => OrderStatus.Filled,
            HoubiGlobalDirevativeOrderStatus.CancelledWithPartiallyMatched or
            HoubiGlobalDirevativeOrderStatus.Cancelled or
            HoubiGlobalDirevativeOrderStatus.Cancelling => OrderStatus.Cancelled,
            _ => throw new ArgumentException($"{Vendor.Config업체.냸}{t}"),
        };

        /// <summary>
        /// Limit and PostOnly always give the 낸 id. Opponent and Opponent_IOC always give 낦. Every
        /// other listed type lets useLimit choose between 낸 and 낦. For example, Optimal5_IOC gives
        /// 낸 with useLimit true and 낦 by default. Opponent_FOK sits in the useLimit group, unlike
        /// Opponent_IOC.
        /// </summary>
        internal static string ToOrderTypeId(this HoubiGlobalDirevativeOrderPriceType t, bool useLimit = false) => t switch
        {
            HoubiGlobalDirevativeOrderPriceType.Limit or HoubiGlobalDirevativeOrderPriceType.PostOnly => Vendor.Config업체.낸,
            HoubiGlobalDirevativeOrderPriceType.Opponent or
            HoubiGlobalDirevativeOrderPriceType.Opponent_IOC => Vendor.Config업체.낦,
            HoubiGlobalDirevativeOrderPriceType.Lightning or
            HoubiGlobalDirevativeOrderPriceType.Optimal5 or
            HoubiGlobalDirevativeOrderPriceType.Optimal10 or
            HoubiGlobalDirevativeOrderPriceType.Optimal20 or

            HoubiGlobalDirevativeOrderPriceType.FOK or
            HoubiGlobalDirevativeOrderPriceType.IOC or
            HoubiGlobalDirevativeOrderPriceType.Opponent_FOK or
            HoubiGlobalDirevativeOrderPriceType.Lightning_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal5_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal10_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal20_IOC or
            HoubiGlobalDirevativeOrderPriceType.Lightning_FOK or
            HoubiGlobalDirevativeOrderPriceType.Optimal5_FOK or
            HoubiGlobalDirevativeOrderPriceType.Optimal10_FOK or
            HoubiGlobalDirevativeOrderPriceType.Optimal20_FOK => useLimit ? Vendor.Config업체.낸 : Vendor.Config업체.낦,
            _ => throw new ArgumentException($"{Vendor.Config업체.낽}{t}"),
        };

        /// <summary>
        /// Time-in-force comes from the suffix alone: no suffix gives GTC, _FOK gives FOK and _IOC
        /// gives IOC. For example, Optimal10_FOK gives FOK. Plain FOK and IOC map to their own
        /// kinds, and PostOnly counts as GTC.
        /// </summary>
        internal static TimeInForce ToTimeInForce(this HoubiGlobalDirevativeOrderPriceType t) => t switch
        {
            HoubiGlobalDirevativeOrderPriceType.Limit or
            HoubiGlobalDirevativeOrderPriceType.Opponent or
            HoubiGlobalDirevativeOrderPriceType.PostOnly or
            HoubiGlobalDirevativeOrderPriceType.Lightning or
            HoubiGlobalDirevativeOrderPriceType.Optimal5 or
            HoubiGlobalDirevativeOrderPriceType.Optimal10 or
            HoubiGlobalDirevativeOrderPriceType.Optimal20 => TimeInForce.GTC,
            HoubiGlobalDirevativeOrderPriceType.FOK or
            HoubiGlobalDirevativeOrderPriceType.Opponent_FOK or

            HoubiGlobalDirevativeOrderPriceType.Lightning_FOK or
            HoubiGlobalDirevativeOrderPriceType.Optimal5_FOK or
            HoubiGlobalDirevativeOrderPriceType.Optimal10_FOK or
            HoubiGlobalDirevativeOrderPriceType.Optimal20_FOK => TimeInForce.FOK,
            HoubiGlobalDirevativeOrderPriceType.IOC or
            HoubiGlobalDirevativeOrderPriceType.Opponent_IOC or
            HoubiGlobalDirevativeOrderPriceType.Lightning_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal5_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal10_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal20_IOC => TimeInForce.IOC,
            _ => throw new ArgumentException($"{Vendor.Config업체.냵}{t}"),
        };

        /// <summary>
        /// Order and Success both map to Opened, Cancel maps to Cancelled and Fail maps to Refused.
        /// This mapper uses the same message constant 냚 as the trigger order status mapper below.
        /// </summary>
        internal static OrderStatus ToOrderStatus(this HoubiGlobalDirevativeTriggerEventType t) => t switch
        {
            HoubiGlobalDirevativeTriggerEventType.Order => OrderStatus.Opened,
            HoubiGlobalDirevativeTriggerEventType.Success => OrderStatus.Opened,
            HoubiGlobalDirevativeTriggerEventType.Cancel => OrderStatus.Cancelled,
            HoubiGlobalDirevativeTriggerEventType.Fail => OrderStatus.Refused,
            _ => throw new ArgumentException($"{Vendor.Config업체.냚}{t}"),
        };

        /// <summary>
        /// PartiallyMatched and OrderFullyMatched map to Opened here, not to PartiallyFilled or
        /// Filled as in the plain derivative status mapper. WrongOrder and Failed both map to
        /// Refused.
        /// </summary>
        internal static OrderStatus ToOrderStatus(this HoubiGlobalDirevativeTriggerOrderStatus t) => t switch
        {
            HoubiGlobalDirevativeTriggerOrderStatus.ReadyToSubmit or
            HoubiGlobalDirevativeTriggerOrderStatus.Submitted or
            HoubiGlobalDirevativeTriggerOrderStatus.Acceepted or
            HoubiGlobalDirevativeTriggerOrderStatus.PartiallyMatched or
            HoubiGlobalDirevativeTriggerOrderStatus.OrderFullyMatched => OrderStatus.Opened,
            HoubiGlobalDirevativeTriggerOrderStatus.CancelledWithPartiallyMatched or
            HoubiGlobalDirevativeTriggerOrderStatus.CanceledOrders or
            HoubiGlobalDirevativeTriggerOrderStatus.CancelingOrder => OrderStatus.Cancelled,
            HoubiGlobalDirevativeTriggerOrderStatus.WrongOrder or
            HoubiGlobalDirevativeTriggerOrderStatus.Failed => OrderStatus.Refused,
            _ => throw new ArgumentException($"{Vendor.Config업체.냚}{t}"),
        };

        /// <summary>
        /// Market, grid market and IOC types give 낦. Limit, grid limit, maker and limit FOK types
        /// give 낸. Stop-limit types, with or without FOK, give 냇. For example, SellLimitMaker gives
        /// 낸.
        /// </summary>
        internal static string ToOrderTypeId(this HuobiSpotOrderType t) => t switch
        {
            HuobiSpotOrderType.BuyMarket or
            HuobiSpotOrderType.BuyMarketGrid or
            HuobiSpotOrderType.SellMarket or
            HuobiSpotOrderType.SellMarketGrid or
            HuobiSpotOrderType.Buy_IOC or
            HuobiSpotOrderType.Sell_IOC => Vendor.Config업체.낦,
            HuobiSpotOrderType.BuyLimit or
            HuobiSpotOrderType.BuyLimitGrid or
            HuobiSpotOrderType.SellLimit or
            HuobiSpotOrderType.SellLimitGrid or
            HuobiSpotOrderType.BuyLimitMaker or
            HuobiSpotOrderType.SellLimitMaker or
            HuobiSpotOrderType.BuyLimit_FOK or
            HuobiSpotOrderType.SellLimit_FOK => Vendor.Config업체.낸,
            HuobiSpotOrderType.BuyStopLimit or
            HuobiSpotOrderType.SellStopLimit or
            HuobiSpotOrderType.BuyStopLimit_FOK or
            HuobiSpotOrderType.SellStopLimit_FOK => Vendor.Config업체.냇,
            _ => throw new ArgumentException($"{Vendor.Config업체.넁}{t}"),
        };

        /// <summary>
        /// Same suffix rule as the derivative mapper: _FOK gives FOK, _IOC gives IOC, and every
        /// other listed type, including maker and stop-limit types, gives GTC. For example,
        /// BuyStopLimit_FOK gives FOK.
        /// </summary>
        internal static TimeInForce ToTimeInForce(this HuobiSpotOrderType t) => t switch
        {
            HuobiSpotOrderType.BuyMarket or
            HuobiSpotOrderType.BuyMarketGrid or
            HuobiSpotOrderType.SellMarket or
            HuobiSpotOrderType.SellMarketGrid or
            HuobiSpotOrderType.BuyLimit or
            HuobiSpotOrderType.BuyLimitGrid or
            HuobiSpotOrderType.SellLimit or
            HuobiSpotOrderType.SellLimitGrid or
            HuobiSpotOrderType.BuyLimitMaker or
            HuobiSpotOrderType.SellLimitMaker or
            HuobiSpotOrderType.BuyStopLimit or
            HuobiSpotOrderType.SellStopLimit => TimeInForce.GTC,
            HuobiSpotOrderType.BuyLimit_FOK or
            HuobiSpotOrderType.SellLimit_FOK or
            HuobiSpotOrderType.BuyStopLimit_FOK or
            HuobiSpotOrderType.SellStopLimit_FOK => TimeInForce.FOK,
            HuobiSpotOrderType.Buy_IOC or
            HuobiSpotOrderType.Sell_IOC => TimeInForce.IOC,
            _ => throw new ArgumentException($"{Vendor.Config업체.넁}{t}"),
        };

        /// <summary>
        /// The side comes from the Buy or Sell prefix of the type name. Market, limit, maker, stop
        /// and grid variants all map this way, and unlisted values throw with the 넁 message
        /// constant.
        /// </summary>
        internal static Side ToSide(this HuobiSpotOrderType t) => t switch
        {
            HuobiSpotOrderType.SellMarket or
            HuobiSpotOrderType.SellMarketGrid or
            HuobiSpotOrderType.SellLimit or
            HuobiSpotOrderType.SellLimitGrid or
            HuobiSpotOrderType.Sell_IOC or
            HuobiSpotOrderType.SellLimitMaker or
            HuobiSpotOrderType.SellStopLimit or
            HuobiSpotOrderType.SellLimit_FOK or
            HuobiSpotOrderType.SellStopLimit_FOK => Side.Sell,
            HuobiSpotOrderType.BuyMarket or
            HuobiSpotOrderType.BuyMarketGrid or
            HuobiSpotOrderType.BuyLimit or
            HuobiSpotOrderType.BuyLimitGrid or
            HuobiSpotOrderType.Buy_IOC or
            HuobiSpotOrderType.BuyLimitMaker or
            HuobiSpotOrderType.BuyStopLimit or
            HuobiSpotOrderType.BuyLimit_FOK or
            HuobiSpotOrderType.BuyStopLimit_FOK => Side.Buy,
            _ => throw new ArgumentException($"{Vendor.Config업체.넁}{t}"),
        };

        /// <summary>
        /// Drops the time-in-force suffix and keeps only the pricing method. For example,
        /// Optimal20_FOK gives Optimal20, and every Lightning variant gives Optimal30. The final
        /// arm catches Limit and every unlisted type, including Opponent, PostOnly, FOK and IOC, so
        /// this method never throws and returns OrderPrice for all of them.
        /// </summary>
        internal static HoubiGlobalDirevativePlaceOrderPriceType ToPlaceOrderPriceType(this HoubiGlobalDirevativeOrderPriceType t) => t switch
        {
            HoubiGlobalDirevativeOrderPriceType.Optimal5 or
            HoubiGlobalDirevativeOrderPriceType.Optimal5_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal5_FOK => HoubiGlobalDirevativePlaceOrderPriceType.Optimal5,
            HoubiGlobalDirevativeOrderPriceType.Optimal10 or
            HoubiGlobalDirevativeOrderPriceType.Optimal10_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal10_FOK => HoubiGlobalDirevativePlaceOrderPriceType.Optimal10,
            HoubiGlobalDirevativeOrderPriceType.Optimal20 or
            HoubiGlobalDirevativeOrderPriceType.Optimal20_IOC or
            HoubiGlobalDirevativeOrderPriceType.Optimal20_FOK => HoubiGlobalDirevativePlaceOrderPriceType.Optimal20,
            HoubiGlobalDirevativeOrderPriceType.Lightning or
            HoubiGlobalDirevativeOrderPriceType.Lightning_IOC or
            HoubiGlobalDirevativeOrderPriceType.Lightning_FOK => HoubiGlobalDirevativePlaceOrderPriceType.Optimal30,
            HoubiGlobalDirevativeOrderPriceType.Limit or _ => HoubiGlobalDirevativePlaceOrderPriceType.OrderPrice,
        };

        /// <summary>
        /// Switches on the account's Type string, so each arm compares it with a constant string. A
        /// string that matches none of the constants, including a null Type, falls to Unknown
        /// instead of throwing.
        /// </summary>
        internal static HoubiGlobalSpotAccountType ToAccountType(this HuobiSpotAccount t) => t.Type switch
        {
            Vendor.Config업체.넏 => HoubiGlobalSpotAccountType.Spot,
            Vendor.Config업체.냧 => HoubiGlobalSpotAccountType.Margin,
            Vendor.Config업체.냟 => HoubiGlobalSpotAccountType.Otc,
            Vendor.Config업체.낵 => HoubiGlobalSpotAccountType.OtcOptions,
            Vendor.Config업체.낡 => HoubiGlobalSpotAccountType.CryptoLoans,
            Vendor.Config업체.낲 => HoubiGlobalSpotAccountType.GridTrading,
            Vendor.Config업체.넑 => HoubiGlobalSpotAccountType.Etf,
            Vendor.Config업체.낶 => HoubiGlobalSpotAccountType.Point,
            Vendor.Config업체.낾 => HoubiGlobalSpotAccountType.Investment,
            Vendor.Config업체.냪 => HoubiGlobalSpotAccountType.Borrow,
            Vendor.Config업체.낕 => HoubiGlobalSpotAccountType.SuperMargin,
            Vendor.Config업체.낢 => HoubiGlobalSpotAccountType.DepositEarning,
            Vendor.Config업체.났 => HoubiGlobalSpotAccountType.Minepool,
            _ => HoubiGlobalSpotAccountType.Unknown,
        };



        /// <summary>
        /// Reads the value as Unix time in milliseconds and returns a DateTime with Kind set to
        /// Utc. For example, 1500 becomes one and a half seconds after the Unix epoch. A null input
        /// returns null, and a value outside the range DateTimeOffset supports throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        internal static DateTime? ToDateTime(this long? t) => t == null ? null : DateTimeOffset.FromUnixTimeMilliseconds((long)t).UtcDateTime;




        /// <summary>
        /// This is a lazy iterator. No batch is built until enumeration, and each batch is a new
        /// list made by GetRange, so changing a batch does not change the source. With the default
        /// size of 30, a list of 65 items gives batches of 30, 30 and 5. An empty list gives no
        /// batches at all.
        /// </summary>
        public static IEnumerable<List<T>> ToBatches<T>(this List<T> t, int size = 30)
        {
            // The size must be positive. With 0, i never advances and empty lists are yielded
            // without end, and a negative size makes GetRange throw. Count is read again on each
            // step, so changing the list during enumeration affects the remaining batches.
            for (int i = 0; i < t.Count; i += size)
                yield return t.GetRange(i, Math.Min(size, t.Count - i));
        }
    }
}
