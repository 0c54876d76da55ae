namespace TradingPlatform.BusinessLayer;

/// <summary>The names the trading protection saves its settings under.</summary>
public sealed class TradingProtectionConstants
{
    /// <summary>The group that holds the protection's own settings inside the host's tab.</summary>
    public string GroupFilterSettingsName { get; } = "TradingProtectionFilter";

    public string EnabledSettingName { get; } = "TradingProtectionEnabled";
}

/// <summary>The user's trading protection: whether it is switched on, kept with the host's settings.</summary>
public sealed class TradingProtection
{
    public TradingProtectionConstants Constants { get; } = new();

    /// <summary>Whether the protection is on.</summary>
    public bool Enabled { get; set; }

    /// <summary>
    /// The protection's settings: one group (<see cref="TradingProtectionConstants.GroupFilterSettingsName"/>) with its
    /// switch. Set back with that group's items, or with a list that still holds the group.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get => new List<SettingItem>
        {
            new SettingItemGroup(this.Constants.GroupFilterSettingsName, new List<SettingItem>
            {
                new SettingItemBoolean(this.Constants.EnabledSettingName, this.Enabled),
            }),
        };
        set
        {
            if (value == null)
                return;
            if (value.GetItemByName(this.Constants.GroupFilterSettingsName)?.Value is IList<SettingItem> inner)
                value = inner;
            if (value.TryGetValue(this.Constants.EnabledSettingName, out bool enabled))
                this.Enabled = enabled;
        }
    }
}
