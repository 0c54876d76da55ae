namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>Whether a drawing was placed by the user with the mouse or created by the program (e.g. from a script or a template).</summary>
public enum DrawingCreationMode
{
    ByMouse,
    Automatic,
}
