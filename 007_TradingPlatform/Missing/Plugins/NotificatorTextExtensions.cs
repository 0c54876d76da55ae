using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins;

// Other forms panel code (046) calls these in.

public static class NotificatorTextExtensions
{
    /// <summary>A notification with a title and text only (no image), at the screen centre.</summary>
    public static void ShowNotification(this INotificator notificator, string title, string text)
        => notificator.ShowNotification(title, text, null);
}
