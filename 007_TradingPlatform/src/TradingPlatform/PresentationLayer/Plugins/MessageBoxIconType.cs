/*
 * Icon kinds for a message box, numbered from 0 in order.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public enum MessageBoxIconType
    {
        Question,
        Info,
        Error,
        Alert,
        None,
        Warning,
    }
}
