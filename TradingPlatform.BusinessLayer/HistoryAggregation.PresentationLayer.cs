namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryAggregation : ICloneable
{
    /// <summary>The aggregation's name (its kind); the registry finds aggregations by it.</summary>
    public virtual string Name => this.GetType().Name;

    /// <summary>How far back a history of this aggregation loads by default: a hundred of its items (a day for ticks).</summary>
    public virtual Period DefaultRange => this.GetPeriod.Duration == TimeSpan.Zero
        ? Period.DAY1
        : new Period(this.GetPeriod.BasePeriod, this.GetPeriod.PeriodMultiplier * 100);

    /// <summary>The aggregation's parameters (none for the base kinds).</summary>
    public virtual IList<SettingItem> Settings
    {
        get => new List<SettingItem>();
        set { }
    }

    public virtual object Clone() => this.MemberwiseClone();
}
