/*
 * Registers a headerless, embedded variant of the symbol details plugin and adjusts it for hosting
 * inside another window. Initialization hides the toolbar. Populate passes the "OWNER_PLUGIN"
 * argument on to the table. Each layout update keeps the table's margin equal to the non-client
 * margin. Context menus are suppressed.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;

namespace SymbolDetailsPanel
{
    public class SymbolDetailsEmbeddedPanel : SymbolDetails
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "SymbolDetailsEmbeddedPanel",
                Title = loc.key("Symbol info"),
                FolderName = nameof(SymbolDetailsPanel),
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.Embedded,
                    CachingBehavior = CachingBehavior.Enabled,
                    BrowserUsageType = BrowserUsageType.UtilityProcess,
                    ShowInTaskbar = false,
                    HeaderVisible = false
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "SYMBOL_PROVIDER", true },
                }
            };
        }

        #region Initialize, Populate, etc.

        public override void Initialize()
        {
            base.Initialize();

            // Set after base initialization, so the toolbar is hidden for every embedded instance.
            this.toolBarRenderer.Visible = false;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // With null args the owner becomes null through the null-conditional call, so the
            // table is left without an owner plugin.
            this.table.OwnerPlugin = args?.GetValue<IPlugin>("OWNER_PLUGIN");
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // Guarded because the table may not exist yet when a layout update arrives. Copying
            // NonClientMargin on every update keeps the table inset in line with the current
            // window margins.
            if (this.table != null)
                this.table.Layout.Margin = this.NonClientMargin;
        }

        #endregion

        #region Override prohibited functions

        /// <summary>
        /// We can not open a context menu, because the part of plugin might be located outside the plugin window.
        /// You can not terminate the OS message loop in such a case to show a modal toolwindow.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
        }

        #endregion
    }
}
