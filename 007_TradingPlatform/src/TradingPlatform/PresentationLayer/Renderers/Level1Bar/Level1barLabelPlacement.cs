namespace TradingPlatform.PresentationLayer.Renderers.Level1Bar
{
    /// <summary>
    /// Contains level1 bar label placement type.
    /// </summary>
    public enum Level1barLabelPlacement
    {
        /// <summary>
        /// Where a level1 bar label sits relative to its value.
        /// </summary>
        Above,
        Before
    }
}
