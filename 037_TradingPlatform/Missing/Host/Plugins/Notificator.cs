using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Short forms of <see cref="INotificator.ShowNotification"/> (CommandsProcessor imports them statically):
    /// a title, a text and the notification's image (an image name, or the level it shows).</summary>
    public static class Notificator
    {
        public static void ShowNotification(this INotificator notificator, string title, string text, string image)
        {
            notificator.ShowNotification(new NotificationParameters { Title = title, Text = text, Image = image });
        }

        public static void ShowNotification(this INotificator notificator, string title, string text, LoggingLevel level)
        {
            notificator.ShowNotification(title, text, level.ToString());
        }
    }
}
