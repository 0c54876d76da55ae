namespace TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow
{
    /// <summary>
    /// Hidden is 0, so an unset variant hides the window.
    /// </summary>
    public enum DisplayVariants
    {
        Hidden, 
        SeparateWindow,
        AttachedToCursor,
        Disabled = Hidden, // the info window renderer's name
        // 046's DOM surface panel: its info window's detailed and compact modes (this renderer keeps its
        // current template for them); the order flow surface panel's "no info window"
        Detailed = 10,
        Compact,
        None = Hidden
    }
}
