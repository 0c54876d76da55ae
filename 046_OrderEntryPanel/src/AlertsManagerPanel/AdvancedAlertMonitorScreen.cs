/*
 * Plugin screen for the advanced alert edit, shown as a resizable, centered window with its own
 * HTML layout and cached until the plugin closes. It reuses the base alert monitor screen
 * behaviour and supplies only its own view model and view.
 */
using AlertsManagerPanel.Views;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace AlertsManagerPanel
{
    public class AdvancedAlertMonitorScreen : AlertMonitorScreen
    {
        #region STATIC

        public static PluginInfo GetInfo()
        {
            return new()
            {
                Name = "AdvancedAlertScreen",
                Title = loc.key("Advanced alert edit"),
                TemplateName = "layout_advanced.html",
                FolderName = nameof(AlertsManagerPanel),
                WindowParameters = new(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.UntilPluginClose,
                    PluginType = PluginType.ResizebleWindow,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterParent
                }
            };
        }

        #endregion

        public override void Initialize()
        {
            this.ViewModel = new ViewModel.AdvancedAlertMonitorViewModel(this.OnCancel);
            this.View = new AdvancedAlertMonitorView(this.Window.Browser) { BindingContext = this.ViewModel };

            // Must run last: the base Initialize starts the timer whose callback calls
            // ViewModel.UpdateDescription, so ViewModel and View have to exist first.
            base.Initialize();
        }
    }
}
