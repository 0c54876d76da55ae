namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A setting whose value is a list of settings edited as rows (added and removed in place), e.g. a list of
/// SettingItemSymbol. Its editor comes from the host's factory (kind Custom).
/// </summary>
public class SettingItemList : SettingItem
{
    public SettingItemList()
    { }

    public SettingItemList(string name, IList<SettingItem> value, int sortIndex = 0)
        : base(name, value ?? new List<SettingItem>(), sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Custom;

    protected override bool IsValueTypeValid(object value) => value is null or IList<SettingItem>;
}
