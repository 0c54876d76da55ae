/*
 * Shows the screen for creating or editing a copy-trading bot. Populate reads the title, the bot
 * and a save callback from the parameters. It then wires the view model so that saving calls that
 * callback and closes the window. Hiding the window clears the view model, so the next Populate
 * starts from a cleared state.
 */
using System;
using System.Drawing;
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.ViewModels;
using LocalCopyTradingPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace LocalCopyTradingPanel
{
    public class LocalCopyTradingBotScreen : Plugin
    {
        private LocalCopyTradingBotViewModel viewModel;
        private LocalCopyTradingBotView view;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "LocalCopyTradingBotScreen",
                TemplateName = "newCopyBotLayout.html",
                FolderName = "LocalCopyTradingPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.StaticMarker,
                    PluginType = PluginType.Custom,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen
                }
            };
        }

        /// <summary>
        /// Fixed at 572 by 615 rather than derived from UnitSize like the other screens.
        /// </summary>
        public override Size DefaultSize => new Size(572, 615);

        public override void Initialize()
        {
            base.Initialize();

            this.viewModel = new LocalCopyTradingBotViewModel(this.OnCancel);
            this.view = new LocalCopyTradingBotView(this.Window.Browser) { BindingContext = this.viewModel };

            this.Window.VisibleChangedNative += WindowOnVisibleChangedNative;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // With null args all three values are null, so the title is cleared, no callback is
            // set and the view model is populated with a null bot.
            this.CustomTitle = args?.GetValue<string>("TITLE");
            LocalCopyTradingBot tradingBot = args?.GetValue<LocalCopyTradingBot>("PARAMETER");
            Action<LocalCopyTradingBot> onSaveCallback = args?.GetValue<Action<LocalCopyTradingBot>>("CALLBACK");

            // Replaced on every Populate, so a save reports to the latest caller. With a null
            // callback, saving still closes the window.
            this.viewModel.OnSaveCallback = tradingBot =>
            {
                onSaveCallback?.Invoke(tradingBot);
                this.Window.Close(PluginClosingContext.User);
            };

            this.viewModel.Populate(tradingBot);
        }

        public override void Dispose()
        {
            this.view.Dispose();
            this.viewModel.Dispose();

            base.Dispose();
        }

        public override void Localize()
        {
            // The view is localized before the base class.
            this.view.Localize();

            base.Localize();
        }

        private void OnCancel(object obj)
        {
            this.Window.Close(PluginClosingContext.User);
        }

        private void WindowOnVisibleChangedNative(INativeWindow window)
        {
            // Only hiding triggers Clear; becoming visible does nothing here.
            if (!window.IsVisibleNative)
            {
                this.viewModel?.Clear();
            }
        }
    }
}
