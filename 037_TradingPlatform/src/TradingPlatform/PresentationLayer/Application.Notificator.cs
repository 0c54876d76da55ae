/*
 * Routes message boxes and notifications through open-plugin commands. Both public methods hand
 * their parameters to InvokePluginCommand. InvokePluginCommand wraps them, with an optional
 * marker, in ApplicationCommandOpenPlugin and sends it, logging any exception instead of throwing.
 */
using System;

// ReSharper disable once CheckNamespace

namespace TradingPlatform.PresentationLayer
{
    using BusinessLayer;
    using Plugins;

    public partial class Application : INotificator
    {
        #region Methods

        /// <summary>
        /// Отображает диалоговое окно
        /// </summary>
        /// <param name="parameters">Параметры для окна</param>
        /// <param name="marker"></param>
        public void ShowMessageBox(MessageBoxParameters parameters, string marker = null)
        {
            // The message box plugin is opened by a fixed command name, and the marker is
            // forwarded unchanged.
            this.InvokePluginCommand("ApplicationCommandOpenPlugin.MessageBox", parameters, marker);
        }

        /// <summary>
        /// Отображает уведомление
        /// </summary>
        /// <param name="parameters">Параметры для окна</param>
        public void ShowNotification(NotificationParameters parameters)
        {
            // Notifications use the notification panel name and never carry a marker.
            this.InvokePluginCommand(Constants.NotificationPanelName, parameters);
        }

        private void InvokePluginCommand(string command, PluginParameters parameters, string marker = null)
        {
            try
            {
                this.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = command,
                    Parameters = parameters,
                    Marker = marker
                });
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        #endregion
    }
}
