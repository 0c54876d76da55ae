/*
 * Registers a futures rollover screen plugin: GetInfo describes its window and allows manual
 * creation, Initialize builds the view model and binds it to a view hosted in the window's
 * browser, and Populate then loads the view model's data. Localize and Dispose forward to the view
 * before the base class.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace FuturesRolloverScreen
{
    public class FuturesRolloverScreen : Plugin
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "FuturesRolloverScreen",
                Title = loc.key("Futures Rollover"),
                Group = PluginGroup.Screen,
                ShortName = "FuR",
                TemplateName = "layout.html",
                FolderName = "FuturesRolloverScreen",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.OnMinimize,
                    PluginType = PluginType.Screen,
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterParent
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        /// <summary>
        /// Default window size, width 251 and height 500.
        /// </summary>
        public override Size DefaultSize => new Size(251, 500);

        private FuturesRolloverViewModel viewModel;
        private FuturesRolloverView view;

        /// <summary>
        /// Must run before Populate, Localize or Dispose, since each of them uses the view or view
        /// model created here.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // The cancel callback handed to the view model closes this window.
            this.viewModel = new FuturesRolloverViewModel(this.OnCancel);

            this.view = new FuturesRolloverView(this.Window.Browser)
            {
                BindingContext = this.viewModel
            };
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.viewModel.Populate();
        }

        public override void Localize()
        {
            this.view.Localize();
            base.Localize();
        }

        public override void Dispose()
        {
            this.view.Dispose();
            base.Dispose();
        }

        private void OnCancel(object obj) => this.Window.Close();
    }
}
