namespace TradingPlatform.BusinessLayer;

public partial class EditingInfo
{
    public EditingInfo()
    {
    }

    /// <summary>A copy of another editing info (the vertical table's item copies carry their own).</summary>
    public EditingInfo(EditingInfo other)
    {
        this.SettingItem = other.SettingItem;
        this.ValueChanged = other.ValueChanged;
    }
}
