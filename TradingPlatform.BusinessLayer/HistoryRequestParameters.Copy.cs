namespace TradingPlatform.BusinessLayer;

public partial class HistoryRequestParameters
{
    public HistoryRequestParameters()
    { }

    /// <summary>A request like the given one (to change a field of without touching the caller's request).</summary>
    public HistoryRequestParameters(HistoryRequestParameters other)
    {
        this.Symbol = other.Symbol;
        this.SymbolId = other.SymbolId;
        this.Aggregation = other.Aggregation;
        this.FromTime = other.FromTime;
        this.ToTime = other.ToTime;
        this.ForceReload = other.ForceReload;
        this.CancellationToken = other.CancellationToken;
    }

    public HistoryRequestParameters Copy => new(this);

    /// <summary>The requested time range [FromTime, ToTime].</summary>
    public Utils.Interval<DateTime> Interval
    {
        get => new(this.FromTime, this.ToTime);
        set
        {
            this.FromTime = value.From;
            this.ToTime = value.To;
        }
    }
}
