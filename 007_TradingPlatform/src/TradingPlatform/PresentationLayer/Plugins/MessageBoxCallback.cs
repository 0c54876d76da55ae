/*
 * Callback that takes the MessageBoxResult of a message box.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public delegate void MessageBoxCallback(MessageBoxResult messageBoxResult);
}
