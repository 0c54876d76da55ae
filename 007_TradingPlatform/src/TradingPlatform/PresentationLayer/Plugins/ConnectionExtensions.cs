using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
///     Provides extension methods for <see cref="T:TradingPlatform.BusinessLayer.Connection" />
///     instances, such as disconnecting after a user confirmation step.
/// </summary>
public static class ConnectionExtensions
{
    /// <summary>
    /// Shows a Yes or No box with confirmationText and disconnects only when the user answers Yes.
    /// </summary>
    public static void DisconnectWithConfirmation(this Connection connection, string confirmationText)
    {
        Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters
        {
            Message = confirmationText,
            Buttons = MessageBoxButton.YesNo,
            Callback = delegate (MessageBoxResult result)
            {
                if (result != MessageBoxResult.Yes)
                {
                    return;
                }
                // Runs the disconnect on the thread pool so the UI callback is not blocked; the
                // task is not awaited, so failures are not observed here.
                Task.Run(connection.Disconnect);
            }
        }, null);
    }
}
