namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Moving type.
    /// </summary>
    public enum MovingType
    { 
        /// <summary>
        /// Moves along both axis.
        /// </summary>
        All,
       
        /// <summary>
        /// Move along x axis.
        /// </summary>
        OnlyX,
        
        /// <summary>
        /// Move along Y axiz.
        /// </summary>
        OnlyY
    }
}
