namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide remove plugin at table.
    /// </summary>
    public interface IPluginInfoBaseRemovable
    {
        /// <summary>
        /// Call when plugin item was event clicked.
        /// </summary>
        void Remove();
    }
}
