namespace TradingPlatform.BusinessLayer.Utils;

public static partial class IntervalExtensions
{
    /// <summary>The time a range spans (To - From); zero for an empty range.</summary>
    public static TimeSpan GetLength(this Interval<DateTime> interval) => interval.IsEmpty ? TimeSpan.Zero : interval.To - interval.From;
}
