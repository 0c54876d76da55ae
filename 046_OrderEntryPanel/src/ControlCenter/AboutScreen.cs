extern alias Host;
using System;
using System.Diagnostics;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using Host::TradingPlatform.PresentationLayer;
using Application = Host::TradingPlatform.PresentationLayer.Application;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter
{
    public sealed class AboutScreen : Plugin
    {
        private const string STATE_ID = "state";
        private const string COPYRIGHT_ID = "copyright";
        /// <summary>
        /// Element that holds the download percentage; UpdateInterface clears it in every handled
        /// state and only UpdatesManager_DownloadProgressChanged fills it.
        /// </summary>
        private const string STATE_PERCENT_ID = "state:text";
        private const string VERSION_LATEST_TEXT_ID = "versionLatestText";
        /// <summary>
        /// Passed as the third UpdateHtml argument for the show and hide actions in SetVisibility.
        /// </summary>
        private const string CLASS_NONE = "none";
        private const string CURRENT_VERSION_ID = "currentVersion";
        private const string ROLLBACK_ID = "rollback";
        private const string PROCESS_STATUS_ID = "processStatus";

        private ButtonViewController actionViewController;
        private ButtonViewController rollbackController;
        private ButtonViewController webSiteViewController;
        private ButtonViewController privacyPolicyViewController;
        private ButtonViewController releaseNotesViewController;
        private ButtonViewController poweredByViewController;
        /// <summary>
        /// True only when branding supplies a non-empty release notes URL; it decides whether the
        /// release notes button is shown and also guards that button's click handler.
        /// </summary>
        private bool IsReleaseNotesAvailable => !string.IsNullOrEmpty(Application.Instance.BrandingInformation.ReleaseNotesURL);

        /// <summary>
        /// Static registration data: plugin name and folder, the HTML template the window loads,
        /// and a tab window with full caching and a visible header.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "AboutScreen",
                FolderName = "ControlCenter",
                Title = loc.key("About"),
                TemplateName = "layoutVersions.html",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Tab,
                    CachingBehavior = CachingBehavior.Full,
                    HeaderVisible = true,
                    CloseButtonOffsetX = 12
                }
            };
        }
        
        public override Size DefaultSize => new Size(341, 461);
        
        /// <summary>
        /// Each handled state writes the same five parts: the action button, the process status,
        /// the latest version text, the progress block and the release notes button. This means no
        /// text or visibility from the previous state survives. A state not listed in the switch
        /// leaves those parts unchanged, but the current version is still rewritten. Any exception
        /// is logged and not rethrown, because this method also runs as the StateChanged handler.
        /// </summary>
        private void UpdateInterface()
        {
            try
            {
                switch (Application.Instance.UpdatesManager.State)
                {
                    // Only the "up to date" message is shown; the action button, progress block
                    // and release notes button are hidden.
                    case VersionManagerState.UpToDate:
                        this.actionViewController.Visible = false;

                        this.SetVisibility(PROCESS_STATUS_ID, false);
                        this.SetText(PROCESS_STATUS_ID, string.Empty);

                        this.SetVisibility(VERSION_LATEST_TEXT_ID, true);
                        this.SetText(VERSION_LATEST_TEXT_ID, loc._("Your version is up to date"));

                        this.SetVisibility(STATE_ID, false);
                        this.SetText(STATE_PERCENT_ID, string.Empty);

                        this.releaseNotesViewController.Visible = false;
                        break;
                    // While the check runs, the status text and progress block are shown, with the
                    // percentage blank.
                    case VersionManagerState.WaitForConnection:
                        this.actionViewController.Visible = false;

                        this.SetVisibility(PROCESS_STATUS_ID, true);
                        this.SetText(PROCESS_STATUS_ID, loc._("Checking for updates"));

                        this.SetVisibility(VERSION_LATEST_TEXT_ID, false);
                        this.SetText(VERSION_LATEST_TEXT_ID, string.Empty);

                        this.SetVisibility(STATE_ID, true);
                        this.SetText(STATE_PERCENT_ID, string.Empty);

                        this.releaseNotesViewController.Visible = false;
                        break;
                    // The button label must match the state, because ActionViewControllerClick
                    // starts a download only in this same state.
                    case VersionManagerState.AvailableForDownload:
                        this.actionViewController.Visible = true;
                        this.actionViewController.Text = loc._("DOWNLOAD");

                        this.SetVisibility(PROCESS_STATUS_ID, false);
                        this.SetText(PROCESS_STATUS_ID, string.Empty);

                        this.SetVisibility(VERSION_LATEST_TEXT_ID, true);
                        this.SetText(VERSION_LATEST_TEXT_ID, $"New version {Application.Instance.UpdatesManager.LatestAvailableVersion} is available");

                        this.SetVisibility(STATE_ID, false);
                        this.SetText(STATE_PERCENT_ID, string.Empty);

                        this.releaseNotesViewController.Visible = IsReleaseNotesAvailable;
                        break;
                    // The percentage is cleared on entry to this state and then filled by progress
                    // events as the download runs.
                    case VersionManagerState.WaitForDownload:
                        this.actionViewController.Visible = false;

                        this.SetVisibility(PROCESS_STATUS_ID, true);
                        this.SetText(PROCESS_STATUS_ID, loc._("Downloading"));

                        this.SetVisibility(VERSION_LATEST_TEXT_ID, false);
                        this.SetText(VERSION_LATEST_TEXT_ID, string.Empty);

                        this.SetVisibility(STATE_ID, true);
                        this.SetText(STATE_PERCENT_ID, string.Empty);

                        this.releaseNotesViewController.Visible = IsReleaseNotesAvailable;
                        break;
                    case VersionManagerState.Extracting:
                        this.actionViewController.Visible = false;

                        this.SetVisibility(PROCESS_STATUS_ID, true);
                        this.SetText(PROCESS_STATUS_ID, loc._("Extracting"));

                        this.SetVisibility(VERSION_LATEST_TEXT_ID, false);
                        this.SetText(VERSION_LATEST_TEXT_ID, string.Empty);

                        this.SetVisibility(STATE_ID, true);
                        this.SetText(STATE_PERCENT_ID, string.Empty);

                        this.releaseNotesViewController.Visible = this.IsReleaseNotesAvailable;
                        break;
                    // This message uses CurrentUpdateProcessVersion, not LatestAvailableVersion as
                    // in the download state.
                    case VersionManagerState.ReadyForUpdate:
                        this.actionViewController.Visible = true;
                        this.actionViewController.Text = loc._("UPDATE");

                        this.SetVisibility(PROCESS_STATUS_ID, false);
                        this.SetText(PROCESS_STATUS_ID, string.Empty);

                        this.SetVisibility(VERSION_LATEST_TEXT_ID, true);
                        this.SetText(VERSION_LATEST_TEXT_ID, $"Version {Application.Instance.UpdatesManager.CurrentUpdateProcessVersion} is ready for update");

                        this.SetVisibility(STATE_ID, false);
                        this.SetText(STATE_PERCENT_ID, string.Empty);

                        this.releaseNotesViewController.Visible = this.IsReleaseNotesAvailable;
                        break;
                }

                this.SetText(CURRENT_VERSION_ID, $"{Core.Instance.CurrentVersion}");

                // The update counts as seen only while the window is actually visible;
                // Window_VisibleChangedNative sets the same flag when the window becomes visible
                // later.
                if (this.Window.IsVisibleNative)
                {
                    Application.Instance.UpdatesManager.UserInformedAboutUpdate = true;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Each controller is created for one element id of the window's browser, and its
        /// Initialize is called before a handler or text is attached. Privacy, action and rollback
        /// get no text here; UpdateInterface sets the action label for each state.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            this.webSiteViewController = new ButtonViewController(this.Window.Browser, "web_site");
            this.webSiteViewController.Initialize();
            this.webSiteViewController.Click += this.WebSiteViewController_Click;
            this.webSiteViewController.Text = loc._("Website");

            this.privacyPolicyViewController = new ButtonViewController(this.Window.Browser, "privacy");
            this.privacyPolicyViewController.Initialize();
            this.privacyPolicyViewController.Click += this.PrivacyPolicyViewController_Click;
            
            this.releaseNotesViewController = new ButtonViewController(this.Window.Browser, "releaseNoteURL");
            this.releaseNotesViewController.Initialize();
            this.releaseNotesViewController.Click += this.ReleaseNotesViewController_Click;
            this.releaseNotesViewController.Text = loc._("What's new");

            this.poweredByViewController = new ButtonViewController(this.Window.Browser, "poweredBy");
            this.poweredByViewController.Initialize();
            this.poweredByViewController.Click += this.PoweredByViewController_Click;
            // The powered-by link appears only for gray-label branding.
            this.poweredByViewController.Visible = Application.Instance.BrandingInformation.IsGrayLabel;
            
            this.actionViewController = new ButtonViewController(this.Window.Browser, "button");
            this.actionViewController.Initialize();
            this.actionViewController.Click += this.ActionViewControllerClick;

            this.rollbackController = new ButtonViewController(this.Window.Browser, ROLLBACK_ID);
            this.rollbackController.Initialize();
            this.rollbackController.Click += RollbackController_Click;
            
            // UpdateInterface is attached directly as the StateChanged handler, so it must keep
            // taking no parameters.
            Application.Instance.UpdatesManager.StateChanged += this.UpdateInterface;
            Application.Instance.UpdatesManager.DownloadProgressChanged += this.UpdatesManager_DownloadProgressChanged;

            this.Window.VisibleChangedNative += this.Window_VisibleChangedNative;
        }

        /// <summary>
        /// The action and rollback controllers are populated before UpdateInterface touches the
        /// action button. If the state is UpToDate when the window opens, a new check runs on the
        /// thread pool; any state it reaches is drawn later through StateChanged.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.actionViewController.Populate();
            this.rollbackController.Populate();
            this.SetText(COPYRIGHT_ID, Application.Instance.BrandingInformation.CopyrightDetails);
            
            this.UpdateInterface();

            if (Application.Instance.UpdatesManager.State == VersionManagerState.UpToDate)
            {
                Task.Factory.StartNew(Application.Instance.UpdatesManager.CheckUpdates);
            }
        }

        /// <summary>
        /// The updates manager events are detached first, so no late event reaches a controller
        /// that has been disposed. The null checks make a second Dispose call do nothing; each
        /// controller is unhooked, disposed and cleared before the base class is disposed.
        /// </summary>
        public override void Dispose()
        {
            Application.Instance.UpdatesManager.StateChanged -= this.UpdateInterface;
            Application.Instance.UpdatesManager.DownloadProgressChanged -= this.UpdatesManager_DownloadProgressChanged;

            if (this.webSiteViewController != null)
            {
                this.webSiteViewController.Click -= this.WebSiteViewController_Click;
                this.webSiteViewController.Dispose();
                this.webSiteViewController = null;
            }

            if (this.privacyPolicyViewController != null)
            {
                this.privacyPolicyViewController.Click -= this.PrivacyPolicyViewController_Click;
                this.privacyPolicyViewController.Dispose();
                this.privacyPolicyViewController = null;
            }

            if (this.releaseNotesViewController != null)
            {
                this.releaseNotesViewController.Click -= this.ReleaseNotesViewController_Click;
                this.releaseNotesViewController.Dispose();
                this.releaseNotesViewController = null;
            }

            if (this.poweredByViewController != null)
            {
                this.poweredByViewController.Click -= this.PoweredByViewController_Click;
                this.poweredByViewController.Dispose();
                this.poweredByViewController = null;
            }

            if (this.actionViewController != null)
            {
                this.actionViewController.Click -= this.ActionViewControllerClick;
                this.actionViewController.Dispose();
                this.actionViewController = null;
            }

            if (this.rollbackController != null)
            {
                this.rollbackController.Click -= RollbackController_Click;
                this.rollbackController.Dispose();
                this.rollbackController = null;
            }

            base.Dispose();
        }

        /// <summary>
        /// Enter acts like the action button, but only in the two states where that button is
        /// visible; other keys, and Enter in other states, only reach the base handler.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            base.OnKeyDown(ev);

            if (ev.Key != NativeKey.Enter)
            {
                return;
            }

            if (Application.Instance.UpdatesManager.State == VersionManagerState.AvailableForDownload || 
                Application.Instance.UpdatesManager.State == VersionManagerState.ReadyForUpdate)
            {
                this.ActionViewControllerClick(this.actionViewController, EventArgs.Empty);
            }
        }

        private void Window_VisibleChangedNative(INativeWindow window)
        {
            if (this.Window.IsVisibleNative)
            {
                Application.Instance.UpdatesManager.UserInformedAboutUpdate = true;
            }
        }

        /// <summary>
        /// The state is read at the moment of the click. AvailableForDownload starts
        /// UpdateToSpecificVersion(null) on the thread pool, so the UI thread is not blocked.
        /// ReadyForUpdate asks for confirmation first. Every other state does nothing.
        /// </summary>
        private void ActionViewControllerClick(object sender, EventArgs e)
        {
            switch (Application.Instance.UpdatesManager.State)
            {
                case VersionManagerState.AvailableForDownload:
                    Task.Factory.StartNew(() => Application.Instance.UpdatesManager.UpdateToSpecificVersion(null));
                    break;
                case VersionManagerState.ReadyForUpdate:
                    MessageBoxParameters messageBoxParameters = new MessageBoxParameters
                    {
                        Message = loc._("The application needs to be closed to launch the new version. Would you like to proceed?"),
                        Buttons = MessageBoxButton.Yes | MessageBoxButton.No,
                        Callback = (result) =>
                        {
                            // Any answer other than Yes leaves the update ready and the
                            // application running.
                            if (result != MessageBoxResult.Yes)
                            {
                                return;
                            }
                            
                            Application.Instance.UpdatesManager.ApplyUpdates();
                        }
                    };
                    
                    // The message box is shown with "Update" as its second argument; the callback
                    // above runs once the user answers.
                    Application.Instance.Notifications.ShowMessageBox(messageBoxParameters, "Update");
                    
                    break;
            }
        }

        /// <summary>
        /// Sends an open-plugin command for the versions manager plugin, together with a fixed
        /// marker string.
        /// </summary>
        private static void RollbackController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "VersionsManagerPlugin",
                Marker = "one_is_enough"
            });
        }

        /// <summary>
        /// UseShellExecute is needed so the address opens in the system's default handler; without
        /// it, .NET would try to run the address as an executable file.
        /// </summary>
        private void WebSiteViewController_Click(object sender, EventArgs e)
        {
            Process.Start(new ProcessStartInfo
            {
                FileName = Application.Instance.BrandingInformation.OfficialWebSite, 
                UseShellExecute = true
            });
        }

        private void PrivacyPolicyViewController_Click(object sender, EventArgs e)
        {
            Process.Start(new ProcessStartInfo
            {
                FileName = Application.Instance.BrandingInformation.PrivacePolicyUrl, 
                UseShellExecute = true
            });
        }

        /// <summary>
        /// Opens a fixed address, not one taken from branding information.
        /// </summary>
        private void PoweredByViewController_Click(object sender, EventArgs e)
        {
            Process.Start(new ProcessStartInfo
            {
                FileName = "https://www.platform-vendor.example", 
                UseShellExecute = true
            });
        }

        /// <summary>
        /// The guard repeats the visibility rule, so a click does nothing when branding supplies no
        /// release notes URL.
        /// </summary>
        private void ReleaseNotesViewController_Click(object sender, EventArgs e)
        {
            if (!this.IsReleaseNotesAvailable)
            {
                return;
            }

            Process.Start(new ProcessStartInfo
            {
                FileName = Application.Instance.BrandingInformation.ReleaseNotesURL, 
                UseShellExecute = true
            });
        }

        /// <summary>
        /// The "P2" format multiplies by 100 and keeps two decimals, so 0.4567 becomes 45.67 with a
        /// percent sign placed according to the current culture.
        /// </summary>
        private void UpdatesManager_DownloadProgressChanged(float progress)
        {
            this.SetText(STATE_PERCENT_ID, $"{progress:P2}");
        }

        private void SetVisibility(string elementId, bool visible)
        {
            this.Window.Browser.UpdateHtml(elementId, visible ? HtmlAction.SetVisible : HtmlAction.SetHidden, CLASS_NONE);
        }

        /// <summary>
        /// The text is set as inner HTML, so it is inserted as markup, not as plain text.
        /// </summary>
        private void SetText(string elementId, string text)
        {
            this.Window.Browser.UpdateHtml(elementId, HtmlAction.SetInnerHtml, text);
        }
    }
}
