namespace TradingPlatform.BusinessLayer;

/// <summary>When an edited value is applied.</summary>
public enum SettingItemValueChangingBehavior
{
    WithConfirmation,
    OnLostFocus,
    Immediately,
    Hide,
    Immediate = Immediately,
    WithRedrawing = Immediately, // the renderers' settings: applied (and redrawn) as soon as changed
    AcceptAfterDelay = OnLostFocus, // the watchlist's indicator settings: applied when the editing ends, not on each keystroke
    // the chart files' names
    WithRecalculate = Immediately,
    ImmediatelyAfterEndEditOnly = OnLostFocus,
    /// <summary>The editor changes no value: its owner applies values itself (the news panel's feed settings).</summary>
    Forbidden = 4,
    // the volume-analysis files' names
    Simple = 100,
    Restart,
    AllSettings,
    NewVersion,
    OnNextEvent,
    Manual,
    Full,
    Partially = 400, // the custom profile's settings: applied in part while editing
    ApplyOnlyByAction = WithConfirmation, // the chart model's name: applied when the user confirms
    WindowChange = WithConfirmation, // the notification center's category filter: applied with the window's changes
    Disallow = Forbidden, // 046's historical symbol settings: its owner applies the values
    Interval = OnLostFocus, // 046's price statistic filter: applied when the editing ends
    OnlyWhenDropDownIsClosing = OnLostFocus, // 007's DOM volume-profile table: applied when the editing ends
    Ignored = WithConfirmation, // 007's DOM volume-analysis column's range and session: no behaviour of their own, applied with the settings
    RecreateControlsAndUpdateData = Immediately, // 007's DOM last-trade column's mode: applied as soon as chosen
    Int100Behavior = OnLostFocus, // the forward curve's contract count (an integer editor): applied when the editing ends
    RequireApplyingForExecution = WithConfirmation, // the DOM surface's depth alerts: applied when the user confirms
    ByEndEditWithCaptionChanging = OnLostFocus, // the DOM ladder model: applied when editing ends
    RefreshInterface = 500, // 046's screener: the auto-scan switch, whose change redraws the settings it shows or hides
    InvokeAnyway = Immediately, // the VWAP drawing's range pickers: applied as soon as picked
    Default = WithConfirmation, // the ladder's VWAP criteria: the enum's default, applied when the user confirms
}
