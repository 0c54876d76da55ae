/*
 * Predicate that returns a bool for a single data object.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public delegate bool PluginDataObjectFilterHandler(object dataObject);
}
