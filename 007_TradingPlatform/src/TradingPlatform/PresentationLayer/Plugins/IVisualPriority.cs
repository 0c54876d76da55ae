namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to IVisualPriority.
    /// </summary>
    public interface IVisualPriority
    {
        /// <summary>
        /// Identifier.
        /// </summary>
        string Id { get; }
       
        /// <summary>
        /// Visibility of item.
        /// </summary>
        bool Visible { get; set; }
        
        /// <summary>
        /// Sort index of item.
        /// </summary>
        int SortIndex { get; set; }

        /// <summary>
        /// Row index.
        /// </summary>
        int RowIndex { get; set; }

        /// <summary>
        /// Display name of item.
        /// </summary>
        string Name { get; }
    }
}
