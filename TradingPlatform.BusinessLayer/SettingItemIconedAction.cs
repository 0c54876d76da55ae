namespace TradingPlatform.BusinessLayer;

/// <summary>An action setting drawn as an icon button (remove a condition, open an operand's settings…).</summary>
public class SettingItemIconedAction : SettingItemAction
{
    public SettingItemIconedAction()
    { }

    public SettingItemIconedAction(string name, SettingItemActionDelegate action, int sortIndex = 0)
        : base(name, action, sortIndex)
    { }

    public SettingItemIconedActionType IconType { get; set; }
}
