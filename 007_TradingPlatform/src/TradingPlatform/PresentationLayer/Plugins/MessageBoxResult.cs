/*
 * Message box results, where OK is 1 but Ok is 8, and values 3 to 5 are unused.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public enum MessageBoxResult
    {
        None,
        OK,
        Cancel,
        Yes = 6,
        No,
        Ok,
    }
}
