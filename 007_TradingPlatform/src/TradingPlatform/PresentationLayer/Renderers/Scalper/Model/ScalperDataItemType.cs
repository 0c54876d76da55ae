namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>
    /// Scalper data (recent trades, liquitity changes, etc.) type
    /// </summary>
    public enum ScalperDataItemType
    {
        /// <summary>
        /// Side of the book a data item belongs to, or the spread between them.
        /// </summary>
        Bid,
        Ask,
        Spread
    }
}
