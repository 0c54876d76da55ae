namespace TradingPlatform.BusinessLayer;

/// <summary>
/// On which time frames a drawing is shown: the time frames listed by name (TFList), or, for a time aggregation,
/// the period's multiplier within the range of its unit (seconds, minutes … years). DefaultAggregation is the
/// aggregation the drawing was placed on.
/// </summary>
public class TimeFrameConfig : ICloneable
{
    public NumberRange<int> SecondsRange { get; set; } = new(1, 59);
    public NumberRange<int> MinutesRange { get; set; } = new(1, 59);
    public NumberRange<int> HoursRange { get; set; } = new(1, 24);
    public NumberRange<int> DaysRange { get; set; } = new(1, 366);
    public NumberRange<int> WeeksRange { get; set; } = new(1, 52);
    public NumberRange<int> MonthsRange { get; set; } = new(1, 12);
    public NumberRange<int> YearsRange { get; set; } = new(1, 100);

    /// <summary>The time frames (aggregation names, as HistoryAggregation.ToString gives them) always shown on.</summary>
    public List<string> TFList { get; set; } = new();

    public HistoryAggregation DefaultAggregation { get; set; }

    public void AddTF(HistoryAggregation aggregation)
    {
        var name = aggregation?.ToString();
        if (name != null && !this.TFList.Contains(name))
            this.TFList.Add(name);
    }

    /// <summary>Whether a drawing with this configuration is shown on a chart of the aggregation.</summary>
    public bool IsAllowed(HistoryAggregation aggregation)
    {
        if (aggregation == null)
            return true;
        if (this.TFList.Contains(aggregation.ToString()))
            return true;
        if (aggregation is not HistoryAggregationTime time)
            return true;

        var period = time.Period;
        var range = period.BasePeriod switch
        {
            BasePeriod.Second => this.SecondsRange,
            BasePeriod.Minute => this.MinutesRange,
            BasePeriod.Hour => this.HoursRange,
            BasePeriod.Day => this.DaysRange,
            BasePeriod.Week => this.WeeksRange,
            BasePeriod.Month => this.MonthsRange,
            BasePeriod.Year => this.YearsRange,
            _ => null,
        };
        return range?.Contains(period.PeriodMultiplier) ?? true;
    }

    public object Clone() => new TimeFrameConfig
    {
        SecondsRange = new(this.SecondsRange),
        MinutesRange = new(this.MinutesRange),
        HoursRange = new(this.HoursRange),
        DaysRange = new(this.DaysRange),
        WeeksRange = new(this.WeeksRange),
        MonthsRange = new(this.MonthsRange),
        YearsRange = new(this.YearsRange),
        TFList = new List<string>(this.TFList),
        DefaultAggregation = this.DefaultAggregation,
    };
}
