namespace TradingPlatform.PresentationLayer.Renderers.Level1Bar
{
    /// <summary>
    /// Contains level1 bar item type.
    /// </summary>
    public enum Level1BarItemType
    {
        /// <summary>
        /// Kind of value a level1 bar item holds, numeric or date and time.
        /// </summary>
        Numerical, DateTime
    }
}
