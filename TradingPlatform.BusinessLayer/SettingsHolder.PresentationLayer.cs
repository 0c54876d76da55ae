namespace TradingPlatform.BusinessLayer;

public partial class SettingsHolder
{
    /// <summary>The setting of that name (inner groups too); null where there is none.</summary>
    public SettingItem this[string name]
    {
        get => this.TryGetValue(name, out var item) ? item : null;
        // Replaces the top-level setting of that name (adds it where there is none).
        set
        {
            int index = this.settings.ToList().FindIndex(s => s?.Name == name);
            if (index >= 0)
                this.settings[index] = value;
            else
                this.settings.Add(value);
        }
    }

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

public partial class SettingsHolder : IEnumerable<KeyValuePair<string, SettingItem>>
{
    /// <summary>The top-level settings held, by name.</summary>
    public IEnumerator<KeyValuePair<string, SettingItem>> GetEnumerator()
        => this.settings.Where(s => s != null).Select(s => new KeyValuePair<string, SettingItem>(s.Name, s)).GetEnumerator();

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => this.GetEnumerator();
}
