namespace TradingPlatform.BusinessLayer;

public partial class SettingItemRelation
{
    /// <summary>Names of the settings this relation reads (the same as ParentNames).</summary>
    public IEnumerable<string> ParentSettingsNames => this.ParentNames;

    /// <summary>Applies the relation to the dependent setting when the changed setting is one it reads; true where it changed it.</summary>
    public virtual bool CheckRelation(SettingItem dependentItem, SettingItem changedItem, bool isPopulating, params SettingItem[] parentSettings)
    {
        if (changedItem == null || !this.ParentNames.Contains(changedItem.Name))
            return false;
        var items = (parentSettings ?? Array.Empty<SettingItem>()).Append(changedItem).Distinct();
        return this.Apply(dependentItem, items, isPopulating);
    }
}
