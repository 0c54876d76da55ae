namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value is a LineOptions; ExcludedStyles are the styles its editor doesn't offer.</summary>
public class SettingItemLineOptions : SettingItem
{
    public LineStyle[] ExcludedStyles { get; set; } = Array.Empty<LineStyle>();

    public SettingItemLineOptions()
    { }

    public SettingItemLineOptions(string name, LineOptions value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.LineOptions;

    protected override bool IsValueTypeValid(object value) => value is null or LineOptions;
}
