namespace TradingPlatform.BusinessLayer;

/// <summary>How a setting is shown: its group, its relation to other settings, its visibility and when edits apply.</summary>
public abstract partial class SettingItem
{
    public SettingItemSeparatorGroup SeparatorGroup { get; set; }

    /// <summary>The rule that makes this setting depend on others (visibility, enability, limits).</summary>
    public SettingItemRelation Relation { get; set; }

    public string Description { get; set; }

    public bool Visible { get; set; } = true;

    public bool Enabled { get; set; } = true;

    public SettingItemValueChangingBehavior ValueChangingBehavior { get; set; }

    /// <summary>Who made the last change of the value: restored settings, or the user in an editor.</summary>
    public SettingItemValueChangingReason ValueChangingReason { get; set; }

    /// <summary>The value as T; a chosen SelectItem gives its own value.</summary>
    public T GetValue<T>() => SettingItemExtensions.ConvertValue<T>(this.Value, out var result) ? result : default;
}
