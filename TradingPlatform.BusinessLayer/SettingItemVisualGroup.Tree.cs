namespace TradingPlatform.BusinessLayer;

public partial class SettingItemVisualGroup : ISettingsGroupCollapseBehaviour
{
    /// <summary>The tabs made inside this one (each once; a tab equals another of the same title and parent).</summary>
    private readonly List<SettingItemVisualGroup> childGroups = new();

    public ISettingsGroup ParentGroup => this.Parent;

    public IList<ISettingsGroup> ChildGroups
    {
        get
        {
            lock (this.childGroups)
                return this.childGroups.ToArray();
        }
    }

    private void AddChildGroup(SettingItemVisualGroup child)
    {
        lock (this.childGroups)
            if (!this.childGroups.Contains(child))
                this.childGroups.Add(child);
    }

    /// <summary>A setting's logical group (its name) shown as a tab of that title.</summary>
    public static implicit operator SettingItemVisualGroup(string group) => group == null ? null : new SettingItemVisualGroup(group);

    /// <summary>A separator block under its title and place (the settings screen names a block by its tab and title).</summary>
    public static explicit operator SettingItemVisualGroup(SettingItemSeparatorGroup separator)
        => separator == null ? null : new SettingItemVisualGroup(separator.Text, separator.SortIndex);
}
