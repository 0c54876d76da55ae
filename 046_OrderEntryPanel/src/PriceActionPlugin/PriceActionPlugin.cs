/*
 * Defines the price action screen plugin. GetInfo describes it to the platform, and Initialize
 * builds the results table inside the window along with the controller that drives the HTML view.
 * The controller's events then move or hide the table: when it reports its process state as
 * active, the table gets a smaller padding and top alignment, and otherwise a larger padding and
 * bottom alignment. OnLayoutUpdated applies the current padding and alignment on the window's
 * thread.
 */
using PriceActionPlugin.Patterns;
using PriceActionPlugin.PriceActionControler;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Controls;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace PriceActionPlugin
{
    public class PriceActionPlugin :Plugin
    {
        private NativeVerticalAlignment tableAlignment;
        /// <summary>
        /// Table padding value passed into the layout margin: 418 while idle, 118 while the process
        /// state is active.
        /// </summary>
        private int TablePadding = 418;
        private Table table;
        private PriceActionControler.PriceActionController PriceActionController;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(PriceActionPlugin),
                Title = "Price action screen".key(),
                ShortName = "PaS",
                Group = PluginGroup.Screens,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    AllowsTransparency = true,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true,
                },
                CustomProperties = new Dictionary<string, object>() { 
                    { "ALLOW_MANUAL_CREATION", true} 
                }
            };
        }

        public override Size DefaultSize => new Size(720, 722);

        public override void Initialize()
        {
            base.Initialize();
            table = new Table(Window); 
            // The table is initialized with an empty item that carries the column definitions.
            table.Initialize(new PriceActionTableItem());
            table.ContextMenuReady += ShowContextMenu;

            // The controller gets the window's browser and the table; its events are subscribed
            // only after Initialize and Populate have run.
            PriceActionController = new PriceActionControler.PriceActionController(Window.Browser, table);
            PriceActionController.Initialize();
            PriceActionController.Populate();
            PriceActionController.OnCollapsed += PriceActionController_OnCollapsed;
            PriceActionController.OnProcessStateChanged += PriceActionController_OnProcessStateChanged;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
        }
        public override void Dispose()
        {
            base.Dispose();
            PriceActionController.Dispose();
        }
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            Window.Invoke(() =>
            {
                if (table != null)
                {
                    // TablePadding is the second of the four values added to the window's
                    // non-client margin, and the height stays 217 in both states.
                    table.Layout.Margin = NonClientMargin.Add(5, TablePadding, 5, 60);
                    table.Layout.VerticalAlignment = tableAlignment;
                    table.Layout.Height = 217;
                }
            });
        }
        private void PriceActionController_OnCollapsed(bool obj)
        {
            // Hides the table while the controller reports collapsed and shows it otherwise.
            table.Visible = !obj;
        }

        private void PriceActionController_OnProcessStateChanged(bool obj)
        {
            // True gives padding 118 with top alignment, false gives 418 with bottom alignment.
            TablePadding = obj ? 118 : 418;
            tableAlignment = obj ? NativeVerticalAlignment.Top : NativeVerticalAlignment.Bottom;
            // The layout is reapplied on the window's thread so the new padding and alignment take
            // effect at once.
            Window.Invoke(() =>
            {
                this.OnLayoutUpdated();
            });
        }
    }
}
