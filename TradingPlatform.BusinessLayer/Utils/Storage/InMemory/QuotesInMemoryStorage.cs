namespace TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

/// <summary>
/// The realtime quotes of one symbol of the last period (e.g. one minute): it holds every quote put since it was made
/// and drops those older than the period, so it answers for the time it covers and says which older part it lacks.
/// </summary>
public sealed class QuotesInMemoryStorage<T> where T : MessageQuote
{
    private readonly object locker = new();
    private readonly List<T> items = new();
    private readonly TimeSpan period;
    private readonly DateTime createdUtc;

    public QuotesInMemoryStorage(TimeSpan period)
    {
        this.period = period;
        this.createdUtc = DateTime.UtcNow;
    }

    /// <summary>The start of the time the storage holds every quote of (its creation, or the period's start).</summary>
    public DateTime CoveredFrom
    {
        get
        {
            var periodStart = DateTime.UtcNow - this.period;
            return periodStart > this.createdUtc ? periodStart : this.createdUtc;
        }
    }

    public void Put(T item)
    {
        lock (this.locker)
        {
            this.items.Add(item);
            var oldest = DateTime.UtcNow - this.period;
            int expired = this.items.FindIndex(i => i.Time >= oldest);
            if (expired > 0)
                this.items.RemoveRange(0, expired);
        }
    }

    /// <summary>
    /// The held quotes of the requested interval. False where the interval ends before the covered time. Else the
    /// missing interval is the older part the storage does not cover (the default interval where it covers all).
    /// </summary>
    public bool TryGet(Interval<DateTime> interval, ref T[] result, ref Interval<DateTime> missing)
    {
        var coveredFrom = this.CoveredFrom;
        if (interval.To < coveredFrom)
            return false;

        var from = interval.From > coveredFrom ? interval.From : coveredFrom;
        lock (this.locker)
            result = this.items.Where(i => i.Time >= from && i.Time <= interval.To).ToArray();
        missing = interval.From < coveredFrom ? new Interval<DateTime>(interval.From, coveredFrom) : Interval<DateTime>.Default;
        return true;
    }
}
