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
    // The same buttons under the names 032's window caption uses.
    FullScreen = Fullscreen,
    Actions = Action,
    Hide = Minimize,
}
