/*
 * Hosts the futures rollover dialog as an inner plugin window centered on its parent. Initialize
 * creates the view model, giving it a cancel action that closes the window, and creates a view
 * bound to that view model in the window's browser. Populate then hands the view model the
 * caller's callback, taken from the "CALLBACK" parameter. Populate must run after Initialize,
 * because it uses the view model created there.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace ChartPanel.AdditionalScreens.FuturesRolloverScreen
{
    public class ChartFuturesRolloverScreen : Plugin
    {
        #region Fields
        private ChartFuturesRolloverViewModel viewModel;
        private ChartFuturesRolloverView view;
        #endregion

        #region Methods

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(ChartFuturesRolloverScreen),
                Title = loc.key("Futures Rollover"),
                TemplateName = "layoutFuturesRolloverSettings.html",
                FolderName = "ChartPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Normal,
                    PluginType = PluginType.InnerPlugin,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterOfParent,
                }
            };
        }

        public override void Initialize()
        {
            base.Initialize();
            viewModel = new ChartFuturesRolloverViewModel(OnCancel);
            view = new ChartFuturesRolloverView(Window.Browser)
            {
                BindingContext = viewModel,
            };
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // If args is missing, the parameter is absent, or its value is a delegate of another
            // type, the view model is not populated, and its earlier callback and field values
            // stay as they were.
            if (!(args?.GetParam("CALLBACK") is Action<RolloverPriceAdjustment, int> callback))
                return;

            viewModel.Populate(callback);
        }

        public override void Localize()
        {
            view.Localize();
            base.Localize();
        }

        public override void Dispose()
        {
            view.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// This runs both for Cancel and after a successful rollover, because the view model sends
        /// both through its cancel command.
        /// </summary>
        private void OnCancel(object obj)
        {
            Window.Close();
        }
        #endregion

        #region Properties
        public override Size DefaultSize => new Size(251, 184);
        #endregion
    }
}
