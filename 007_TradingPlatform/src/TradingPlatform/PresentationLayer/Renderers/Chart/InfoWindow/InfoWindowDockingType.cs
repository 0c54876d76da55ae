namespace TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow
{
    /// <summary>
    /// None is 0 and the default.
    /// </summary>
    public enum InfoWindowDockingType
    {
        None,
        Top,
        Bottom,
        // 046's DOM surface panel: the compact info window docked left (this renderer keeps its template)
        Left = 10
    }
}
