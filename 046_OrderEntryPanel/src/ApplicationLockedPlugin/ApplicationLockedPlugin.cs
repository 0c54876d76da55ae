/*
 * Presents a lock screen that asks for a PIN before the platform can be used again, or lets the
 * user exit the platform. Populate takes an unlock callback and an optional prefill text from the
 * parameters, then focuses the PIN box. TryUnlock, reached from the button or the Enter key,
 * compares the trimmed input with the "ApplicationLockPIN" setting. On a match it runs the
 * callback and closes the window with the Security context. The closing handler cancels every
 * close with any other context.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ApplicationLockedPlugin
{
    public class ApplicationLockedPlugin : Plugin
    {
        private const string ID_TEXT_BOX = "textBox";
        private const string ID_UNLOCK_BUTTON = "unlock";
        private const string ID_EXIT_BUTTON = "exit";

        private TextBoxViewController pinTextBoxController;
        private ButtonViewController unlockButton, exitApplicationButton;
        private Action onUnlockHandler;

        public override Size DefaultSize => new Size(341, 198);

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "ApplicationLockedPlugin",
                Title = loc.key("Application locked"),

                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Off,
                    PluginType = PluginType.Alert,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true,
                    ShowInTaskbar = true,
                    AllowCloseButton = false
                },
            };
        }

        public override void Initialize()
        {
            base.Initialize();

            this.pinTextBoxController = new TextBoxViewController(this.Window.Browser, ID_TEXT_BOX, true);
            this.pinTextBoxController.Initialize();

            this.unlockButton = new ButtonViewController(this.Window.Browser, ID_UNLOCK_BUTTON);
            this.unlockButton.Initialize();
            this.unlockButton.Click += this.UnlockButton_Click;

            this.exitApplicationButton = new ButtonViewController(this.Window.Browser, ID_EXIT_BUTTON);
            this.exitApplicationButton.Initialize();
            this.exitApplicationButton.Click += this.ExitApplicationButton_Click;

            this.Window.ClosingNative += this.Window_ClosingNative;
        }

        /// <summary>
        /// TryUnlock is the only place in this code that closes the window with the Security
        /// context.
        /// </summary>
        private void Window_ClosingNative(NativeCancelEventArgs obj)
        {
            if (obj.Context != PluginClosingContext.Security)
                obj.Cancel = true;
        }

        private void ExitApplicationButton_Click(object sender, EventArgs e)
        {
            this.Window.InvokeAsync(() =>
            {
                Application.Instance.SendCommand(new ApplicationCommandExitApplication());
                return true;
            });
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // With null args, or no such parameter, the handler stays null, and TryUnlock
            // tolerates that through the null-conditional call.
            this.onUnlockHandler = args?.GetParam("OnUnlockHandler") as Action;

            this.pinTextBoxController.Populate();
            // Prefills the box with the "PARAMETER" value, or leaves it null when the value is
            // absent.
            this.pinTextBoxController.Text = args?.GetParam("PARAMETER")?.ToString();
            this.pinTextBoxController.Focus();

            this.unlockButton.Populate();
            this.exitApplicationButton.Populate();
        }

        public override void Localize()
        {
            base.Localize();

            this.Window.Browser.UpdateHtml("window_title_text", HtmlAction.InnerHTML, loc._("Application is locked"));
            this.Window.Browser.UpdateHtml("enter_pin:label", HtmlAction.InnerHTML, loc._("Enter PIN:"));
            this.Window.Browser.UpdateHtml("warning:label", HtmlAction.InnerHTML, loc._("Platform was locked due to inactivity. Please enter the security PIN code to continue your work."));

            this.unlockButton.Text = loc._("Unlock").ToUpper();
            this.exitApplicationButton.Text = loc._("Exit platform").ToUpper();
        }

        private void UnlockButton_Click(object sender, EventArgs e)
        {
            this.TryUnlock();
        }

        private void TryUnlock()
        {
            try
            {
                // Surrounding whitespace is ignored, and null text stays null so the emptiness
                // check below catches it.
                string enteredPinCode = this.pinTextBoxController.Text?.Trim();

                if (string.IsNullOrEmpty(enteredPinCode))
                {
                    Application.Instance.Notifications.ShowError("Enter PIN value");
                    return;
                }

                var storedPinCode = Application.Instance.Settings.GetSettingValue("ApplicationLockPIN") as string;

                // When no PIN is stored (null or empty setting), any non-empty input unlocks;
                // otherwise the match must be exact and case-sensitive.
                if (string.IsNullOrEmpty(storedPinCode) || enteredPinCode == storedPinCode)
                {
                    // The callback runs before the window closes.
                    this.onUnlockHandler?.InvokeSafely();
                    this.Window.Close(PluginClosingContext.Security);
                }
                else
                {
                    Application.Instance.Notifications.ShowError("PIN is incorrect");
                }
            }
            catch (Exception exception)
            {
                // Exceptions are logged and swallowed, leaving the window open and locked.
                Core.Instance.Loggers.Log(exception);
            }
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // Enter takes the same path as the unlock button, and no key is passed on to the base
            // handler.
            if (ev.Key == NativeKey.Enter)
            {
                this.TryUnlock();
            }
        }
    }
}
