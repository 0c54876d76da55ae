// Conversions between the exchange's values and the core's, written from the calls of DeribitMarketDataVendor and
// DeribitTradingVendor.
using System.Globalization;
using TradingPlatform.BusinessLayer;
using 냎;

namespace DeribitVendor
{
    internal static class DeribitConverter
    {
        public static AggressorFlag ToAggressorFlag(DeribitDirection direction) =>
            direction == DeribitDirection.Buy ? AggressorFlag.Buy : AggressorFlag.Sell;

        /// <summary>Chart resolution: minutes for minute and hour periods, "1D" for a day.</summary>
        public static string ToResolution(Period period) => period.BasePeriod switch
        {
            BasePeriod.Minute => period.PeriodMultiplier.ToString(CultureInfo.InvariantCulture),
            BasePeriod.Hour => (period.PeriodMultiplier * 60).ToString(CultureInfo.InvariantCulture),
            _ => "1D"
        };

        public static OptionType ToOptionType(DeribitOptionType type) => type == DeribitOptionType.Put ? OptionType.Put : OptionType.Call;

        /// <summary>The date itself, or the last earlier day that is none of the given week days.</summary>
        public static DateTime SkipDays(DateTime date, DayOfWeek[] days)
        {
            while (days.Contains(date.DayOfWeek))
                date = date.AddDays(-1);
            return date;
        }

        /// <summary>A commission rate (0.0005) as a percentage text (0.05%).</summary>
        public static string FormatCommission(decimal commission) =>
            (commission * 100m).ToString("0.####", CultureInfo.InvariantCulture) + "%";
        public static Side Convert(DeribitDirection direction) => direction == DeribitDirection.Sell ? Side.Sell : Side.Buy;

        public static DeribitSide Convert(Side side) => side == Side.Sell ? DeribitSide.Sell : DeribitSide.Buy;

        public static TimeInForce Convert(DeribitTimeInForce tif) => tif switch
        {
            DeribitTimeInForce.ImmediateOrCancel => TimeInForce.IOC,
            DeribitTimeInForce.FillOrKill => TimeInForce.FOK,
            _ => TimeInForce.GTC
        };

        /// <summary>IOC and FOK as such; every other time in force is good till cancelled, the exchange's default.</summary>
        public static DeribitTimeInForce Convert(TimeInForce tif) => tif switch
        {
            TimeInForce.IOC => DeribitTimeInForce.ImmediateOrCancel,
            TimeInForce.FOK => DeribitTimeInForce.FillOrKill,
            _ => DeribitTimeInForce.GoodTillCancelled
        };

        /// <summary>The exchange's order type of a core order type, by how it works (a stop is a stop-market order).</summary>
        public static DeribitOrderType Convert(OrderType orderType) => orderType?.Behavior switch
        {
            OrderTypeBehavior.Market => DeribitOrderType.Market,
            OrderTypeBehavior.Limit => DeribitOrderType.Limit,
            OrderTypeBehavior.Stop => DeribitOrderType.StopMarket,
            OrderTypeBehavior.StopLimit => DeribitOrderType.StopLimit,
            _ => throw new ArgumentException("Order type not served: " + orderType?.Id, nameof(orderType))
        };

        /// <summary>The id of the part's order type of that kind (see DeribitInternalVendor.GetAllowedOrderTypes).</summary>
        public static string Convert(DeribitOrderType orderType) => orderType switch
        {
            DeribitOrderType.Market => OrderType.Market,
            DeribitOrderType.StopLimit => OrderType.StopLimit,
            DeribitOrderType.StopMarket => StringTable.StopMarketId(),
            _ => OrderType.Limit
        };

        public static OrderStatus Convert(DeribitOrder order) => order.OrderState switch
        {
            DeribitOrderState.Open => order.FilledAmount != decimal.Zero ? OrderStatus.PartiallyFilled : OrderStatus.Opened,
            DeribitOrderState.Filled => OrderStatus.Filled,
            DeribitOrderState.Cancelled => OrderStatus.Cancelled,
            DeribitOrderState.Rejected => OrderStatus.Refused,
            _ => OrderStatus.Opened
        };

        /// <summary>An account figure rounded to the currency's fee precision (the currency names its unit).</summary>
        public static double FormatValue(decimal value, int precision, string currency) =>
            (double)Math.Round(value, Math.Clamp(precision, 0, 28));
    }
}
