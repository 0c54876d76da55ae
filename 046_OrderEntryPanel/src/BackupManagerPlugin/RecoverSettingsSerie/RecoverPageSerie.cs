/*
 * Drives the two-page recover flow. Start shows the setup page. A next request from setup passes
 * its FilePath to the process page and loads it, and a back request from setup returns to the
 * series start. On the process page, back returns to setup and next ends the series through
 * CallOnBackToStart. Each transition unloads the current page before loading the next, and both
 * pages are created once and reused on every pass.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace BackupManagerPlugin.RecoverSettingsSerie
{
    internal sealed class RecoverPageSerie : AbstractSerie
    {
        private readonly RecoverSettingsSetupPage recoverSetupPage;
        private readonly RecoverSettingsProcessPage recoverProcessPage;

        public RecoverPageSerie(IHtmlBindable htmlBindable, string parentID) : base(htmlBindable, parentID)
        {
            this.recoverSetupPage = new RecoverSettingsSetupPage(this.HtmlBindable, this.ParentID);
            this.recoverSetupPage.OnNextPageRequested += this.RecoverSetupPage_OnNextPageRequested;
            this.recoverSetupPage.OnPrevoiusPageRequested += this.RecoverSetupPage_OnPrevoiusPageRequested;
            this.recoverProcessPage = new RecoverSettingsProcessPage(this.HtmlBindable, this.ParentID);
            this.recoverProcessPage.OnNextPageRequested += this.RecoverProcessPage_OnNextPageRequested;
            this.recoverProcessPage.OnPrevoiusPageRequested += this.RecoverProcessPage_OnPrevoiusPageRequested;
        }

        public override void Start()
        {
            this.recoverSetupPage.LoadPage();
        }

        private void RecoverProcessPage_OnPrevoiusPageRequested(object sender, EventArgs e)
        {
            this.recoverProcessPage.UnloadPage();
            this.recoverSetupPage.LoadPage();
        }

        private void RecoverProcessPage_OnNextPageRequested(object sender, EventArgs e)
        {
            this.recoverProcessPage.UnloadPage();
            this.CallOnBackToStart();
        }

        private void RecoverSetupPage_OnPrevoiusPageRequested(object sender, EventArgs e)
        {
            this.recoverSetupPage.UnloadPage();
            this.CallOnBackToStart();
        }

        private void RecoverSetupPage_OnNextPageRequested(object sender, EventArgs e)
        {
            this.recoverSetupPage.UnloadPage();
            // FilePath is copied before LoadPage because the process page checks that archive
            // while it loads.
            this.recoverProcessPage.FilePath = this.recoverSetupPage.FilePath;
            this.recoverProcessPage.LoadPage();
        }

        public override void Localize()
        {
            this.recoverSetupPage?.Localize();
            this.recoverProcessPage?.Localize();
        }
    }
}
