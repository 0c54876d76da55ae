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
        Disabled = Hidden // the info window renderer's name (h/chartC)
    }
}
