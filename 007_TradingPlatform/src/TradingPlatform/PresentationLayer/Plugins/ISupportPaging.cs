namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access iterating oever collection items.
    /// </summary>
    public interface ISupportPaging
    {
        /// <summary>
        /// This method is moving at next element.
        /// </summary>
        void MoveNext();

        /// <summary>
        /// This method is moving at priview element.
        /// </summary>
        void MovePrevious();
    }
}
