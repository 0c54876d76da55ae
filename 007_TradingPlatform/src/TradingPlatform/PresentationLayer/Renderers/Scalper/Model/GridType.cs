namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>
    /// Grid type contains a direction of visualization of a grid in renderer
    /// </summary>
    public enum GridType
    {
        /// <summary>
        /// Grid line direction drawn by the renderer; only horizontal exists.
        /// </summary>
        None,
        Horizontal
    }
}
