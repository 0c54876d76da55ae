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
    NotVisibleInPluginSetting = HiddenInGUI, // the orders panel's name: kept in settings, not shown
    HiddenOnClient = HiddenInGUI, // the lookups' favourites and recents: kept in settings, not shown
    Restricted = HiddenInGUI,
    // the chart files' names
    Hiden = Hidden,
    HiddenAlways = Hidden,
    Simplified = Simple,
    All = ALL,
    // 046's Trading Simulator panel: its saved state, kept in settings, not shown
    HideAll = HiddenInGUI,
    // the news panel's name
    Default = Visible,
    // the copy-trading panel (lct): its saved bots and symbol maps, kept in settings, not shown
    AlwaysHidden = Hidden,
    HiddenWithSettingsButton = HiddenInGUI,
    // the option desk's name: kept in settings, not shown
    HideVisualizing = HiddenInGUI,
    // the volume-analysis files' names: kept in settings, not shown; a group shown without a visual group of its own
    Collapsed = HiddenInGUI,
    OnlyShow = VisibleInOnlyEditMode + 10,
    // the chart's per-window settings groups: kept in settings, their items not shown
    HiddenChildNodes = HiddenInGUI,
    CategoryOnly = 400, // the alert line's settings shown only in their category
    DisplayOnly = 401, // the Gann fan's settings shown, not edited
    Drawing = 402, // the text tool's settings shown while drawing
    SeparateAndHideChildItems = 403, // 007's DOM volume-profile table: a group shown on its own, its child items not under it
    // the chart renderers' names: shown by default; hidden; shown only in the custom (full) settings form;
    // shown only where the layout of the settings is edited
    HideItem = Hidden,
    CustomOnly = Advanced,
    Layout = 50,
    // the TPO chart's names: its saved vertical-scale bounds, its read-only row-size setting
    Manual = 300,
    ReadOnly = 301,
    // the notification center's names: a setting shown but not edited; a group whose items are kept, not shown
    Disable = DisplayOnly,
    HideChildren = HiddenInGUI,
    // the strategies manager panel's saved layout ratios and templates: kept in settings, not shown
    None = HiddenInGUI,
    // 046's backtest panel: its saved state, kept in settings, not shown; an optimizer's state shown, not
    // edited; an optimizer's progress counter not shown
    HideAlways = HiddenInGUI,
    VisibleDisabled = DisplayOnly,
    NoDispaly = HiddenInGUI,
    OnlyLinear = Visible, // 046's price statistic range: shown
    // 046's bind panel: its children's relative margins, kept in settings, not shown
    Debug = HiddenInGUI,
    UserModeOnly = Visible, // 046's option analytics panel: its settings shown to the user
    NotVisibleForUser = HiddenInGUI, // 046's option watchlist: its paper legs and notes, kept in settings, not shown
    // 046's chart panel: its saved layout and embedded panels' ids, kept in settings, not shown; the
    // embedded order entry's items shown always; its general settings kept, not shown; the time frame screen's
    // settings shown in its columns
    OnlyForRestore = HiddenInGUI,
    Always = Visible,
    Writable = HiddenInGUI,
    Full = Visible,
    READ_ONLY = ReadOnly, // 007's multi-point line drawing
    AccountManagementHidden = Visible, // the scalper position info: shown in its own settings, not in account management
    // the DOM ladder model: settings shown in the trading platform / in the trade settings
    TradePlatform = Visible,
    TradeSettings = Visible,
    HiddenInInterface = HiddenInGUI, // 046's screener: its saved conditions and watchlist, kept in settings, not shown
    // 046's DOM surface and order flow surface panels: a group shown as its children (without a row of its
    // own); settings kept and reachable from scripts, not shown
    ShowAsChildren = OnlyChildRow,
    ScriptMode = HiddenInGUI,
    // 046's scalper-like panels and market depth columns: settings kept in the panel's state, not shown
    // (reset with it); force-hidden column settings
    HiddenWithReset = 70,
    ForcedHide,
    // the DOM ladder's settings: a split column's switch shown or hidden by the split setting
    ForceShow = Visible,
    ForceHide = HiddenInGUI,
    OnlyTemplate = HiddenInGUI, // 046's DOM trader panel: kept in templates, not shown
}
