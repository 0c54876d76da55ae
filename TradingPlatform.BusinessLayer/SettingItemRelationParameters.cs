namespace TradingPlatform.BusinessLayer;

/// <summary>What a relation is applied to: the parent setting whose value changed and the setting that depends on it.</summary>
public partial class SettingItemRelationParameters
{
    public SettingItem ChangedItem { get; set; }
    public SettingItem DependentItem { get; set; }

    /// <summary>True while saved settings are being restored (not a user's edit).</summary>
    public bool IsPopulating { get; set; }
}

/// <summary>Applies a relation; returns whether it handled the change.</summary>
public delegate bool SettingItemRelationDelegate(SettingItemRelationParameters relationParameters);
