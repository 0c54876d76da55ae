namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting's value came from.</summary>
public enum SettingItemValueChangingReason
{
    Populating,
    UserInput,
    Gui = UserInput,
    User = UserInput,
    Program = Populating, // set by the program (restored settings), not typed by the user
    UserChange = UserInput,
}
