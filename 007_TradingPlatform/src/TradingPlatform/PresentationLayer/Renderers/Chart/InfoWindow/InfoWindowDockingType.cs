namespace TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow
{
    /// <summary>
    /// None is 0 and the default.
    /// </summary>
    public enum InfoWindowDockingType
    {
        None,
        Top,
        Bottom
    }
}
