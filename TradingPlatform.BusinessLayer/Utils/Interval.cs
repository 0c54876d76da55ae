namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>A closed range of values [From, To]; the default (or a reversed) range is empty.</summary>
public readonly partial struct Interval<T> : IEquatable<Interval<T>>
    where T : IComparable<T>
{
    public T From { get; }
    public T To { get; }

    public Interval(T from, T to)
    {
        this.From = from;
        this.To = to;
    }

    public static Interval<T> Empty => default;
    public static Interval<T> Default => default;

    public bool IsEmpty => (EqualityComparer<T>.Default.Equals(this.From, default) && EqualityComparer<T>.Default.Equals(this.To, default))
        || this.From.CompareTo(this.To) > 0;

    public bool Contains(T value) => !this.IsEmpty && this.From.CompareTo(value) <= 0 && value.CompareTo(this.To) <= 0;

    public bool Equals(Interval<T> other) => EqualityComparer<T>.Default.Equals(this.From, other.From) && EqualityComparer<T>.Default.Equals(this.To, other.To);
    public override bool Equals(object obj) => obj is Interval<T> other && this.Equals(other);
    public override int GetHashCode() => HashCode.Combine(this.From, this.To);
    public static bool operator ==(Interval<T> left, Interval<T> right) => left.Equals(right);
    public static bool operator !=(Interval<T> left, Interval<T> right) => !left.Equals(right);

    public override string ToString() => this.IsEmpty ? "[]" : $"[{this.From} - {this.To}]";
}

public static partial class IntervalExtensions
{
    /// <summary>
    /// Splits a time range into consecutive pieces of at most step, oldest first. The pieces are cut from the start
    /// (the last one may be shorter) or, with fromEnd, from the end (the first one may be shorter).
    /// </summary>
    public static IEnumerable<Interval<DateTime>> Split(this Interval<DateTime> interval, TimeSpan step, bool fromEnd = false)
    {
        if (interval.IsEmpty)
            yield break;

        if (step <= TimeSpan.Zero || interval.To - interval.From <= step)
        {
            yield return interval;
            yield break;
        }

        if (!fromEnd)
        {
            for (var from = interval.From; from < interval.To; from += step)
                yield return new Interval<DateTime>(from, from + step < interval.To ? from + step : interval.To);
            yield break;
        }

        var pieces = new List<Interval<DateTime>>();
        for (var to = interval.To; to > interval.From; to -= step)
            pieces.Add(new Interval<DateTime>(to - step > interval.From ? to - step : interval.From, to));
        pieces.Reverse();
        foreach (var piece in pieces)
            yield return piece;
    }
}
