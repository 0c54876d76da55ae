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
        // the style's selector names: always shown; shown at the left entry; shown with the volume
        Always = Visible,
        LeftEntry,
        Volume,
        // the order tool style's selector names
        always = Visible,
        onlyOnHover = VisibleOnHover,
        never = Hidden,
    }
}
