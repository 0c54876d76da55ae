/*
 * Callback that receives an element id and an untyped argument.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public delegate void JavaScriptHandler(string elementId, object args);
}
