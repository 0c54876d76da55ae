/*
 * An account-info panel embedded inside another plugin. It registers as a topmost screen window
 * with no header and no taskbar entry, and it is saved after close. It hides the toolbar, passes
 * the owner plugin from the populate arguments to the table, keeps the table's margin equal to the
 * non-client margin, and shows no context menu of its own.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.StylesConstructor;

namespace AccountDetailsPanel
{
    public class AccountDetailsEmbeddedPanel : AccountDetails
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "AccountDetailsEmbeddedPanel",
                Title = loc.key("Account info"),
                FolderName = "AccountDetailsPanel",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    WindowBehavior = NativeWindowBehavior.TopMost,
                    CachingBehavior = CachingBehavior.SaveAfterClose,
                    BrowserUsageType = BrowserUsageType.Off,
                    ShowInTaskbar = false,
                    HeaderVisible = false,
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    { "ACCOUNT_PROVIDER", true },
                },
            };
        }

        public override void Initialize()
        {
            base.Initialize();
            // Set after base.Initialize, so the base setup runs before the toolbar is hidden.
            this.toolBarRenderer.Visible = false;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            //Assign the parent plugin to the table, if any was provided
            this.table.OwnerPlugin = args?.GetValue<IPlugin>("OWNER_PLUGIN", null);
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The table may not exist yet when the layout updates, hence the guard.
            if (this.table != null)
                this.table.Layout.Margin = this.NonClientMargin;
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Returns without calling base, so this override shows no menu.
            return;
        }
    }
}
