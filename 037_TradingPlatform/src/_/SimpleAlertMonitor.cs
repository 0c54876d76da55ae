/*
 * Exposes an alert monitor's message and sound options as flat properties by reading and writing
 * the first matching action in the inherited Actions list. When no such action exists, getters
 * return false or an empty string and setters do nothing, so these properties never add an action.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.AlertMonitors;
using PluginActions = TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace 낙
{
    internal abstract class SimpleAlertMonitor : AlertMonitor, ISimpleAlertMonitor
    {
        /// <inheritdoc/>
        public bool IsSendNotificationEnabled
        {
            // Enabled counts only when the action exists; a missing action reads as disabled.
            get { return TryGetAction<PluginActions.MessageCustomAction>(PluginActions.CustomActionType.Message, out var action) && action.Enabled; }
            // The setters are private, so only this class can change these values through them.
            private set { if (TryGetAction<PluginActions.MessageCustomAction>(PluginActions.CustomActionType.Message, out var action)) action.Enabled = value; }
        }

        /// <inheritdoc/>
        public string NotificationText
        {
            // A missing action yields an empty string, not null.
            get { return TryGetAction<PluginActions.MessageCustomAction>(PluginActions.CustomActionType.Message, out var action) ? action.Text : string.Empty; }
            private set { if (TryGetAction<PluginActions.MessageCustomAction>(PluginActions.CustomActionType.Message, out var action)) action.Text = value; }
        }

        /// <inheritdoc/>
        public bool IsPlaySoundEnabled
        {
            get { return TryGetAction<PluginActions.SoundCustomAction>(PluginActions.CustomActionType.Sound, out var action) && action.Enabled; }
            private set { if (TryGetAction<PluginActions.SoundCustomAction>(PluginActions.CustomActionType.Sound, out var action)) action.Enabled = value; }
        }

        /// <inheritdoc/>
        public string SoundPath
        {
            // SoundPath follows the same empty-string fallback as NotificationText.
            get { return TryGetAction<PluginActions.SoundCustomAction>(PluginActions.CustomActionType.Sound, out var action) ? action.SoundPath : string.Empty; }
            private set { if (TryGetAction<PluginActions.SoundCustomAction>(PluginActions.CustomActionType.Sound, out var action)) action.SoundPath = value; }
        }

        /// <summary>
        /// Finds first <typeparamref name="T"/> in the actions of this alert monitor.
        /// </summary>
        /// <typeparam name="T">Type of the object to search for.</typeparam>
        /// <param name="type">Object type.</param>
        /// <param name="action">Found object.</param>
        /// <returns>True if found, otherwise false.</returns>
        private bool TryGetAction<T>(PluginActions.CustomActionType type, out T action) where T : class, TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.ICustomAction
        {
            action = null;

            // A null Actions list is treated like a list with no match.
            if (Actions == null)
                return false;

            // Only the first action with the given Type is looked at; if it is not a T, the cast
            // gives null and a later action of the same Type is never tried.
            action = Actions.FirstOrDefault(item => item.Type == type) as T;

            return action != null;
        }
    }
}
