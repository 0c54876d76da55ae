namespace TradingPlatform.BusinessLayer;

/// <summary>A yes/no setting shown as a switch that heads a block of settings (those that depend on it).</summary>
public class SettingItemBooleanSwitcher : SettingItemBoolean
{
    public SettingItemBooleanSwitcher()
    { }

    public SettingItemBooleanSwitcher(string name, bool @checked = default, int sortIndex = 0)
        : base(name, @checked, sortIndex)
    { }
}
