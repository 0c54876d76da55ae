/*
 * Hosts the backup manager window. Initialize shows only the welcome panel and hides the backup,
 * recover and rollback panels. It then creates a PageSeriesManager over the window's browser and
 * closes the window when that manager raises OnCloseRequested. Localize forwards to the same
 * manager.
 */
using System.Collections.Generic;
using System.Drawing;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace BackupManagerPlugin
{
    public class BackupManagerPlugin : Plugin
    {
        private PageSeriesManager pageSeriesManager;
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = "BackupManagerPlugin",
                Title = loc.key("Backup manager"),
                ShortName = "BaM",
                SortIndex = 50,
                Group = PluginGroup.Services,
                HelpURL = "https://help.example/getting-started/backup-and-restore-manager",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Off,
                    HeaderVisible = true
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    {"ALLOW_MANUAL_CREATION",true },
                }
            };
        }

        public override Size DefaultSize => new Size(490, 440);

        public override void Initialize()
        {
            base.Initialize();

            // Each id must match an element id in the window's HTML exactly, or that panel's
            // visibility is left unset.
            this.Window.Browser.UpdateHtml("WelcomePanel", HtmlAction.Visible, "true");
            this.Window.Browser.UpdateHtml("BackupSetupPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("BackupProcessPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("BackupSucsesfullPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RecoverSetupPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RecoverProcessPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RecoverErrorPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RecoverSuccesfullPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RollBackSetupPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RollbackProcessPanel", HtmlAction.Visible, "false");
            this.Window.Browser.UpdateHtml("RollbackSuccesfull", HtmlAction.Visible, "false");

            // Created only after the panels' starting visibility has been set.
            this.pageSeriesManager = new PageSeriesManager(this.Window.Browser);
            this.pageSeriesManager.Initialize();

            this.pageSeriesManager.OnCloseRequested += (a, b) =>
            {
                this.OnWindowClose();
            };
        }

        public override void Localize()
        {
            base.Localize();

            // There is no null check, so this relies on Initialize having created the manager
            // first.
            this.pageSeriesManager.Localize();
        }
    }
}
