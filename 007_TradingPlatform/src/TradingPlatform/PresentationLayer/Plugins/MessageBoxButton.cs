/*
 * Button sets for a message box, where value 2 is unused and YesNoCancel is 3.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    public enum MessageBoxButton
    {
        OK,
        OKCancel,
        YesNoCancel = 3,
        YesNo,
        Cancel,
        No,
        Ok,
        OkCancel,
        Yes,
    }
}
