/*
 * Runs the two-step backup flow inside one parent element: Start loads the setup page, and the
 * page events then move between setup, process and the start screen. Both pages are built once in
 * the constructor and bound to the same parent ID, and every transition unloads the current page
 * before loading another. On the way forward, the setup page's path and cache flag are copied to
 * the process page. Leaving from either end raises the back-to-start notification through
 * CallOnBackToStart.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using System;

namespace BackupManagerPlugin
{
    sealed class BackupPageSerie : AbstractSerie, IDisposable
    {
        private readonly BackupSetupPage backupSetupPage;
        private readonly BackupProcessPage backupProcessPage;

        public BackupPageSerie(IHtmlBindable htmlBindable, string parentID) : base(htmlBindable, parentID)
        {
            backupSetupPage = new BackupSetupPage(HtmlBindable, ParentID);
            backupSetupPage.OnPrevoiusPageRequested += BackupSetupPage_OnPrevoiusPageRequested;
            backupSetupPage.OnNextPageRequested += BackupSetupPage_OnNextPageRequested;

            backupProcessPage = new BackupProcessPage(htmlBindable, ParentID);
            backupProcessPage.OnPrevoiusPageRequested += BackupProcessPage_OnPrevoiusPageRequested;
            backupProcessPage.OnNextPageRequested += BackupProcessPage_OnNextPageRequested;
        }

        public void Dispose()
        {
            backupSetupPage.Dispose();
            backupProcessPage.Dispose();
        }

        public override void Start()
        {
            backupSetupPage.LoadPage();
        }

        private void BackupProcessPage_OnPrevoiusPageRequested(object sender, EventArgs e)
        {
            backupProcessPage.UnloadPage();
            backupSetupPage.LoadPage();
        }

        private void BackupSetupPage_OnPrevoiusPageRequested(object sender, EventArgs e)
        {
            backupSetupPage.UnloadPage();
            CallOnBackToStart();
        }

        private void BackupProcessPage_OnNextPageRequested(object sender, EventArgs e)
        {
            backupProcessPage.UnloadPage();
            CallOnBackToStart();
        }

        private void BackupSetupPage_OnNextPageRequested(object sender, EventArgs e)
        {
            backupSetupPage.UnloadPage();
            // These values are copied before LoadPage so they are in place when the process page
            // later sends the backup command. The getters only read stored fields, so they still
            // hold their values after the setup page's controls are unloaded.
            backupProcessPage.FilePath = backupSetupPage.FilePath;
            backupProcessPage.IsBackupHistoricalSymbolsCache = backupSetupPage.IsBackupHistoricalSymbolsCache;
            backupProcessPage.LoadPage();
        }

        public override void Localize()
        {
            backupSetupPage?.Localize();
            backupProcessPage?.Localize();
        }
    }
}
