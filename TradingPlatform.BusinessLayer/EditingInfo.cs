namespace TradingPlatform.BusinessLayer;

/// <summary>How an additional-info value is edited by the user: the setting that edits it and what a new value does.</summary>
public partial class EditingInfo
{
    public SettingItem SettingItem { get; set; }
    public Action<SettingItem> ValueChanged { get; set; }
}
