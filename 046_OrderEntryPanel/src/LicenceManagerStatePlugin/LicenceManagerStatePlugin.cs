/*
 * Shows the current state of the licence server connection as a title, a description and one
 * button. Each Populate plays the default alert sound. It then picks texts and button settings
 * from Core.Instance.Licences.State, writes them as inner HTML and refreshes the button
 * controller. When clicked, the button closes the window if connected. If disconnected, it starts
 * a background connection and closes the window without waiting for it.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Command;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

// ReSharper disable InconsistentNaming

namespace LicenceManagerStatePlugin
{
    public sealed class LicenceManagerStatePlugin : Plugin
    {
        private const string HTML_TITLE_ID = "title";
        private const string HTML_DESCRIPTION_ID = "description";
        private const string HTML_LOGINBUTTON_ID = "login";
        private ButtonViewController loginButtonController;

        public static new PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(LicenceManagerStatePlugin),
                Title = "Licenses manager",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.OnClose,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    ResizeMode = NativeResizeMode.Fixed,
                    HeaderVisible = true,
                },
            };
        }

        public override Size DefaultSize => new Size(486, 495);

        public override void Initialize()
        {
            base.Initialize();

            /* Initializing controllers to access views in HTML */
            this.loginButtonController = new ButtonViewController(this.Window.Browser, HTML_LOGINBUTTON_ID);
            this.loginButtonController.Initialize();
            // The handler chooses its action from the connection state at click time, not from the
            // state shown when the window was filled.
            this.loginButtonController.Click += this.BuyLicenceButton_Click;
        }

        #region Lifecycle
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // The sound plays every time the window is populated, whatever the state.
            Application.Instance.SendCommand(new ApplicationCommandPlaySound { SoundName = Sound.DefaultAlert });

            // These defaults remain for any state not handled below: empty texts and a visible
            // button with no text.
            string title = String.Empty;
            string description = String.Empty;
            string loginButtonText = String.Empty;
            bool loginButtonVisibility = true;
            string appName = Core.Instance.BrandingInformation.ApplicationName;

            switch (Core.Instance.Licences.State)
            {
                case ConnectionState.Connecting:
                    // Titles contain <BR> because they are written as inner HTML. The application
                    // name comes from branding.
                    title = "We are logging you<BR>to your " + appName + " account...";
                    description = "Please wait for a while";
                    // While a connect or disconnect is in progress the button is hidden. The click
                    // handler has no case for these states.
                    loginButtonVisibility = false;
                    break;
                case ConnectionState.Disconnecting:
                    title = "We are logging out you<BR>from your " + appName + " account...";
                    description = "Please wait for a while";
                    loginButtonVisibility = false;
                    break;
                case ConnectionState.Connected:
                    title = "You are logged into<BR>the " + appName + " account";
                    description = "Now you can access all features<BR>provided by your license.";
                    loginButtonText = "Close";
                    loginButtonVisibility = true;
                    break;
                case ConnectionState.Disconnected:
                    title = "You are logged out from<BR>the " + appName + " account";
                    // A stored last error text replaces the generic description.
                    if (!String.IsNullOrEmpty(Core.Instance.Licences.LastErrorText))
                    {
                        description = Core.Instance.Licences.LastErrorText;
                    }
                    else
                    {
                        description = "Some features may not be available now.";
                    }

                    loginButtonText = "Login";
                    loginButtonVisibility = true;
                    break;
            }

            this.Window.Browser.UpdateHtml(HTML_TITLE_ID, HtmlAction.InnerHtml, title);
            this.Window.Browser.UpdateHtml(HTML_DESCRIPTION_ID, HtmlAction.InnerHtml, description);

            // Text and visibility are set on the controller first, and Populate then pushes them
            // to the page.
            this.loginButtonController.Text = loginButtonText;
            this.loginButtonController.Visible = loginButtonVisibility;
            this.loginButtonController.Populate();
        }
        #endregion

        public override void Dispose()
        {
            this.loginButtonController.Dispose();
            base.Dispose();
        }

        private void BuyLicenceButton_Click(object sender, EventArgs e)
        {
            switch (Core.Instance.Licences.State)
            {
                case ConnectionState.Connected:
                    this.Window.Close();
                    break;
                case ConnectionState.Disconnected:
                    // The connection runs in the background and the window closes immediately; the
                    // result is not awaited here.
                    Task.Factory.StartNew(() =>
                    {
                        Core.Instance.Licences.ConnectToAuthServer();
                    });

                    this.Window.Close();
                    break;
            }
        }
    }
}
