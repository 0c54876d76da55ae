using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.ViewControllers
{
    /// <summary>
    /// The control center's notifications button (its class is not in the sources), written from ControlCenter's calls:
    /// a click opens the notification center; the timer's update shows the unread count the center shares for it.
    /// </summary>
    internal class NotificationCenterButtonViewController : ButtonViewController
    {
        private const string ID_BUTTON = "notifications";

        public NotificationCenterButtonViewController(IHtmlBindable bindedObject)
            : base(bindedObject, ID_BUTTON)
        {
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.Click += this.NotificationCenterButtonViewController_Click;
        }

        public override void Dispose()
        {
            this.Click -= this.NotificationCenterButtonViewController_Click;
            base.Dispose();
        }

        public void Localize() => this.Tooltip = loc._("Notifications center");

        public void AsyncUpdate()
        {
            // The center is a screen the host keeps for the whole run; none yet, nothing unread.
            var center = Application.Instance.Screens?.FirstOrDefault(p => p.Name == "NotificationCenterPlugin");
            int unread = center?.GetSharedPropertyValue("UnreadNotificationCount") as int? ?? 0;
            this.Text = unread > 0 ? unread.ToString() : string.Empty;
        }

        private void NotificationCenterButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "NotificationCenterPlugin" });
        }
    }
}
