/*
 * Child screen for editing a simple alert, with a visible header, no caching and a default size of
 * 490x486. Initialize builds the view model with OnCancel as its cancel callback and a view over
 * the window's browser bound to it. Only then does it call the base Initialize, so ViewModel and
 * View are already set when the base runs.
 */
using System.Drawing;
using AlertsManagerPanel.ViewModel;
using AlertsManagerPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace AlertsManagerPanel
{
    public class SimpleAlertMonitorScreen : AlertMonitorScreen
    {
        public static PluginInfo GetInfo() => new PluginInfo
        {
            Name = "SimpleAlertScreen",
            Title = loc.key("Simple alert edit"),
            TemplateName = "layout.html",
            FolderName = "AlertsManagerPanel",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                CachingBehavior = CachingBehavior.NoCaching,
                PluginType = PluginType.Child,
                HeaderVisible = true,
                WindowDefaultPositionType = NativeWindowDefaultPositionType.RelativeToPluginGroup,
            },
        };

        public override Size DefaultSize => new Size(490, 486);

        public override void Initialize()
        {
            this.ViewModel = new SimpleAlertMonitorViewModel(OnCancel);
            View = new SimpleAlertMonitorView(this.Window.Browser) { BindingContext = this.ViewModel };
            base.Initialize();
        }
    }
}
