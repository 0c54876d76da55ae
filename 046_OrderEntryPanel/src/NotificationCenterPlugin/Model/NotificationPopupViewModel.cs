/*
 * Extends NotificationViewModelBase with background and text colours that can only be set during
 * object initialization.
 */
using System.Drawing;

namespace NotificationCenterPlugin.Model
{
    internal sealed class NotificationPopupViewModel : NotificationViewModelBase
    {
        public Color BackgroundColour { get; init; }

        public Color TextColour { get; init; }
    }
}
