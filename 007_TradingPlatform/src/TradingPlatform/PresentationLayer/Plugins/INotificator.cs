namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Shows modal message boxes and non-modal notifications to the user.
    /// </summary>
    public interface INotificator
    {
        /// <summary>
        /// Create a modal message box with parameters.
        /// </summary>
        /// <param name="parameters">Message box parameters</param>
        /// <param name="marker">Can be used then user always click to button "check to confirm"</param>
        void ShowMessageBox(MessageBoxParameters parameters, string marker = null);

        /// <summary>
        /// Shows a notification built from the given parameters. Unlike ShowMessageBox it takes no
        /// marker.
        /// </summary>
        void ShowNotification(NotificationParameters parameters);
    }
}
