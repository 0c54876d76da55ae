namespace TradingPlatform.BusinessLayer;

/// <summary>Helpers the order entry panels call (046).</summary>
public static class OrderEntryExtensions
{
    /// <summary>A time typed in the platform's selected time zone, in UTC.</summary>
    public static DateTime FromSelectedTimeZoneToUtc(this DateTime time) => Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(time);

    /// <summary>The first order type the predicate accepts (null where none does).</summary>
    public static OrderType Find(this IList<OrderType> orderTypes, Predicate<OrderType> match)
        => orderTypes?.FirstOrDefault(ot => match(ot));
}
