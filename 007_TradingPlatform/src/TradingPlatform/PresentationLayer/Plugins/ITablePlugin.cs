namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to rendering table.
    /// </summary>
    public interface ITablePlugin
    {
        /// <summary>
        /// Table of rendering items.
        /// </summary>
        PresentationLayer.Renderers.Table.Table Table { get; }
    }
}
