using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.ViewControllers
{
    /// <summary>
    /// The control center's notifications button (its class is not in the sources), written from ControlCenter's calls:
    /// a click opens the notification center. The core keeps no deal tickets to count (it writes them to the log), so
    /// the timer's update has nothing to mark.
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
        }

        private void NotificationCenterButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "NotificationCenterPlugin" });
        }
    }
}
