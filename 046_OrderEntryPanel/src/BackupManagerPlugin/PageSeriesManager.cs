/*
 * Switches the panel body between a welcome page and two page series, backup and recover, all
 * bound to the same panel body ID. Initialize must run before the other members: it builds both
 * series, loads the welcome page and wires its events. The backup and recover events unload the
 * welcome page before starting the matching series, and both series reload it through
 * OnBackToStart. Close requests from the welcome page are forwarded to OnCloseRequested.
 */
using BackupManagerPlugin.HTML;
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace BackupManagerPlugin
{
    class PageSeriesManager : ILocalizable
    {
        private const string ID_PANEL_BODY = "panelBody";

        public EventHandler OnCloseRequested;

        private readonly IHtmlBindable bindedObject;
        private WelcomePage welcomePage;
        private BackupPageSerie backupPageSerie;
        private RecoverSettingsSerie.RecoverPageSerie recoverPageSerie;

        public PageSeriesManager(IHtmlBindable bindedObject)
        {
            this.bindedObject = bindedObject;
        }

        public void Initialize()
        {
            // The empty handler keeps OnCloseRequested non-null, so the forwarding Invoke below
            // needs no null check.
            OnCloseRequested += (a, b) => { };

            backupPageSerie = new BackupPageSerie(bindedObject, ID_PANEL_BODY);
            backupPageSerie.OnBackToStart += WelcomePageRequested;

            recoverPageSerie = new RecoverSettingsSerie.RecoverPageSerie(bindedObject, ID_PANEL_BODY);
            recoverPageSerie.OnBackToStart += WelcomePageRequested;

            welcomePage = new WelcomePage(bindedObject, ID_PANEL_BODY);
            welcomePage.LoadPage();

            welcomePage.OnBackup += WelcomePage_OnBackup;
            welcomePage.OnRecover += WelcomePage_OnRecover;
            welcomePage.OnRollback += WelcomePage_OnRollback;
            welcomePage.OnCloseRequestedRequested += (a, b) => { OnCloseRequested.Invoke(a, b); };
        }

        private void WelcomePageRequested(object sender, EventArgs e)
        {
            welcomePage.LoadPage();
        }

        private void WelcomePage_OnRollback(object sender, EventArgs e)
        {
            // Rollback only unloads the welcome page and starts no series.
            welcomePage.UnloadPage();
        }

        private void WelcomePage_OnRecover(object sender, EventArgs e)
        {
            welcomePage.UnloadPage();
            recoverPageSerie.Start();
        }

        private void WelcomePage_OnBackup(object sender, EventArgs e)
        {
            welcomePage.UnloadPage();
            backupPageSerie.Start();
        }
        public void Dispose()
        {
            welcomePage.Dispose();
            backupPageSerie.Dispose();
        }

        public void Localize()
        {
            backupPageSerie?.Localize();
            recoverPageSerie?.Localize();
            welcomePage?.Localize();
        }
    }
}
