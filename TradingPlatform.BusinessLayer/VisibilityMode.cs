namespace TradingPlatform.BusinessLayer;

/// <summary>Where a setting is shown.</summary>
public enum VisibilityMode
{
    Visible,
    Hidden,
    HiddenInGUI,
    /// <summary>Passed with a panel's settings at run time, not kept when saved (046's order entry template cache).</summary>
    SkipOnSave = 40,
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
    // the name 035's QUAREVIA vendor gives its one-time password setting (asked for at sign-in, not shown)
    ExternalLimited = HiddenInGUI,
    NotVisibleInPluginSetting = HiddenInGUI, // the orders panel's name: kept in settings, not shown (h/orders)
    HiddenOnClient = HiddenInGUI, // the lookups' favourites and recents: kept in settings, not shown
    Restricted = HiddenInGUI,
    // the chart files' names (h/charta)
    Hiden = Hidden,
    HiddenAlways = Hidden,
    Simplified = Simple,
    All = ALL,
    // 046's Trading Simulator panel: its saved state, kept in settings, not shown (h/sim)
    HideAll = HiddenInGUI,
    // the TPO chart's names (h/chartb): its saved vertical-scale bounds, its read-only row-size setting
    Manual = 300,
    ReadOnly = 301,
}
