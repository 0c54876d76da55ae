using TradingPlatform.PresentationLayer.Plugins;

namespace RiskManagementPanel.RiskRuleSettingsScreen;

/// <summary>
/// the message-box calls of the plan settings screen in the form it makes them: through the application, and
/// with the parent window's id (the host centres a box over the main window; the screen passes none).
/// </summary>
internal static class MessageBoxExtensions
{
    public static void ShowMessageBox(this IApplication application, MessageBoxParameters parameters)
        => application.Notifications.ShowMessageBox(parameters);

    public static void ShowMessageBox(this INotificator notificator, MessageBoxParameters parameters, string parentWindowId)
        => notificator.ShowMessageBox(parameters);
}
