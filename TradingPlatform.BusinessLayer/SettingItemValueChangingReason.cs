namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting's value came from.</summary>
public enum SettingItemValueChangingReason
{
    Populating,
    UserInput,
    FromModel = 20, // 046's order entry: set from its model, no change notice back
    Gui = UserInput,
    User = UserInput,
    /// <summary>The settings screen hands the edited value to its owner.</summary>
    CommitValue,
    Program = Populating, // set by the program (restored settings), not typed by the user
    UserChange = UserInput,
    ControlValue = UserInput,
    /// <summary>Read back from storage (the value a setting has until something else changes it).</summary>
    Deserialization = Populating,
    /// <summary>The panel's factory default (not a value the user saved).</summary>
    Default = 100,
    Manually = UserInput, // the watchlist's name
    // the chart files' name
    Programmatically = Populating,
    WithRecalculate = 200,
    Manual = UserInput, // the stacked-imbalance settings: changed by hand // the VWAP settings: a change that asks for the values to be calculated again
    Slider = 21, // an order form's balance percent slider (006's balance calculator)
}
