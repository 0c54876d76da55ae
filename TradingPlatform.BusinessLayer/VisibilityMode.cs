namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting is shown.</summary>
public enum VisibilityMode
{
    Visible,
    Hidden,
    HiddenInGUI,
    Simple,
    OnlyChildRow,
    ALL,
    Invisible = Hidden,
    VisibleInOnlyEditMode = ALL + 1,
    Advanced,
}
