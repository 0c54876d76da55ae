namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting is shown.</summary>
public enum VisibilityMode
{
    Visible,
    Hidden,
    HiddenInGUI,
    OnlyInner = HiddenInGUI, // the name the colour picker saves its favourites under (kept in settings, not shown)
    OnlyInRuntime = HiddenInGUI, // the connection screen's recent connections: kept in settings, not shown
    Simple,
    Basic = Simple, // the connection screen's name for settings shown on the simple (login) form
    OnlyChildRow,
    ALL,
    Invisible = Hidden,
    VisibleInOnlyEditMode = ALL + 1,
    Advanced,
    Show = Visible, // the table column settings' names
    Hide = Hidden,
    Enabled = Visible,
    HiddenSetting = HiddenInGUI, // 046's ticker tape keeps its symbols in settings, not shown
    NeverVisible = Hidden, // the clock and CSV-import panels' name for settings kept in saved state only
    NotVisible = Hidden,
    AlwaysVisible = Visible,
    Never = Hidden, // the chart tools' settings that are never shown
    HiddenByDefault = Hidden,
    Internal = HiddenInGUI, // kept in settings, not shown
    // 046's Trading Simulator panel: its saved state, kept in settings, not shown (h/sim)
    HideAll = HiddenInGUI,
}
