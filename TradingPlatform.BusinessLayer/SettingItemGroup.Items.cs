namespace TradingPlatform.BusinessLayer;

public partial class SettingItemGroup
{
    /// <summary>Adds a setting to the group.</summary>
    public void AddItem(SettingItem item)
    {
        this.value.Add(item);
        this.OwnItems();
    }
}
