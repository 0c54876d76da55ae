/*
 * Shows a screen for editing one copy-trading bot's custom symbol mapping. Initialize creates the
 * view model and a view bound to it inside the window's browser. Populate then fills both from the
 * bot passed as "PARAMETER". The view model closes the window through OnCancel, and Dispose
 * releases the view and view model before the base.
 */
using System.Drawing;
using LocalCopyTradingPanel.ViewModels;
using LocalCopyTradingPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace LocalCopyTradingPanel
{
    public class LocalCopySymbolsMappingScreen : Plugin
    {
        private LocalCopySymbolsMappingViewModel viewModel;
        private LocalCopySymbolsMappingView view;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "LocalCopySymbolsMappingScreen",
                TemplateName = "copyBotSymbolMappingLayout.html",
                FolderName = "LocalCopyTradingPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Singleton,
                    PluginType = PluginType.Custom,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                    ResizeMode = NativeResizeMode.CanResize,
                    ShowInTaskbar = true,
                    AllowCloseButton = true,
                    AllowMaximizeButton = true,
                    AllowsTransparency = false
                }
            };
        }

        public override Size DefaultSize => new Size(this.UnitSize.Width * 2, this.UnitSize.Height * 2);

        public override void Initialize()
        {
            base.Initialize();

            this.viewModel = new LocalCopySymbolsMappingViewModel(closePluginAction: this.OnCancel);
            this.view = new LocalCopySymbolsMappingView(this.Window.Browser) { BindingContext = this.viewModel };
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // With no args, or no LocalCopyTradingBotViewModel under "PARAMETER", the method stops
            // here and leaves the title and contents as they were.
            if(args == null || !args.TryGetValue("PARAMETER", out LocalCopyTradingBotViewModel tradingBot))
                return;

            // For a bot named "Main" the title becomes the localized prefix, a space and "Main".
            this.CustomTitle = TradingPlatform.BusinessLayer.loc._("Symbol custom mapping for") + " " + tradingBot.Name;
            // The view receives the bot's SymbolsMap before the view model is populated with the
            // bot itself.
            this.view.Populate(tradingBot.SymbolsMap);
            this.viewModel.Populate(tradingBot);
        }

        public override void Dispose()
        {
            this.view.Dispose();
            this.viewModel.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Handed to the view model as its close action, so a close requested there counts as a
        /// user close.
        /// </summary>
        private void OnCancel(object obj)
        {
            this.Window.Close(PluginClosingContext.User);
        }

    }
}
