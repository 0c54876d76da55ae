/*
 * Defines a login screen plugin shown centered on screen at a fixed size of 341 by 289, with
 * settings, resizing and window caching turned off. Initialize registers a click handler on the
 * email login button element, and Populate then writes a footer message and a welcome title, both
 * built from the application's branding name. Both steps reach the page through Window.Browser,
 * and each calls its base method first.
 */
using System.Drawing;

using TradingPlatform.PresentationLayer.Plugins;

namespace CustomLoginScreen
{
    public class CustomLoginScreen : Plugin
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "CustomLoginScreen",
                Title = "Login",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.DontRemember,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.ScreenCenter,
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true
                }
            };
        }

        public override Size DefaultSize => new Size(341, 289);

        public override void Initialize()
        {
            base.Initialize();

            // The handler is attached only after base.Initialize has run, because the element is
            // reached through Window.Browser.
            Window.Browser.AddEventHandler("email_login_button", "onclick", OnLoginButtonClick, true, "value");
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // The branding name is read each time Populate runs, so a changed application name
            // shows up on the next populate.
            var footerMessage = "Please enter your email to proceed to " + Application.Instance.BrandingInformation.ApplicationName;
            Window.Browser.UpdateHtml("footer_message", HtmlAction.Update, footerMessage);

            CustomTitle = "Welcome to " + Application.Instance.BrandingInformation.ApplicationName;
            // UpdateTitle follows the assignment so that the new CustomTitle is pushed to the
            // visible header.
            UpdateTitle();
        }

        private void OnLoginButtonClick(string elementId, object args)
        {
        }

        public override void Dispose()
        {
            base.Dispose();
        }
    }
}
