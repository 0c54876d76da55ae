namespace TradingPlatform.BusinessLayer;

/// <summary>A setting holding a date range (a period back from now or a fixed From/To range), as the panels' "Range".</summary>
public class SettingItemRangeSelector : SettingItem
{
    private DateTimeRange value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = (DateTimeRange)value;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemRangeSelector()
    { }

    public SettingItemRangeSelector(string name, DateTimeRange value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
