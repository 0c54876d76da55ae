/*
 * Shows a single topmost window that collects alert messages. Each Populate call with
 * MessageBoxParameters appends a list item from the "messageListItem" template, records the text,
 * updates the counter label and plays the default alert sound. Hiding the window empties both the
 * rendered list and the recorded messages, so the next alert starts the count again at one. Escape
 * or the close button closes the window.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace AlertMessageBoxScreenPlugin
{
    public class AlertsScreenPlugin : Plugin, ILocalizable
    {
        /// <summary>
        /// Only its count is used, to phrase the counter label, and it is cleared whenever the
        /// window is hidden.
        /// </summary>
        private readonly List<string> currentMessages = new List<string>();
        /// <summary>
        /// Static and never reset, so element ids stay unique across all instances and across
        /// clears of the list.
        /// </summary>
        private static int messageID = 0;
        private ButtonViewController closeButtonController;
        private LabelViewController countlabelController;

        public override Size DefaultSize => new Size(400, 240);
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "AlertsScreenPlugin",
                Title = loc.key("Alerts"),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.SingleWindow,
                    CachingBehavior = CachingBehavior.OnceForSingleWindow,
                    Topmost = true,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.OwnerCenter,
                    CloseButtonOffsetX = 12
                }
            };
        }
        public override void Initialize()
        {
            base.Initialize();

            this.Window.VisibleChangedNative += Window_VisibleChangedNative;

            this.closeButtonController = new ButtonViewController(this.Window.Browser, "close");
            this.closeButtonController.Initialize();
            this.closeButtonController.Click += this.CloseButton_Click;

            this.countlabelController = new LabelViewController(this.Window.Browser, "count");
            this.countlabelController.Initialize();
        }

        private void Window_VisibleChangedNative(INativeWindow obj)
        {
            if (!obj.IsVisibleNative)
            {
                this.Window.Browser.UpdateHtml("messageList", HtmlAction.InnerHTML, string.Empty);
                this.currentMessages.Clear();
            }
        }

        private void CloseButton_Click(object sender, System.EventArgs e)
        {
            this.Window.Close();
        }

        public override void Populate(PluginParameters args = null)
        {
            // Null or any other parameter type is ignored.
            if (args is MessageBoxParameters messageBoxParameters)
            {
                var message = messageBoxParameters.Message;
                // The first alert gets "messID0", and the ":text" suffix addresses the text
                // element inside that inserted item.
                string messageId = $"messID{AlertsScreenPlugin.messageID++}";
                this.Window.Browser.InsertTemplate("messageListItem", messageId, null, HtmlInsertPosition.BeforeEnd);
                this.Window.Browser.UpdateHtml($"{messageId}:text", HtmlAction.InnerHTML, message);
                this.currentMessages.Add(message);
                // One message gives the singular wording; two or more show the count, e.g. "You
                // have 3 new alerts".
                if (this.currentMessages.Count > 1)
                    this.countlabelController.Text = $"You have {this.currentMessages.Count} new alerts";
                else
                    this.countlabelController.Text = "You have new alert";

                Application.Instance.SendCommand(new ApplicationCommandPlaySound { SoundName = Sound.DefaultAlert });

            }
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Escape closes the window and marks the key handled; every other key is passed to the
            // base handler.
            if (ev.Key == NativeKey.Escape)
            {
                this.Window.Close();
                ev.Handled = true;
            }
            else
            {
                base.OnKeyDown(ev);
            }
        }

        public override void Localize()
        {
            base.Localize();

            // Skips the button text when Initialize has not yet created the button.
            if (this.closeButtonController != null)
                this.closeButtonController.Text = loc._("Close");
        }
    }
}
