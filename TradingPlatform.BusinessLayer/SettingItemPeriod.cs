namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value is a Period; ExcludedPeriods are the base periods its editor doesn't offer.</summary>
public class SettingItemPeriod : SettingItem
{
    public BasePeriod[] ExcludedPeriods { get; set; }

    public SettingItemPeriod()
    { }

    public SettingItemPeriod(string name, Period value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Period;

    protected override bool IsValueTypeValid(object value) => value is Period;
}
