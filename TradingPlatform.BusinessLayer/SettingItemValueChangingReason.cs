namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting's value came from.</summary>
public enum SettingItemValueChangingReason
{
    Populating,
    UserInput,
    Gui = UserInput,
    User = UserInput,
    ControlValue = UserInput,
}
