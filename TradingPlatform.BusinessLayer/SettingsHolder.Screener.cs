namespace TradingPlatform.BusinessLayer;

public partial class SettingsHolder
{
    /// <summary>Adds a top-level setting under that name, as a dictionary adds a key: a name held already is refused
    /// (046's screener adds its watchlist's settings to the layout's).</summary>
    public void Add(string name, SettingItem item)
    {
        if (this.settings.Any(s => s?.Name == name))
            throw new ArgumentException($"A setting named '{name}' is held already.", nameof(name));
        this.settings.Add(item);
    }
}
