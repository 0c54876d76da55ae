using System.ComponentModel;

namespace LocalCopyTradingPanel.BusinessLayer;

/// <summary>
/// The Description text is what the settings UI shows, so renaming a member leaves the label
/// unchanged.
/// </summary>
public enum LocalCopyTradingQuantityMode
{
    [Description("Percentage")]
    Percentage,
    [Description("Multiplier")]
    Multiplier,
    /// <summary>Quantities not compared (the synchronizer's positions match by side and symbol); no screen offers it.</summary>
    [Description("Disabled")]
    Disabled
}
