namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides information about a display device.
/// </summary>
public class NativeScreen
{
    private Rectangle _bounds;
    private Rectangle _workingArea;

    /// <summary>
    /// The bounds of the display.
    /// </summary>
    public Rectangle Bounds
    {
        get => _bounds;
        set => _bounds = value;
    }

    /// <summary>
    /// The working area of the display. The taskbar and docked windows are ignored.
    /// </summary>
    public Rectangle WorkingArea
    {
        // Both rectangles stay empty until assigned.
        get => _workingArea;
        set => _workingArea = value;
    }
}
