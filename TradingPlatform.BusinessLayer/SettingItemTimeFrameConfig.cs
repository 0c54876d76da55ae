namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value is a drawing's TimeFrameConfig (its editor lists the time frames it is shown on).</summary>
public class SettingItemTimeFrameConfig : SettingItem
{
    public SettingItemTimeFrameConfig()
    { }

    public SettingItemTimeFrameConfig(string name, TimeFrameConfig value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.DrawingTimeFrameVisibilityItem;

    protected override bool IsValueTypeValid(object value) => value is null or TimeFrameConfig;
}
