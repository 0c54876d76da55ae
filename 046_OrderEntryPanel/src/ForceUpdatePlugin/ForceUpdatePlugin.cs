extern alias Host;
using System;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using Host::TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Application = Host::TradingPlatform.PresentationLayer.Application;

namespace ForceUpdatePlugin
{
    /// <summary>
    /// A plugin that forces an update of the application, displaying relevant UI elements and handling version updates.
    /// </summary>
    public sealed class ForceUpdatePlugin : Plugin
    {
        #region Private fields

        /// <summary>
        /// Controls the title label displayed in the update UI.
        /// </summary>
        private LabelViewController titleLabelViewController;

        /// <summary>
        /// Controls the caption label displayed in the update UI.
        /// </summary>
        private LabelViewController captionLabelViewController;

        /// <summary>
        /// Manages the "Cancel" button in the update UI.
        /// </summary>
        private ButtonViewController cancelButtonViewController;

        /// <summary>
        /// Manages the "Apply" button in the update UI.
        /// </summary>
        private ButtonViewController applyButtonViewController;

        #endregion

        #region Overrides

        /// <summary>
        /// Gets the plugin information and configuration.
        /// </summary>
        /// <returns>A <see cref="PluginInfo"/> object containing the plugin's name and window parameters.</returns>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "ForceUpdatePlugin",
                Title = loc.key("Force update"),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Dialog,
                    CachingBehavior = CachingBehavior.Share,
                    HeaderVisible = true,
                    CloseButtonOffsetX = 12
                }
            };
        }

        /// <summary>
        /// Gets the default size of the plugin window.
        /// </summary>
        public override Size DefaultSize
        {
            get
            {
                return new Size(251, 341);
            }
        }

        /// <summary>
        /// Initializes the plugin, setting up UI controls and event handlers.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            titleLabelViewController = new LabelViewController(Window.Browser, "title_text");
            titleLabelViewController.Initialize();

            captionLabelViewController = new LabelViewController(Window.Browser, "caption_text");
            captionLabelViewController.Initialize();

            applyButtonViewController = new ButtonViewController(Window.Browser, "apply");
            applyButtonViewController.Initialize();
            // Clicking Apply starts the update and subscribes to state changes, and
            // UpdateInterface then drives the rest of the flow.
            applyButtonViewController.Click += this.ApplyButtonViewController_Click;

            cancelButtonViewController = new ButtonViewController(Window.Browser, "cancel");
            cancelButtonViewController.Initialize();
            cancelButtonViewController.Click += this.CancelButtonViewController_Click;

            // Any native visibility change, including closing the dialog, exits the whole
            // application, so the update cannot be skipped.
            this.Window.VisibleChangedNative += this.Window_VisibleChangedNative;
        }

        /// <summary>
        /// Populates the UI with initial data and updates the interface based on the current state.
        /// </summary>
        /// <param name="args">Optional plugin parameters.</param>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            titleLabelViewController.Populate();
            captionLabelViewController.Populate();
            applyButtonViewController.Populate();
            cancelButtonViewController.Populate();

            this.UpdateInterface();
        }

        /// <summary>
        /// Cleans up resources and unsubscribes from events when the plugin is disposed.
        /// </summary>
        public override void Dispose()
        {
            this.cancelButtonViewController.Dispose();
            this.applyButtonViewController.Dispose();
            this.titleLabelViewController.Dispose();
            this.captionLabelViewController.Dispose();

            this.Window.VisibleChangedNative -= this.Window_VisibleChangedNative;
            // These unsubscribes are harmless if Apply was never pressed, because removing a
            // handler that was never added has no effect.
            Application.Instance.UpdatesManager.StateChanged -= this.UpdateInterface;
            Application.Instance.UpdatesManager.DownloadProgressChanged -= UpdatesManager_DownloadProgressChanged;

            base.Dispose();
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Handles the "Cancel" button click event by exiting the application.
        /// </summary>
        /// <param name="sender">The event source.</param>
        /// <param name="e">Event arguments.</param>
        private void CancelButtonViewController_Click(object sender, EventArgs e)
        {
            // Cancel quits the terminal outright, because the dialog offers no way to keep running
            // without updating.
            Environment.Exit(0);
        }

        /// <summary>
        /// Handles the "Apply" button click event by disabling UI controls, subscribing to update events,
        /// and initiating an update process asynchronously.
        /// </summary>
        /// <param name="sender">The event source.</param>
        /// <param name="e">Event arguments.</param>
        private void ApplyButtonViewController_Click(object sender, EventArgs e)
        {
            applyButtonViewController.Enabled = false;
            cancelButtonViewController.Enabled = false;

            // The window's close control is hidden so the user cannot close the window mid-update,
            // which would trigger Environment.Exit through the visibility handler.
            ControlBoxVisible = false;

            // This subscription is made only here, so the dialog reacts to state changes only
            // after Apply has been pressed.
            Application.Instance.UpdatesManager.StateChanged += this.UpdateInterface;

            // The update runs on a background task so the UI thread stays responsive while
            // progress events arrive.
            Task.Factory.StartNew(() =>
            {
                Application.Instance.UpdatesManager.UpdateToSpecificVersion();
            });
        }

        /// <summary>
        /// Handles the native window visibility change by exiting the application.
        /// </summary>
        /// <param name="obj">The native window.</param>
        private void Window_VisibleChangedNative(INativeWindow obj)
        {
            Environment.Exit(0);
        }

        /// <summary>
        /// Updates the user interface based on the current state of the application's update manager,
        /// including text displays and control enablement.
        /// </summary>
        private void UpdateInterface()
        {
            // An out-of-support caption takes priority over every update state and leaves Apply
            // disabled, so no update can be started from this screen.
            if (!string.IsNullOrEmpty(Application.Instance.UpdatesManager.OutOfSupportCaption))
            {
                titleLabelViewController.Text = loc._("Out of support");
                captionLabelViewController.Text = Application.Instance.UpdatesManager.OutOfSupportCaption;

                applyButtonViewController.Enabled = false;

                return;
            }

            switch (Application.Instance.UpdatesManager.State)
            {
                case VersionManagerState.UpdateDetected:
                {
                    titleLabelViewController.Text = loc._("Downloading update...");
                    captionLabelViewController.Text = loc._("The application will automatically restart when the update is complete.");
                    // If UpdateDetected is raised more than once, this adds the progress handler
                    // again, and each duplicate reports progress once more.
                    Application.Instance.UpdatesManager.DownloadProgressChanged += UpdatesManager_DownloadProgressChanged;
                    break;
                }
                    
                case VersionManagerState.ExtractionStarted:
                {
                    titleLabelViewController.Text = loc._("Extracting...");
                    break;
                }      

                case VersionManagerState.ExtractionCompleted:
                {
                    // Handlers are detached before ApplyUpdates so no further UI updates reach
                    // this dialog while the application restarts.
                    Task.Factory.StartNew(() =>
                    {
                        Application.Instance.UpdatesManager.StateChanged -= this.UpdateInterface;
                        Application.Instance.UpdatesManager.DownloadProgressChanged -= UpdatesManager_DownloadProgressChanged;
                        Application.Instance.UpdatesManager.ApplyUpdates();
                    });
                    break;
                }

                // Both Unknown and any unlisted state fall back to the initial prompt and
                // re-enable Apply.
                case VersionManagerState.Unknown:
                default:
                {
                    titleLabelViewController.Text = loc._("An update is required");
                    captionLabelViewController.Text = loc._("Your terminal is out of date and may not function correctly. Updating now is strongly recommended. Press 'Update' to proceed or 'Close' to exit.");
                    applyButtonViewController.Enabled = true;
                    break;
                }
            }
        }

        /// <summary>
        /// Updates the UI title with the percentage of download progress on the update.
        /// </summary>
        /// <param name="progress">The fractional progress (0.0 to 1.0) of the update download.</param>
        private void UpdatesManager_DownloadProgressChanged(float progress)
        {
            // The P2 format multiplies by 100, so a progress of 0.4567 is shown as "45.67 %", with
            // the exact spacing depending on culture.
            titleLabelViewController.Text = $"Downloading update {progress:P2}";
        }

        #endregion
    }
}
