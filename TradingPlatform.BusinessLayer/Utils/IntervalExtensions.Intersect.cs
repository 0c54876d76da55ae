namespace TradingPlatform.BusinessLayer.Utils;

public static partial class IntervalExtensions
{
    /// <summary>The common part of two closed ranges; empty when they do not overlap (or either is empty).</summary>
    public static Interval<T> Intersect<T>(this Interval<T> interval, Interval<T> other)
        where T : IComparable<T>
    {
        if (interval.IsEmpty || other.IsEmpty)
            return Interval<T>.Empty;

        var from = interval.From.CompareTo(other.From) >= 0 ? interval.From : other.From;
        var to = interval.To.CompareTo(other.To) <= 0 ? interval.To : other.To;
        return from.CompareTo(to) > 0 ? Interval<T>.Empty : new Interval<T>(from, to);
    }
}
