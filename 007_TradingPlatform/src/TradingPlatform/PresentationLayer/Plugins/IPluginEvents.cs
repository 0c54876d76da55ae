/*
 * Plugin events are keyed by string name, and each handler receives the plugin plus the params
 * arguments.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public delegate void PluginEventHandler(IPlugin plugin, params object[] args);

    public interface IPluginEvents
    {
        void SubscribeEvent(string eventName, PluginEventHandler eventHandeler);
        void UnSubscribeEvent(string eventName, PluginEventHandler eventHandeler);
        void RizeEvent(string eventName, params object[] args);
    }
}
