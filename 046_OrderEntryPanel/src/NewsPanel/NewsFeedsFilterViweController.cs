/*
 * Shows the allowed news feeds as rows with checkboxes and rebuilds the list from the holder
 * whenever it raises FeedsUpdate. Each populate disposes the old rows, empties the container, and
 * creates one row controller per allowed feed, or shows a placeholder when there are none. Rows'
 * settings requests are re-raised as OpenFeedSettings. The connections button asks the application
 * to open the connection screen.
 */
namespace NewsPanel
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class NewsFeedsFilterViweController : ViewController
    {
        /// <summary>
        /// Parent element of the row templates. ClearControllers empties its HTML before the rows
        /// are recreated.
        /// </summary>
        private const string CONTROLLERS_CONTAINER_HTML_ID = "checkbox_list";

        private readonly LoadNewParamsHolder loadNewParamsHolder;
        private readonly List<NewsFeedItemTemplateViewController> controllers;

        private ButtonViewController connectionsButtonViewController;

        public NewsFeedsFilterViweController(
            IHtmlBindable bindedObject,
            LoadNewParamsHolder loadNewParamsHolder)
            : base(bindedObject, "news_feeds_filter")
        {
            this.loadNewParamsHolder = loadNewParamsHolder;
            this.controllers = new List<NewsFeedItemTemplateViewController>();
        }

        public event Action<string> OpenFeedSettings;

        protected override string MainElementId => this.ElementId;

        protected override void OnInitialize()
        {
            base.OnInitialize();
            // Any connect, disconnect or re-allow in the holder re-populates the whole list.
            this.loadNewParamsHolder.FeedsUpdate += this.LoadNewParamsHolder_FeedsUpdate;

            this.connectionsButtonViewController = new ButtonViewController(this.BindedObject, "news_feeds_filter_connections");
            this.connectionsButtonViewController.Initialize();
            this.connectionsButtonViewController.Click += this.ConnectionsButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.connectionsButtonViewController.Populate();
            // Old rows are disposed first, so they stop listening to their feeds' status before
            // new rows are made.
            this.ClearControllers();
            if (this.loadNewParamsHolder.AllAllowedFeeds.Any())
            {
                this.BindedObject.UpdateHtml("news_feeds_filter_no_items", HtmlAction.Hide, "none");
                // Each row is initialized before its handler is attached and populated afterwards,
                // so its checkbox and button are wired before it shows the feed's state.
                foreach (var item in this.loadNewParamsHolder.AllAllowedFeeds)
                {
                    var controller = new NewsFeedItemTemplateViewController(this.BindedObject, item, CONTROLLERS_CONTAINER_HTML_ID);
                    controller.Initialize();
                    controller.OpenFeedSettings += this.Controller_OpenFeedSettings;
                    controller.Populate();
                    this.controllers.Add(controller);
                }
            }
            else
            {
                // The placeholder appears when no connection currently has an allowed feed.
                this.BindedObject.UpdateHtml("news_feeds_filter_no_items", HtmlAction.Show, "none");
            }
        }

        public override void Dispose()
        {
            this.ClearControllers();

            this.loadNewParamsHolder.FeedsUpdate -= this.LoadNewParamsHolder_FeedsUpdate;
            this.connectionsButtonViewController.Click -= this.ConnectionsButtonViewController_Click;
            this.connectionsButtonViewController.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Rebuilds the whole list rather than updating it in place, so rows for feeds that are no
        /// longer allowed disappear.
        /// </summary>
        private void LoadNewParamsHolder_FeedsUpdate()
        {
            this.Populate();
        }

        private void Controller_OpenFeedSettings(string group)
        {
            this.OpenFeedSettings?.Invoke(group);
        }

        private void ConnectionsButtonViewController_Click(object sender, EventArgs e)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin { Name = "ConnectionScreenPlugin" });
        }

        /// <summary>
        /// Detaches and disposes every row, clears the container markup, then forgets the rows, so
        /// a later populate starts from an empty list.
        /// </summary>
        private void ClearControllers()
        {
            foreach (var item in this.controllers)
            {
                item.OpenFeedSettings -= this.Controller_OpenFeedSettings;
                item.Dispose();
            }

            this.BindedObject.UpdateHtml(CONTROLLERS_CONTAINER_HTML_ID, HtmlAction.SetInnerHtml, string.Empty);
            this.controllers.Clear();
        }
    }
}
