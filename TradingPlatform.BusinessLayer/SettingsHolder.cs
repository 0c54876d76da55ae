namespace TradingPlatform.BusinessLayer;

/// <summary>A list of settings read by name (inner groups included).</summary>
public partial class SettingsHolder
{
    private readonly IList<SettingItem> settings;

    public SettingsHolder(IList<SettingItem> settings)
    {
        this.settings = settings ?? new List<SettingItem>();
    }

    public bool TryGetValue(string name, out SettingItem item)
    {
        item = this.settings.GetItemByName(name);
        return item != null;
    }
}
