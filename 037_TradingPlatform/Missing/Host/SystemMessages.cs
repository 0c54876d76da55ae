using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>Shows the user a message the core reports (a refused licence check: its kind and the reason).</summary>
    internal static class SystemMessages
    {
        public static void Show(INotificator notificator, LicenceType code, string message)
        {
            notificator.ShowMessageBox(new MessageBoxParameters
            {
                Message = $"{code}: {message}",
                Buttons = MessageBoxButton.Ok,
                IconType = MessageBoxIconType.Error,
            });
        }
    }
}
