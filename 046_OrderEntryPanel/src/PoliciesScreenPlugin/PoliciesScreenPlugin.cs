/*
 * Shows a consent screen that links to the branding's terms-of-use and privacy-policy pages and
 * asks the user to accept or close the application. Initialize writes the links into the page and
 * binds four buttons, and Localize fills in the texts. Populate starts a 30-second cycle in which
 * the async timer keeps bringing the window to the front. Accept stores true under the
 * IsPrivacyPoliciesAccepted setting and closes the window. When the window closes, the setting is
 * read and, if it is false, the control center is shut without confirmation.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

using System.Diagnostics;
using System.Drawing;

using TradingPlatform.BusinessLayer.Settings.Branding;


namespace PoliciesScreenPlugin
{
    public sealed class PoliciesScreenPlugin : Plugin
    {
        /// <summary>
        /// Settings key shared by AcceptButton_Click, which writes it, and OnWindowClose, which
        /// reads it to decide whether the application keeps running.
        /// </summary>
        private const string SETTING_NAME_IS_PRIVACY_POLICIES_ACCEPTED = "IsPrivacyPoliciesAccepted";

        private ButtonViewController termsOfUseButton;
        private ButtonViewController privacyPolicyButton;
        private ButtonViewController acceptButton;
        private ButtonViewController closeApplicationButton;

        /// <summary>
        /// DateTime.MinValue means the screen has not been populated yet, which keeps OnAsyncTimer
        /// from raising the window; Populate sets the first real time.
        /// </summary>
        private DateTime lastActivationTime;
        /// <summary>
        /// Minimum gap between two BringToFront calls made by OnAsyncTimer.
        /// </summary>
        private readonly TimeSpan activationInterval;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "PoliciesScreenPlugin",
                Title = loc.key("Terms of use"),
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Caching,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Parent,
                    HeaderVisible = true,
                }
            };
        }

        public override Size DefaultSize
        {
            get { return new Size(491, 376); }
        }

        public PoliciesScreenPlugin()
        {
            this.lastActivationTime = DateTime.MinValue;
            this.activationInterval = TimeSpan.FromSeconds(30);
        }

        public override void Initialize()
        {
            base.Initialize();

            // Only links whose URL is set are built. Joining with " & " gives "Terms of Use &
            // Privacy Policy" when both exist, a single link when one exists, and an empty string
            // when none do.
            List<string> links = new List<string>();

            if (Application.Instance.BrandingInformation.TermsOfUseUrl is not null)
            {
                links.Add(GetLinkHtmlTag("terms_of_use", loc._("Terms of Use")));
            }

            if (Application.Instance.BrandingInformation.PrivacePolicyUrl is not null)
            {
                links.Add(GetLinkHtmlTag("privacy_policy", loc._("Privacy Policy")));
            }

            this.Window.Browser.UpdateHtml("links", HtmlAction.UpdateDOM, string.Join(" & ", links));

            // The controllers are created after the links are written, each under the name that
            // GetLinkHtmlTag used for its id. All four are created whether or not their link was
            // added.
            this.termsOfUseButton = new ButtonViewController((IHtmlBindable)this.Window.Browser, "terms_of_use");
            this.termsOfUseButton.Initialize();
            this.termsOfUseButton.Populate();
            this.termsOfUseButton.Click += TermsOfUseButton_Click;

            this.privacyPolicyButton = new ButtonViewController((IHtmlBindable)this.Window.Browser, "privacy_policy");
            this.privacyPolicyButton.Initialize();
            this.privacyPolicyButton.Populate();
            this.privacyPolicyButton.Click += PrivacyPolicyButton_Click;

            this.acceptButton = new ButtonViewController((IHtmlBindable)this.Window.Browser, "accept");
            this.acceptButton.Initialize();
            this.acceptButton.Populate();
            this.acceptButton.Click += AcceptButton_Click;

            this.closeApplicationButton = new ButtonViewController((IHtmlBindable)this.Window.Browser, "closeApp");
            this.closeApplicationButton.Initialize();
            this.closeApplicationButton.Populate();
            this.closeApplicationButton.Click += CloseApplicationButton_Click;
        }

        public override void Localize()
        {
            base.Localize();
            // Localize writes into the button controllers, so it depends on Initialize having
            // created them.
            this.Window.Browser.UpdateHtml("title_message", HtmlAction.UpdateDOM, loc._("Please, pay attention").ToUpper());
            this.Window.Browser.UpdateHtml("message", HtmlAction.UpdateDOM, loc._("Before starting to use this application, you must consent to our"));
            // The footer text carries a <br /> tag and goes through the same UpdateDOM call that
            // delivers the link tags in Initialize.
            this.Window.Browser.UpdateHtml("footer_message", HtmlAction.UpdateDOM, loc._("If you don’t accept the above terms,<br /> you should close this application"));
            this.acceptButton.Text = loc._("Accept & Continue").ToUpper();
            this.closeApplicationButton.Text = loc._("Close application").ToUpper();
        }

        public override void Dispose()
        {
            // Each controller is checked for null, so Dispose also works when Initialize did not
            // run or stopped early; handlers are detached before each controller is disposed.
            if (this.termsOfUseButton is not null)
            {
                this.termsOfUseButton.Click -= TermsOfUseButton_Click;
                this.termsOfUseButton.Dispose();
            }
            if (this.privacyPolicyButton is not null)
            {
                this.privacyPolicyButton.Click -= PrivacyPolicyButton_Click;
                this.privacyPolicyButton.Dispose();
            }
            if (this.acceptButton is not null)
            {
                this.acceptButton.Click -= AcceptButton_Click;
                this.acceptButton.Dispose();
            }
            if (this.closeApplicationButton is not null)
            {
                this.closeApplicationButton.Click -= CloseApplicationButton_Click;
                this.closeApplicationButton.Dispose();
            }
            base.Dispose();
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // Example: after Populate at t=0 s, ticks up to t=30 s do nothing. The first tick past
            // 30 s brings the window forward and restarts the interval from that tick.
            if (this.lastActivationTime != DateTime.MinValue && Core.Instance.TimeUtils.DateTimeUtcNow - this.lastActivationTime > this.activationInterval)
            {
                this.lastActivationTime = Core.Instance.TimeUtils.DateTimeUtcNow;

                // The call is queued through InvokeAsync instead of being made directly from the
                // timer callback; both null checks let the tick pass when there is no window.
                this.Window?.InvokeAsync<bool>(() =>
                {
                    this.Window?.BringToFront();
                    return true;
                });
            }
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // Setting the time here arms OnAsyncTimer and also delays the first forced
            // BringToFront by the full 30-second interval.
            this.lastActivationTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        private void TermsOfUseButton_Click(object sender, EventArgs e)
        {
            this.OpenNewBrowserTab(Application.Instance.BrandingInformation.TermsOfUseUrl);
        }

        private void PrivacyPolicyButton_Click(object sender, EventArgs e)
        {
            this.OpenNewBrowserTab(Application.Instance.BrandingInformation.PrivacePolicyUrl);
        }

        private void AcceptButton_Click(object sender, EventArgs e)
        {
            // The value is saved before the window closes, so OnWindowClose reads true and leaves
            // the application running.
            Application.Instance.Settings.SetSettingValue(SETTING_NAME_IS_PRIVACY_POLICIES_ACCEPTED, true);
            this.Window.InvokeAsync<bool>(() =>
            {
                this.Window.Close();
                return false;
            });
        }

        private void CloseApplicationButton_Click(object sender, EventArgs e)
        {
            // This path stores nothing; whether the application then exits depends on the value
            // OnWindowClose finds in the setting.
            this.Window.InvokeAsync<bool>(() =>
            {
                this.Window.Close();
                return false;
            });
        }

        protected override void OnWindowClose()
        {
            base.OnWindowClose();

            // Only a stored bool is acted on: false shuts the control center, while true or any
            // non-bool value leaves it open.
            if (Application.Instance.Settings.GetSettingValue(SETTING_NAME_IS_PRIVACY_POLICIES_ACCEPTED) is bool isPrivacyPoliciesAccepted)
            {
                if (!isPrivacyPoliciesAccepted)
                {
                    // The close command is sent from a continuation 100 ms later, after
                    // OnWindowClose has returned, and asks for no confirmation.
                    Task.Delay(100).ContinueWith(t => Application.Instance.SendCommand(new ApplicationCommandCloseControlCenter { CloseWithoutConfirmation = true }));
                }
            }
        }

        private void OpenNewBrowserTab(string url)
        {
            // Null or empty URLs are ignored, so a missing branding URL opens nothing.
            if (string.IsNullOrEmpty(url))
            {
                return;
            }

            // With UseShellExecute the URL is handed to the operating system, which opens it with
            // its default handler.
            Process.Start(new ProcessStartInfo
            {
                FileName = url,
                UseShellExecute = true
            });
        }

        private static string GetLinkHtmlTag(string id, string title)
        {
            // The id is the controller name plus ":button", for example "terms_of_use:button",
            // matching the names given to the ButtonViewController instances in Initialize.
            return $@"<a id=""{id}:button"" class=""link"">{title}</a>";
        }
    }
}
