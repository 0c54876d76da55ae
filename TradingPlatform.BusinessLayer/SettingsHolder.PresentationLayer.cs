namespace TradingPlatform.BusinessLayer;

public partial class SettingsHolder
{
    /// <summary>The setting of that name (inner groups too); null where there is none.</summary>
    public SettingItem this[string name] => this.TryGetValue(name, out var item) ? item : null;

    public bool ContainsKey(string name) => this.TryGetValue(name, out _);

    /// <summary>The settings held (the top level).</summary>
    public IEnumerable<SettingItem> Values => this.settings;
}

public partial class SettingsHolder
{
    /// <summary>Removes the top-level setting of that name from the list held; false where there is none.</summary>
    public bool Remove(string name)
    {
        var item = this.settings.FirstOrDefault(s => s?.Name == name);
        return item != null && this.settings.Remove(item);
    }
}
