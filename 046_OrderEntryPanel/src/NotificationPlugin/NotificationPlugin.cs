/*
 * Shows a small popup with a title, a text and an optional icon, and hides it again after a few
 * timer ticks or on a click. Populate marks the popup open, resets both counters and fills the
 * page elements; OnAsyncTimer counts ticks while it is open and calls CloseNotificationPopup after
 * the fifth one. Closing removes the "close" class and starts a three-tick countdown, after which
 * the window is closed on its own thread unless Populate has reopened it in the meantime.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace NotificationPlugin
{
    /// <summary>
    /// Notification Plugin
    /// </summary>
    public class NotificationPlugin : Plugin
    {
        private const string HTML_ID_NOTIFICATION_BASE = "notification_base";
        private const string CSS_CLASS_CLOSE = "close";
        /// <summary>
        /// Ticks counted while open: ticks 1 to 4 keep the popup, tick 5 hides it.
        /// </summary>
        private const int MAX_TICKS = 4;


        /// <summary>
        /// Advanced only while isOpened is true, because the check at the end of OnAsyncTimer
        /// short-circuits.
        /// </summary>
        private int ticksShowing;
        private bool isOpened;
        /// <summary>
        /// Countdown to the real window close; 0 means no close is pending.
        /// </summary>
        private int tickToClose;

        public override Size DefaultSize
        {
            get { return new Size(260, 160); }
        }

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "NotificationPlugin",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Regular,
                    CachingBehavior = CachingBehavior.KeepAlive,
                    ShowInTaskbar = false,
                    AllowsTransparency = true,
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALWAYS_FULL_REPOPULATE", true }
                },
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            // A click anywhere on the base element hides the popup at once, without waiting for
            // the tick limit.
            Window.Browser.AddEventHandler(HTML_ID_NOTIFICATION_BASE, "onclick", OnWindowClick, true);
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Resetting tickToClose here cancels a countdown left by an earlier close, so a popup
            // reused while it closes stays up.
            isOpened = true;
            ticksShowing = 0;
            tickToClose = 0;
            this.Window.BringToFront();

            // Without NotificationParameters the window is still raised and timed, but its text
            // and class are left unchanged.
            if (!(args is NotificationParameters parameters)) return;

            this.Window.Browser.UpdateHtml("message_top", HtmlAction.InnerHtml, parameters.Title);
            this.Window.Browser.UpdateHtml("message_bottom", HtmlAction.InnerHtml, parameters.Text);

            if (!string.IsNullOrEmpty(parameters.Image))
                this.Window.Browser.UpdateHtml("status_icon", HtmlAction.Src, parameters.Image);

            // The class is attached on open and removed again in CloseNotificationPopup.
            Window.Browser.UpdateHtml(HTML_ID_NOTIFICATION_BASE, HtmlAction.ClassAttachSystem, CSS_CLASS_CLOSE);
        }

        private void OnWindowClick(string elementId, object args)
        {
            CloseNotificationPopup();
        }   

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // This runs before the tick check, so on the tick that calls CloseNotificationPopup
            // the countdown is not yet decremented: it reaches 0 on the third tick after that.
            if (tickToClose > 0)
            {
                tickToClose--;
                if (tickToClose == 0)
                    Window.InvokeAsync(() =>
                    {
                        // Re-checked on the window thread, because a Populate between the tick and
                        // this call sets isOpened again.
                        if (!isOpened) 
                            Window.Close();
                        return false;
                    });
            }

            // ++ticksShowing runs only when open; with MAX_TICKS 4, tick counts 1 to 4 return and
            // count 5 falls through.
            if (!isOpened || ++ticksShowing <= MAX_TICKS) 
                return;

            CloseNotificationPopup();
        }

        private void CloseNotificationPopup()
        {
            Window.Browser.UpdateHtml(HTML_ID_NOTIFICATION_BASE, HtmlAction.ClassRemoveSystem, CSS_CLASS_CLOSE);
            ticksShowing = 0;
            isOpened = false;
            // Three ticks of grace pass between hiding the content and closing the window.
            tickToClose = 3;
        }
    }

}
