/*
 * Offers a dialog that lists the versions the host's updates manager reports as available, then
 * starts an update to the one the user picks. Populate fills the drop-down with those versions and
 * preselects the first. It enables the apply button and the drop-down only when the list is not
 * empty. Apply starts UpdateToSpecificVersion on a background task and closes the window, unless
 * the chosen version equals the running one. Cancel only closes the window.
 */
extern alias Host;
using System;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace VersionsManagerPlugin
{
    public sealed class VersionsManagerPlugin : Plugin
    {
        #region Fields
        private ButtonViewController cancelButtonViewController;
        private ButtonViewController applyButtonViewController;
        private DropDownViewController versionDropDownViewController;
        #endregion

        #region Methods
        public static new PluginInfo GetInfo() => new()
        {
            Name = "VersionsManagerPlugin",
            Title = loc.key("Versions manager"),
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                WindowBehavior = NativeWindowBehavior.DoesNotShareFocus,
                CachingBehavior = CachingBehavior.CacheWhenClosed,
                HeaderVisible = true,
                CloseButtonOffsetX = 12
            }
        };

        public override Size DefaultSize => new(256, 175);

        public override void Initialize()
        {
            base.Initialize();

            this.versionDropDownViewController = new DropDownViewController(this.Window.Browser, "version");
            this.versionDropDownViewController.Initialize();

            this.applyButtonViewController = new ButtonViewController(this.Window.Browser, "apply");
            this.applyButtonViewController.Initialize();
            this.applyButtonViewController.Click += this.ApplyButtonViewController_Click;
            this.cancelButtonViewController = new ButtonViewController(this.Window.Browser, "cancel");
            this.cancelButtonViewController.Initialize();
            this.cancelButtonViewController.Click += this.CancelButtonViewController_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Versions come from the UpdatesManager of the Application type in the Host-aliased
            // assembly and are read again on every Populate.
            var versions = Host::TradingPlatform.PresentationLayer.Application.Instance.UpdatesManager.AvailableVersionsForSpecificUpdate;

            this.versionDropDownViewController.Populate();
            this.versionDropDownViewController.Items = versions.Select(x => new ComboItem(x.ToString(), x)).ToList();
            // Preselects the first version, or null when the list is empty.
            this.versionDropDownViewController.SelectedItem = this.versionDropDownViewController.Items.FirstOrDefault();

            this.applyButtonViewController.Populate();
            this.cancelButtonViewController.Populate();

            // The chained assignment gives both controls the same flag, so with no versions the
            // user can neither choose nor apply.
            this.applyButtonViewController.Enabled = this.versionDropDownViewController.Enabled
                = this.versionDropDownViewController.Items.Any();
        }

        public override void Dispose()
        {
            this.versionDropDownViewController.Dispose();
            this.cancelButtonViewController.Dispose();
            this.applyButtonViewController.Dispose();

            base.Dispose();
        }

        private void CancelButtonViewController_Click(object sender, EventArgs e)
        {
            this.Window.Close(PluginClosingContext.UserInitiated);
        }

        private void ApplyButtonViewController_Click(object sender, EventArgs e)
        {
            var selectedVersion = this.versionDropDownViewController.SelectedItem.Value as Version;

            // System.Version compares by value with ==. Picking the running version returns early
            // and leaves the window open.
            if (selectedVersion == Core.Instance.CurrentVersion)
            {
                return;
            }

            // The update runs on a separate task and is not awaited, so the window closes right
            // away.
            Task.Factory.StartNew(() => Host::TradingPlatform.PresentationLayer.Application.Instance.UpdatesManager.UpdateToSpecificVersion(selectedVersion));
            this.Window.Close(PluginClosingContext.UserInitiated);
        }
        #endregion
    }
}
