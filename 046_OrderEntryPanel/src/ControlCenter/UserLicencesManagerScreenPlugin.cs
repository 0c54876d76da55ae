/*
 * Runs the account screen. It shows the logged-in or logged-out panel depending on the licence
 * service's connection state and keeps one LicenceItemViewController per licence key in step with
 * the service's licence list. On each async timer tick, and only while the window is visible, it
 * refreshes the login panels and then reconciles the licence items. The buttons and the link are
 * built in Initialize and populated in Populate. Login and logout are sent to the licence service
 * on background tasks. The account and store buttons open branding URLs in the system's default
 * handler.
 */
namespace ControlCenter
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Drawing;
    using System.Linq;
    using System.Threading.Tasks;

    using Web = System.Web;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Licence;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    public sealed class UserLicencesManagerScreenPlugin : Plugin
    {
        /// <summary>
        /// Element ids of the three panels that are shown or hidden by toggling the "none" class.
        /// </summary>
        private const string HTML_ID_LOGGEDIN_PANEL = "loggedIn_panel";
        private const string HTML_ID_LOGGEDOUT_PANEL = "loggedOut_panel";
        private const string HTML_ID_LICENCES_PANEL = "licences_panel";

        private ButtonViewController loginButtonViewController;
        private ButtonViewController logOutButtonViewController;
        private ButtonViewController manageAccountButtonViewController;
        private ButtonViewController storeButtonViewController;

        private LinkViewController storeLinkViewController;

        /// <summary>
        /// Keyed by LicenceKey. A concurrent map lets entries be removed while its keys are being
        /// enumerated during reconciliation.
        /// </summary>
        private readonly ConcurrentDictionary<string, LicenceItemViewController> licenceItemsViewControllers;

        /// <summary>
        /// Declares a single-instance screen window that loads layoutAccount.html from the
        /// ControlCenter folder and reuses its last size.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new()
            {
                Name = "UserLicencesManagerScreen",
                Title = loc.key("My account"),
                FolderName = "ControlCenter",
                TemplateName = "layoutAccount.html",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Allow,
                    HeaderVisible = true,
                    PluginType = PluginType.Normal,
                    WindowBehavior = NativeWindowBehavior.SingleInstance,
                    ShowInTaskbar = false,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.WorkingArea,
                    WindowDefaultSizeType = NativeWindowDefaultSizeType.Last,
                },
            };
        }

        public override Size DefaultSize => new(255, 500);

        public UserLicencesManagerScreenPlugin()
        {
            this.licenceItemsViewControllers = new ConcurrentDictionary<string, LicenceItemViewController>();
        }

        public override void Initialize()
        {
            base.Initialize();

            this.loginButtonViewController = new(this.Window.Browser, "login");
            this.loginButtonViewController.Initialize();
            this.loginButtonViewController.Click += this.LoginButtonViewController_Click;

            this.logOutButtonViewController = new(this.Window.Browser, "logout");
            this.logOutButtonViewController.Initialize();
            this.logOutButtonViewController.Click += this.LogOutButtonViewController_Click;

            this.manageAccountButtonViewController = new(this.Window.Browser, "manage_account");
            this.manageAccountButtonViewController.Initialize();
            this.manageAccountButtonViewController.Click += this.ManageAccountButtonViewController_Click;

            this.storeButtonViewController = new(this.Window.Browser, "store");
            this.storeButtonViewController.Initialize();
            this.storeButtonViewController.Click += this.StoreButtonViewController_Click;

            this.storeLinkViewController = new(this.Window.Browser, "store_link");
            this.storeLinkViewController.Initialize();
            // The store link and the store button share one handler, so both open the pricing
            // page.
            this.storeLinkViewController.Click += this.StoreButtonViewController_Click;

            // With no pricing page configured, both store controls are hidden, since there would
            // be nothing for them to open.
            if(string.IsNullOrEmpty(Application.Instance.BrandingInformation.PricingPageUrl))
            {
                this.storeButtonViewController.Visible = false;
                this.storeLinkViewController.Visible = false;
            }
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.loginButtonViewController.Populate();
            this.logOutButtonViewController.Populate();
            this.manageAccountButtonViewController.Populate();
            this.storeButtonViewController.Populate();
            this.storeLinkViewController.Populate();
        }

        /// <summary>
        /// Disposes every licence item controller still in the map before clearing it, so each item
        /// also removes its own markup from the page.
        /// </summary>
        public override void Dispose()
        {
            this.loginButtonViewController.Click -= this.LoginButtonViewController_Click;
            this.loginButtonViewController.Dispose();

            this.logOutButtonViewController.Click -= this.LogOutButtonViewController_Click;
            this.logOutButtonViewController.Dispose();

            this.manageAccountButtonViewController.Click -= this.ManageAccountButtonViewController_Click;
            this.manageAccountButtonViewController.Dispose();

            this.storeButtonViewController.Dispose();
            this.storeButtonViewController.Click -= this.StoreButtonViewController_Click;
            
            this.storeLinkViewController.Dispose();
            this.storeLinkViewController.Click -= this.StoreButtonViewController_Click;

            foreach(var vc in this.licenceItemsViewControllers.Values)
                vc.Dispose();

            this.licenceItemsViewControllers.Clear();

            base.Dispose();
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            // Skipping updates while the window is not visible avoids HTML traffic to a page
            // nobody sees.
            if(!this.Window.IsVisibleNative)
                return;

            // Panels are switched first, then the licence items are refreshed inside the licences
            // panel.
            this.UpdateLoginState();
            this.UpdateLicencesState();
        }

        private void UpdateLoginState()
        {
            // Only the Connected state counts as logged in; every other state shows the logged-out
            // panel and hides the licences panel.
            if(TradingPlatform.BusinessLayer.Core.Instance.Licences.State == ConnectionState.Connected)
            {
                this.Window.Browser.UpdateHtml(HTML_ID_LOGGEDOUT_PANEL, HtmlAction.AddClass, "none");
                this.Window.Browser.UpdateHtml(HTML_ID_LOGGEDIN_PANEL, HtmlAction.RemoveClass, "none");
                this.Window.Browser.UpdateHtml(HTML_ID_LICENCES_PANEL, HtmlAction.RemoveClass, "none");

                var ui = TradingPlatform.BusinessLayer.Core.Instance.Licences.CurrentUser;
                // The user name is HTML-encoded before it is written as the account name text.
                this.Window.Browser.UpdateHtml("account_name", HtmlAction.Text, Web.HttpUtility.HtmlEncode(ui.Name));
            }
            else
            {
                this.Window.Browser.UpdateHtml(HTML_ID_LOGGEDOUT_PANEL, HtmlAction.RemoveClass, "none");
                this.Window.Browser.UpdateHtml(HTML_ID_LOGGEDIN_PANEL, HtmlAction.AddClass, "none");
                this.Window.Browser.UpdateHtml(HTML_ID_LICENCES_PANEL, HtmlAction.AddClass, "none");
            }
        }

        /// <summary>
        /// Reconciles the items with the service's list on each tick: it drops controllers whose
        /// key is gone, creates any missing ones, then calls UpdateByItem on every item. Example:
        /// if the keys shown are A and B and the service now reports B and C, A is removed and
        /// disposed, C is created and initialized, and both B and C are updated.
        /// </summary>
        private void UpdateLicencesState()
        {
            IEnumerable<LicenceItem> allItems = TradingPlatform.BusinessLayer.Core.Instance.Licences.AllLicenceItems;

            // Lazy query: it is evaluated while the loop below enumerates the map's keys, which a
            // ConcurrentDictionary allows even as entries are removed.
            var removingViewControllers = this.licenceItemsViewControllers.Keys.Where(x => !allItems.Any(y => y.LicenceKey == x));
            foreach(var removingViewController in removingViewControllers)
            {
                // TryRemove makes sure a controller is disposed only if this call actually took it
                // out of the map.
                if(this.licenceItemsViewControllers.TryRemove(removingViewController, out var vc))
                    vc.Dispose();
            }

            // If two items share a key, both update the same controller, and the later one's data
            // is what stays on screen.
            foreach(var licenceItem in allItems)
            {
                if(!this.licenceItemsViewControllers.TryGetValue(licenceItem.LicenceKey, out var getResult))
                {
                    // A new item is initialized before it is stored and filled, so its button and
                    // event handlers exist before the first UpdateByItem.
                    getResult = new(this.Window.Browser);
                    getResult.Initialize();

                    this.licenceItemsViewControllers[licenceItem.LicenceKey] = getResult;
                }

                getResult.UpdateByItem(licenceItem);
            }
        }

        private void LoginButtonViewController_Click(object sender, EventArgs e)
        {
            // Connecting runs on a background task so the click handler returns at once. Failures
            // are logged and are not rethrown to the UI.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Licences.ConnectToAuthServer();
                }
                catch(Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }
            });
        }

        private void LogOutButtonViewController_Click(object sender, EventArgs e)
        {
            // Disconnecting runs in the background in the same way as login. The next visible
            // timer tick then switches the panels based on the new state.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Licences.Disconnect();
                }
                catch(Exception ex)
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex);
                }
            });
        }

        private void ManageAccountButtonViewController_Click(object sender, EventArgs e)
        {
            var psi = new ProcessStartInfo
            {
                FileName = Application.Instance.BrandingInformation.AccountDashboardUrl,
                UseShellExecute = true
            };
            Process.Start(psi);
        }

        private void StoreButtonViewController_Click(object sender, EventArgs e)
        {
            var psi = new ProcessStartInfo
            {
                FileName = Application.Instance.BrandingInformation.PricingPageUrl,
                UseShellExecute = true
            };
            Process.Start(psi);
        }
    }
}
