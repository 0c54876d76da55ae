namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Visible is 0, so an unset element is shown.
    /// </summary>
    public enum TradingToolBaseStyleElementVisibility
    {
        Visible, 
        VisibleOnHover,
        Hidden
    }
}
