namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Visible is 0, so an unset element is shown.
    /// </summary>
    public enum TradingToolBaseStyleElementVisibility
    {
        Visible, 
        VisibleOnHover,
        Hidden,
        // the style's selector names (h/chartE): always shown; shown at the left entry; shown with the volume
        Always = Visible,
        LeftEntry,
        Volume,
        // the order tool style's selector names (h/chartrest)
        always = Visible,
        onlyOnHover = VisibleOnHover,
        never = Hidden,
    }
}
