namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The time bars' period as the aggregation's one setting "Period": 046's time frame screen edits a time
/// aggregation through its settings and hands back the changed item; the chart model saves its aggregation's settings
/// and restores them onto a copy of the registry's time aggregation (otherwise every restored chart fell back to 1 min).
/// </summary>
public partial class HistoryAggregationTime
{
    public override IList<SettingItem> Settings
    {
        get => new List<SettingItem> { new SettingItemPeriod(nameof(this.Period), this.Period) { Text = "Period" } };
        set
        {
            if (value?.FirstOrDefault(s => s?.Name == nameof(this.Period)) is SettingItemPeriod { Value: Period period })
                this.Period = period;
        }
    }
}
