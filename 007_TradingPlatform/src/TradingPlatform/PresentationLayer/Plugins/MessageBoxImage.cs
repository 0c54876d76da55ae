/*
 * Message box images, where several names share a value, so Hand, Stop and Error are all 16.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public enum MessageBoxImage
    {
        None,
        Hand = 16,
        Stop = 16,
        Error = 16,
        Question = 32,
        Exclamation = 48,
        Warning = 48,
        Asterisk = 64,
        Information = 64
    }
}
