/*
 * Shows one clickable menu item in a "dateMenuItem" template by default, with its label set from a
 * SelectItem's text during initialization. A click on the item's element raises ValueSelected with
 * that same SelectItem. The click arguments are ignored.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TableFilterPopupPlugin.ViewControllers
{
    public class PredefinedDateRangeViewController : TemplateViewController
    {
        public event Action<SelectItem> ValueSelected;

        /// <summary>
        /// The label is written to a child element of the template, but clicks are handled on the
        /// template's own element.
        /// </summary>
        private string MenuItemId => ElementId + ":dateRangeText";

        private SelectItem Item { get; set; }

        public PredefinedDateRangeViewController(IHtmlBindable bindedObject, SelectItem item, string templateName = "dateMenuItem") : base(bindedObject, templateName, null)
        {
            Item = item;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            BindedObject.UpdateHtml(MenuItemId, HtmlAction.Set, Item.Text);
        }

        protected override void SubscribeEvents()
        {
            BindedObject.AddEventHandler(ElementId, "onclick", OnCheckedChanged, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            BindedObject.RemoveEventHandler(ElementId, "onclick", OnCheckedChanged);
        }
        private void OnCheckedChanged(string elementId, object args)
        {
            // Passes the item supplied to the constructor, which is the same on every click.
            ValueSelected?.Invoke(Item);
        }
    }
}
