/*
 * View-model for one notification, adding ticket state, accent colour and category id to the
 * shared fields.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace NotificationCenterPlugin.Model
{
    internal sealed class NotificationViewModel : NotificationViewModelBase
    {
        public DealTicketState State { get; set; }
        public Color AccentColour { get; set; }
        public string CategoryId { get; init; }
    }
}
