/*
 * Shows a licence error screen. Populate fills the error text and an optional rule description
 * from the plugin parameters. The buy button opens the pricing page, and the login link starts a
 * connection to the licence server. Initialize must run first, because Populate, the timer and
 * Dispose all use the two controllers it creates. On each async timer tick, the login link and its
 * footer are shown only while the licence connection is disconnected.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

// ReSharper disable InconsistentNaming

namespace LicenceErrorScreenPlugin
{
    public sealed class LicenceErrorScreenPlugin : Plugin
    {
        /// <summary>
        /// This element is toggled with NONE_CSS_CLASS. The class is added when no rule id is given
        /// and removed when one is given.
        /// </summary>
        private const string LICENCE_RULE_DESCRIPTION_HTML_ID = "licence_rule_description";
        private const string NONE_CSS_CLASS = "none";
        private ButtonViewController buyLicenceButton;
        private LinkViewController loginLink;

        public static new PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = nameof(LicenceErrorScreenPlugin),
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
            this.buyLicenceButton = new ButtonViewController(this.Window.Browser, "buy_licence");
            this.buyLicenceButton.Initialize();
            this.buyLicenceButton.Click += this.BuyLicenceButton_Click;

            this.loginLink = new LinkViewController(this.Window.Browser, "login_link");
            this.loginLink.Initialize();
            this.loginLink.Click += this.LoginLink_Click;
        }

        #region Lifecycle
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // With no parameters, the HTML text from an earlier Populate is left as it was, and
            // only the two controllers are repopulated.
            if (args != null)
            {
                string licenceErrorText = args.GetParam("LicenceError") as string;
                // A missing or non-string error parameter leaves the earlier error text in place.
                if (licenceErrorText != null)
                    this.Window.Browser.UpdateHtml("licence_error_text", HtmlAction.InnerHtml, licenceErrorText);

                string licenceRuleId = args.GetParam("LicenceRuleId") as string;
                // A null or empty rule id hides the description block. Otherwise the block is
                // shown and filled with the description that CoreLicenceKeys returns for that id.
                if (licenceRuleId != null && !string.IsNullOrEmpty(licenceRuleId))
                {
                    this.Window.Browser.UpdateHtml(LICENCE_RULE_DESCRIPTION_HTML_ID, HtmlAction.RemoveClass, NONE_CSS_CLASS);
                    this.Window.Browser.UpdateHtml(LICENCE_RULE_DESCRIPTION_HTML_ID, HtmlAction.InnerHtml, CoreLicenceKeys.GetRuleDescription(licenceRuleId));
                }
                else
                {
                    this.Window.Browser.UpdateHtml(LICENCE_RULE_DESCRIPTION_HTML_ID, HtmlAction.AddClass, NONE_CSS_CLASS);
                }
            }

            this.buyLicenceButton.Populate();
            this.loginLink.Populate();
        }
        #endregion

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            
            /* Check Terminal logged in */
            bool visibility = Core.Instance.Licences.State == ConnectionState.Disconnected;
            // The result is compared with the link's current Visible flag, so the HTML is touched
            // only when the connection state flips, not on every tick.
            if (visibility != this.loginLink.Visible)
            {
                this.loginLink.Visible = visibility;
                // The footer class follows the link: it is removed when the link becomes visible
                // and added when the link is hidden.
                this.Window.Browser.UpdateHtml("login_footer", visibility ? HtmlAction.RemoveClass : HtmlAction.AddClass, NONE_CSS_CLASS);
            }
        }

        
        public override void Dispose()
        {
            // Both controllers are disposed before the base plugin.
            this.buyLicenceButton.Dispose();
            this.loginLink.Dispose();
            base.Dispose();
        }

        private void LoginLink_Click(object sender, EventArgs e)
        {
            // Connecting runs on a background task, so the click handler returns at once. Nothing
            // observes the task, so failures are caught and logged inside it.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    Core.Instance.Licences.ConnectToAuthServer();
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            });
        }

        private void BuyLicenceButton_Click(object sender, EventArgs e)
        {
            // The pricing page URL comes from the application branding and opens in the external
            // browser, not inside this window.
            string url = Application.Instance.BrandingInformation.PricingPageUrl;
            Application.Instance.Environment.OpenInExternalBrowser(url);
        }
    }
}
