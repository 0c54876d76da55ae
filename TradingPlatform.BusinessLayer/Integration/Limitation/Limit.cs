namespace TradingPlatform.BusinessLayer.Integration.Limitation;

using TradingPlatform.BusinessLayer;

/// <summary>At most <see cref="Count"/> requests of the given types within one <see cref="Period"/>.</summary>
public class Limit
{
    public Limit(Period period, int count, LimitInterval interval, RequestType[] requestTypes)
    {
        this.Period = period;
        this.Count = count;
        this.Interval = interval;
        this.RequestTypes = requestTypes ?? [];
    }

    public Period Period { get; }

    public int Count { get; }

    public LimitInterval Interval { get; }

    public RequestType[] RequestTypes { get; }
}
