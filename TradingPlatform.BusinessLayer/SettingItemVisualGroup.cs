namespace TradingPlatform.BusinessLayer;

/// <summary>A tab of a settings screen that settings are shown on; groups of equal name are one tab.</summary>
public class SettingItemVisualGroup : ISettingsGroup
{
    public string Name { get; set; }
    public int SortIndex { get; set; }

    public SettingItemVisualGroup(string name, int sortIndex = 0)
    {
        this.Name = name;
        this.SortIndex = sortIndex;
    }

    public override bool Equals(object obj) => obj is SettingItemVisualGroup other && other.Name == this.Name;
    public override int GetHashCode() => this.Name?.GetHashCode() ?? 0;
    public override string ToString() => this.Name;
}
