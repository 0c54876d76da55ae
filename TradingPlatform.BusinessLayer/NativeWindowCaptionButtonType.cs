namespace TradingPlatform.BusinessLayer;

/// <summary>A button of a window's caption.</summary>
public enum NativeWindowCaptionButtonType
{
    None,
    Close,
    Maximize,
    Minimize,
    Action,
    Fullscreen,
}
