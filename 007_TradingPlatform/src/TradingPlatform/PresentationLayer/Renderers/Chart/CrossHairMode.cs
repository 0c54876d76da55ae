namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Describe crosshair mode.
    /// </summary>
    public enum CrossHairMode
    { 
       /// <summary>
       /// Disable crosshair.
       /// </summary>
       None,

       /// <summary>
       /// Usual mode (with lines, labels).
       /// </summary>
       Usual,

       /// <summary>
       /// Advanced mode (snap tools to standard crosshair, show on other windows, show scale labels etc.).
       /// </summary>
       Advanced
    }
}
