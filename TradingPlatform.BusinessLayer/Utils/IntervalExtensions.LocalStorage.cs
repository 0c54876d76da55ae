namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>Interval-set arithmetic used by the local storages' bookkeeping of stored ranges.</summary>
public static partial class IntervalExtensions
{
    /// <summary>
    /// Merges a set of ranges into the fewest ranges that cover the same values: ranges that overlap or touch become
    /// one. Empty ranges are dropped; the result is ordered by start.
    /// </summary>
    public static IEnumerable<Interval<T>> Optimize<T>(this IEnumerable<Interval<T>> intervals)
        where T : IComparable<T>
    {
        var ordered = intervals.Where(i => !i.IsEmpty).OrderBy(i => i.From).ToList();
        if (ordered.Count == 0)
            return Array.Empty<Interval<T>>();

        var result = new List<Interval<T>>();
        var current = ordered[0];
        for (var i = 1; i < ordered.Count; i++)
        {
            var next = ordered[i];
            if (next.From.CompareTo(current.To) <= 0)
            {
                if (next.To.CompareTo(current.To) > 0)
                    current = new Interval<T>(current.From, next.To);
            }
            else
            {
                result.Add(current);
                current = next;
            }
        }
        result.Add(current);
        return result;
    }

    /// <summary>
    /// The parts of the range not covered by any of the given ranges (their bounds stay in the pieces, e.g. [0, 100]
    /// minus [40, 60] gives [0, 40] and [60, 100]).
    /// </summary>
    public static IEnumerable<Interval<T>> Subtract<T>(this Interval<T> interval, IEnumerable<Interval<T>> others)
        where T : IComparable<T>
    {
        if (interval.IsEmpty)
            return Array.Empty<Interval<T>>();

        var pieces = new List<Interval<T>> { interval };
        foreach (var other in others)
        {
            if (other.IsEmpty)
                continue;

            var next = new List<Interval<T>>();
            foreach (var piece in pieces)
            {
                // No overlap: the piece stays whole.
                if (other.To.CompareTo(piece.From) <= 0 || other.From.CompareTo(piece.To) >= 0)
                {
                    next.Add(piece);
                    continue;
                }
                if (piece.From.CompareTo(other.From) < 0)
                    next.Add(new Interval<T>(piece.From, other.From));
                if (other.To.CompareTo(piece.To) < 0)
                    next.Add(new Interval<T>(other.To, piece.To));
            }
            pieces = next;
        }
        return pieces;
    }
}
