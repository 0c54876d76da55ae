/*
 * Builds one collapsible group in the favorite-drawings screen: a name label, a collapse button
 * and a list of drawing rows added one at a time. The label, the button and the row container are
 * found by ids made of the group's own element id plus a suffix. The label and button are
 * initialized, populated and disposed together with the group. Clicking the button flips
 * IsCollapsed, which adds or removes a "close" marker on the group element and reports the group
 * name and new state through OnCollapsedStateChanged. Each row's ValueChanged is passed on as the
 * group's own value change.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace ChartPanel.AdditionalScreens.FavoriteDrawingsScreen
{
    internal class DrawingGroupViewController : TemplateViewController
    {
        const string TEMPLATE = "DrawingGroup";
        const string ID_NAME = "groupName";
        const string ID_COLLAPSER = "collapser";
        const string ID_PARENT = "groupList";
        private readonly List<DrawingViewController> controllers;
        readonly Chart chart;

        public bool IsCollapsed
        {
            get => isCollapsed;
            set
            {
                isCollapsed = value;
                // A null ElementId is replaced by an empty string. The setter does not compare
                // against the old value, so the marker update and the callback run on every
                // assignment, even one that changes nothing.
                this.BindedObject.UpdateHtml(this.ElementId ?? "", isCollapsed ? HtmlAction.Add : HtmlAction.Remove, "close");
                OnCollapsedStateChanged(Name, isCollapsed);
            }
        }

        /// <summary>
        /// GroupName holds the untranslated key. Localize translates it and writes the result into
        /// the label, replacing whatever Name held.
        /// </summary>
        public string GroupName { get; set; }

        public string Name
        {
            get => nameLabel.Text;
            set => nameLabel.Text = value;
        }

        private readonly LabelViewController nameLabel;
        private readonly ButtonViewController collpaserButton;
        public Action<string, bool> OnCollapsedStateChanged;
        private bool isCollapsed;

        public DrawingGroupViewController(IHtmlBindable bindedObject, Chart chart, string parentId = null) : base(bindedObject, TEMPLATE, parentId)
        {
            nameLabel = new LabelViewController(base.BindedObject, base.ElementId + ":" + ID_NAME);
            collpaserButton = new ButtonViewController(base.BindedObject, base.ElementId + ":" + ID_COLLAPSER);
            controllers = new List<DrawingViewController>();
            this.chart = chart;
            // An empty handler is attached at construction so the IsCollapsed setter can invoke
            // the delegate without a null check.
            OnCollapsedStateChanged += (a,b) => { };
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            nameLabel.Initialize();
            collpaserButton.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            nameLabel.Populate();
            collpaserButton.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            collpaserButton.Click += CollpaserButton_Click;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            collpaserButton.Click -= CollpaserButton_Click;
        }

        public override void Dispose()
        {
            base.Dispose();

            nameLabel.Dispose();
            collpaserButton.Dispose();
        }

        public override void Localize()
        {
            base.Localize();
            // The group title is translated again from GroupName, then each row added so far
            // localizes itself.
            nameLabel.Text = loc._(GroupName);
            foreach (var controller in controllers)
            {
                controller.Localize();
            }
        }

        public void AddTool(DrawingType type)
        {
            // Rows go under the group's list element, with the id built as group element id +
            // ":groupList". They share the group's bound object and chart.
            var toolController = new DrawingViewController(base.BindedObject, type, chart, base.ElementId + ":" + ID_PARENT);

            toolController.Initialize();
            toolController.Populate();
            // The row's argument is dropped and null is raised instead, so listeners learn that
            // some tool in this group was used but not which one.
            toolController.ValueChanged += arg => OnValueChanged(null);

            // In this class the list is read only by Localize.
            controllers.Add(toolController);
        }

        private void CollpaserButton_Click(object sender, EventArgs e)
        {
            IsCollapsed = !IsCollapsed;
        }
    }

}
