namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting's value came from.</summary>
public enum SettingItemValueChangingReason
{
    Populating,
    UserInput,
    Gui = UserInput,
    User = UserInput,
    ControlValue = UserInput,
    /// <summary>Read back from storage (the value a setting has until something else changes it).</summary>
    Deserialization = Populating,
}
