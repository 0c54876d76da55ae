/*
 * Binds one feed's row in the feeds list: a checkbox that turns the feed on or off, a settings
 * button, and a status display. Ticking the checkbox sets the feed's Enabled flag, which starts or
 * stops live updates and reloads the feed. The button raises OpenFeedSettings with the feed's
 * name. Status changes from the feed rewrite the row's text and its status class.
 */
namespace NewsPanel
{
    using System;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class NewsFeedItemTemplateViewController : TemplateViewController
    {
        private readonly NewsFeedSettingsHolder newsFeed;
        private readonly CheckBoxViewController checkBoxViewController;
        private readonly ButtonViewController settingsButtonViewController;

        public NewsFeedItemTemplateViewController(
            IHtmlBindable bindedObject,
            NewsFeedSettingsHolder newsFeed,
            string parentId)
            : base(bindedObject, "use_news_feed_checkbox", parentId)
        {
            this.newsFeed = newsFeed;

            // The checkbox shares the template's element id, and the button's id is derived from
            // it, so each row's controls stay distinct under one parent.
            this.checkBoxViewController = new CheckBoxViewController(
                base.BindedObject,
                base.ElementId);

            this.settingsButtonViewController = new ButtonViewController(
                base.BindedObject,
                base.ElementId + ":feed_settings");

            // Kept until Dispose removes it. Without that, rows dropped by a rebuilt list would
            // keep receiving status updates.
            this.newsFeed.SatusChanged += this.NewsFeed_SatusChanged;
        }

        public event Action<string> OpenFeedSettings;

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.checkBoxViewController.Initialize();
            this.checkBoxViewController.ValueChanged += this.CheckBoxViewController_ValueChanged;

            this.settingsButtonViewController.Initialize();
            this.settingsButtonViewController.Click += this.SettingsButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBoxViewController.Populate();
            this.checkBoxViewController.Label = this.newsFeed.Name;
            // Shows the feed's current name and enabled state each time the row is populated.
            this.checkBoxViewController.Checked = this.newsFeed.Enabled;
        }

        public override void Dispose()
        {
            this.checkBoxViewController.Dispose();
            this.settingsButtonViewController.Dispose();
            this.newsFeed.SatusChanged -= this.NewsFeed_SatusChanged;
            base.Dispose();
        }

        private void CheckBoxViewController_ValueChanged(ViewController viewController)
        {
            // The feed's Enabled setter returns early when the value is unchanged, so only a real
            // change resubscribes and reloads.
            this.newsFeed.Enabled = this.checkBoxViewController.Checked;
        }

        private void SettingsButtonViewController_Click(object sender, EventArgs e)
        {
            this.OpenFeedSettings?.Invoke(this.newsFeed.Name);
        }

        /// <summary>
        /// May run on the task started by the feed's Reload. Both old status classes are removed
        /// before one is added, so a row does not keep "loading" after the load ends. The row text
        /// becomes the feed's Message, or empty when no message has been set.
        /// </summary>
        private void NewsFeed_SatusChanged(FeedLoadingStaus obj)
        {
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Replace, this.newsFeed.Message ?? string.Empty);
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveClass, "loading error");
            switch (obj)
            {
                case FeedLoadingStaus.Loading:
                    this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, "loading status");
                    break;
                case FeedLoadingStaus.Error:
                    this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, "error status");
                    break;
                case FeedLoadingStaus.None:
                default:
                    this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.AddClass, "status");
                    break;
            }
        }
    }
}
