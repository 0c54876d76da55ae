/*
 * Hosts the themes editor as a native window that is cached as a singleton, opens centred and may
 * be created manually. Initialize builds the view model, gives it a close callback, binds a view
 * over the window's browser to that view model and hooks the window's native hiding event.
 * Populate and Localize only forward to the view model and the view, so Initialize must run before
 * either of them. When the window is about to hide while there are unsaved changes, the hide is
 * cancelled and the user is asked to confirm. Only a Yes answer lets the view model clean up and
 * the window hide.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace ThemesManagerScreen
{
    public class ThemesManagerScreen : Plugin
    {
        private ThemesManagerViewModel viewModel;
        private ThemesManagerView view;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "ThemesManagerScreen",
                Title = loc.key("Themes editor"),
                ShortName = "ThE",
                TemplateName = "layout.html",
                Group = PluginGroup.System | PluginGroup.Financial,
                FolderName = "ThemesManagerScreen",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Singleton,
                    PluginType = PluginType.Native,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.Center
                },
                CustomProperties = new Dictionary<string, object>
                {
                    {"ALLOW_MANUAL_CREATION", true}
                }
            };
        }

        public override Size DefaultSize => new Size(490, 486);

        public override void Initialize()
        {
            base.Initialize();

            // The view model gets OnClose as its close action, so it can close the window, and
            // that close is marked as a user close.
            this.viewModel = new ThemesManagerViewModel(this.OnClose);
            this.view = new ThemesManagerView(this.Window.Browser)
            {
                BindingContext = this.viewModel
            };

            // Hooking the hiding event puts the unsaved-changes check in front of the window
            // hiding.
            this.Window.HidingNative += this.WindowOnHidingNative;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.viewModel.Populate();
        }

        public override void Localize()
        {
            base.Localize();

            this.view.Localize();
        }

        private void OnClose(object obj)
        {
            this.Window.Close(PluginClosingContext.User);
        }

        private void WindowOnHidingNative(NativeCancelEventArgs e)
        {
            if (!this.viewModel.IsAnyChanges)
            {
                // With no changes to lose, the view model is told about the hide and the hide goes
                // ahead without being cancelled.
                this.viewModel.OnWindowHide();
                return;
            }
            
            // Cancelling first keeps the window open while the confirmation is pending, and the
            // callback then hides it itself.
            e.Cancel = true;
            
            Application.Instance.Notifications.ShowConfirmation(
                loc._("Are you sure you want close? (All your changes will be discarded)"), result =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        // not invoking OnClose for being able to close this window programmatically (i.e from Macros)
                        this.viewModel.OnWindowHide();
                        // The hide goes through Window.Invoke because it runs from inside the
                        // confirmation callback.
                        this.Window.Invoke(() => this.Window.Hide());
                    }
                });
        }
    }
}
