/*
 * Controls one indicator row built from an HTML template. The row shows the indicator's short name
 * in its label element and turns clicks into two events: the embedded remove button raises
 * OnRemoveClick with this controller, and a label click raises OnSettingsClick with the indicator
 * description. Handlers on the page are attached in SubscribeEvents and detached in
 * UnsubscribeEvents. Dispose also deletes the row's HTML element, so the row leaves the page
 * together with its controller.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace WatchlistPanel.AdditionalScreens
{
    internal class IndicatorElementViewController : TemplateViewController
    {
        /// <summary>
        /// The indicator this row stands for; it is handed back unchanged with the settings event,
        /// and owners read it when the row is removed.
        /// </summary>
        internal readonly IndicatorDescription indicatorDescription;
        /// <summary>
        /// Exposed so that owners can read the button's Bounds, for example to place a popup next
        /// to it.
        /// </summary>
        internal readonly ButtonViewController RemoveButton;

        public event Action<ViewController> OnRemoveClick;
        public event Action<IndicatorDescription> OnSettingsClick;

        public IndicatorElementViewController(IHtmlBindable bindedObject, string templateName, IndicatorDescription indicatorDesc, string parentId = null)
            : base(bindedObject, templateName, parentId)
        {
            this.indicatorDescription = indicatorDesc;

            // The button is bound to the same element id as the row, so it works inside the row's
            // own template markup.
            RemoveButton = new ButtonViewController(bindedObject, ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            RemoveButton.Initialize();
            RemoveButton.Click += RemoveButton_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            RemoveButton.Populate();

            // The label is addressed as the row id followed by ":label", the same id that the
            // settings click handler is attached to.
            BindedObject.UpdateHtml(ElementId + ":label", HtmlAction.Update, indicatorDescription.ShortName);
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            RemoveButton.Click += RemoveButton_Click;
           
            // The handler is removed in UnsubscribeEvents with the same id, event name and
            // delegate, so the two calls must be kept in step.
            BindedObject.AddEventHandler(ElementId + ":label", "onclick", OnSettings_Click, true, "value");
        }



        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            RemoveButton.Click -= RemoveButton_Click;
            BindedObject.RemoveEventHandler(ElementId + ":label", "onclick", OnSettings_Click);
        }

        public override void Dispose()
        {
            base.Dispose();
            RemoveButton.Dispose();
            // Deleting the element after the base and button disposal removes the row's markup
            // from the page.
            BindedObject.UpdateHtml(ElementId, HtmlAction.Delete, string.Empty);
        }

        private void RemoveButton_Click(object sender, EventArgs e)
        {
            OnRemoveClick?.Invoke(this);
        }

        private void OnSettings_Click(string elementId, object args)
        {
            OnSettingsClick?.Invoke(this.indicatorDescription);
        }
    }
}
