using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides extension methods for the <see cref="INotificator"/> interface.
/// </summary>
public static class NotificatorExtensions
{
    /// <summary>
    /// Displays a confirmation message box with Yes/No buttons and an option for the user to say "Don't show it next time".
    /// </summary>
    /// <param name="notificator">The notificator instance used to show the message box.</param>
    /// <param name="text">The confirmation message text.</param>
    /// <param name="callback">The callback to invoke with the user's choice.</param>
    /// <param name="relatedSettingItem">Optional setting item name. When it's not provided a simple confirmation is shown. Otherwise a confirmation dialog with "Don't show it next time" checkbox is shown.</param>
    public static void ShowConfirmation(this INotificator notificator, string text, MessageBoxCallback callback, string relatedSettingItem = null)
    {
        // An empty or null text shows nothing and never invokes the callback, so the caller gets
        // no answer at all.
        if (string.IsNullOrEmpty(text))
            return;

        // Without a setting name there is nothing to remember, so the plain Yes/No dialog is shown
        // and the setting store is not touched.
        if (string.IsNullOrEmpty(relatedSettingItem))
        {
            try
            {
                MessageBoxParameters messageBoxParameters = new MessageBoxParameters
                {
                    Message = text,
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = false,
                    NotShowNextTime = false,
                    Callback = callback,
                };

                notificator.ShowMessageBox(messageBoxParameters);
            }
            catch (Exception exception)
            {
                // A failure while showing the box is logged and swallowed; the callback is then
                // never invoked.
                Core.Instance.Loggers.Log(exception);
            }
        }
        else
        {
            // The setting acts as "keep asking": only a stored true shows the dialog, while false,
            // a missing setting or a non-bool value skips straight to Yes.
            object relatedSettingValue = Application.Instance.Settings.GetSettingValue(relatedSettingItem);
            if (relatedSettingValue is bool boolRelatedObject && boolRelatedObject)
            {
                try
                {
                    MessageBoxParameters messageBoxParameters = new MessageBoxParameters
                    {
                        Message = text,
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = true,
                        NotShowNextTime = false,
                    };

                    // The callback is attached after construction because it reads NotShowNextTime
                    // from the same instance, which the dialog sets when the box is ticked.
                    messageBoxParameters.Callback = (MessageBoxResult result) =>
                    {
                        // The stored value is the inverse of the checkbox, so ticking "Don't show
                        // it next time" writes false and later calls auto-answer Yes.
                        Application.Instance.Settings.SetSettingValue(relatedSettingItem, !messageBoxParameters.NotShowNextTime);
                        callback?.Invoke(result);
                    };

                    notificator.ShowMessageBox(messageBoxParameters);
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
            else
                callback?.Invoke(MessageBoxResult.Yes);
        }
    }

    /// <summary>
    /// Displays a message box.
    /// </summary>
    /// <param name="notificator">The notificator instance used to show the message box.</param>
    /// <param name="message">The message text to display in the message box.</param>
    /// <param name="callback">The callback to invoke when the message box is closed.</param>
    public static void ShowMessage(this INotificator notificator, string message, MessageBoxCallback callback = null)
    {
        // The text goes through localization first, unlike ShowConfirmation and ShowTradingError,
        // which pass text unchanged.
        MessageBoxParameters messageBox = new MessageBoxParameters
        {
            Message = loc._(message),
            Buttons = MessageBoxButton.OK,
            Callback = callback,
        };

        notificator.ShowMessageBox(messageBox);
    }

    /// <summary>
    /// Displays an error message box to the user.
    /// </summary>
    /// <param name="notificator">The notificator instance used to show the message box.</param>
    /// <param name="errorText">The error message text to display in the message box.</param>
    /// <param name="callback">The callback to invoke when the message box is closed.</param>
    public static void ShowError(this INotificator notificator, string errorText, MessageBoxCallback callback = null)
    {
        MessageBoxParameters messageBox = new MessageBoxParameters
        {
            Message = loc._(errorText),
            Buttons = MessageBoxButton.OK,
            Callback = callback
        };

        notificator.ShowMessageBox(messageBox);
    }

    /// <summary>
    /// Displays a trading error message box based on the user's notification setting.
    /// </summary>
    /// <param name="notificator">The notificator instance used to show the message box.</param>
    /// <param name="errorText">The error message text to display in the message box.</param>
    public static void ShowTradingError(this INotificator notificator, string errorText)
    {
        // Only an explicit false suppresses the error; a missing or non-bool setting still shows
        // it.
        object setting = Application.Instance.Settings.GetSettingValue(Constants.TradingError_Notifications_Errors);
        if (setting is bool boolSetting && !boolSetting)
            return;

        try
        {
            MessageBoxParameters messageBox = new MessageBoxParameters
            {
                Message = errorText,
                Buttons = MessageBoxButton.OK,
                AllowShowNextTime = true,
                NotShowNextTime = false
            };

            messageBox.Callback = (MessageBoxResult result) =>
            {
                // Closing the box writes the inverse of the checkbox back, so ticking it turns
                // trading error boxes off for later calls.
                Application.Instance.Settings.SetSettingValue(Constants.TradingError_Notifications_Errors, !messageBox.NotShowNextTime);
            };

            notificator.ShowMessageBox(messageBox);
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception);
        }
    }

    /// <summary>
    /// Displays a notification with an optional parent window bounds.
    /// </summary>
    /// <param name="notificator">The notificator instance used to show the message box.</param>
    /// <param name="title">The title text of the notification.</param>
    /// <param name="text">The text body of the notification.</param>
    /// <param name="image">The image displayed in the notification.</param>
    /// <param name="defaultPositionType">The default window position type for the notification.</param>
    /// <param name="parentBounds">
    /// An optional rectangle representing the parent window bounds.  
    /// If provided, the notification position is adjusted relative to this rectangle.
    /// </param>
    public static void ShowNotification(
        this INotificator notificator,
        string title,
        string text,
        string image,
        NativeWindowDefaultPositionType defaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
        Rectangle? parentBounds = null)
    {
        try
        {
            NotificationParameters parameters = new NotificationParameters
            {
                Title = loc._(title),
                Text = loc._(text),
                Image = image,
                WindowDefaultPositionType = defaultPositionType,
            };
            
            if (parentBounds.HasValue)
            {
                // The anchor is the parent's centre raised by 70 pixels; for bounds (100, 100,
                // 800, 600) it is (500, 330).
                Point parentPoint = new Point(parentBounds.Value.Left + parentBounds.Value.Width / 2, parentBounds.Value.Top + parentBounds.Value.Height / 2 - 70);
                parameters.Add(Constants.NotificationBasePositionParameter, parentPoint);
            }

            notificator.ShowNotification(parameters);
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception);
        }
    }
}
