namespace TradingPlatform.BusinessLayer;

public partial class SettingsHolder
{
    /// <summary>A copy of the top-level settings held, by name (the first of a name).</summary>
    public static implicit operator Dictionary<string, SettingItem>(SettingsHolder holder)
    {
        var dictionary = new Dictionary<string, SettingItem>();
        foreach (var setting in holder.settings)
        {
            if (setting?.Name != null)
                dictionary.TryAdd(setting.Name, setting);
        }
        return dictionary;
    }
}
