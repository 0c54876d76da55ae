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
    AcceptAfterDelay = OnLostFocus, // the watchlist's indicator settings: applied when the editing ends, not on each keystroke (h/orders)
    // the chart files' names (h/charta)
    WithRecalculate = Immediately,
    ImmediatelyAfterEndEditOnly = OnLostFocus,
    ApplyOnlyByAction = WithConfirmation, // the chart model's name: applied when the user confirms (h/chartE)
}
