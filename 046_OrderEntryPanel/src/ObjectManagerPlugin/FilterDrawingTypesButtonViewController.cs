/*
 * Manages a filter menu of drawing types. AddItem puts in one menu item per drawing type, with the
 * type stored in the item's Tag. Selected returns the checked types, or every type when none is
 * checked. UpdateFilterStatus writes a summary label into the bound HTML, and clearing the filter
 * unchecks everything before raising the filtration change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ObjectManagerPlugin
{
    public class FilterDrawingTypesButtonViewController : FilterButtonViewController
    {
        public IList<DrawingType> Selected
        {
            get
            {
                // No checked item means no filter, so every tag is returned; with 0 of 5 checked
                // all 5 types come back, with 2 of 5 only those 2.
                var list = filterMenu.Items.Where(c => c.IsChecked);
                if (list.Count() == 0)
                {
                   return filterMenu.Items.Select(t => (DrawingType)t.Tag).ToList();
                }
                return list.Select(t => (DrawingType)t.Tag).ToList();
            }
        }

        public FilterDrawingTypesButtonViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
        }

        public void AddItem(DrawingType drawingType)
        {
            // Tags are compared so each drawing type appears at most once in the menu.
            if (filterMenu.Items.Any(i => (DrawingType)i.Tag == drawingType))
            {
                return;
            }
            filterMenu.Items.Add(new TableStringFilterMenuItem
            {
                Key = drawingType.GetDescription(),
                Tag = drawingType,
            });
        }

        public override void UpdateFilterStatus()
        {
            int total = filterMenu.Items.Count;
            int selected = filterMenu.Items.Where(c => c.IsChecked).Count();
            string value;
            // With 3 of 7 checked the label reads "3/7 drawing types"; 0 or 7 checked shows the
            // plain label, which matches Selected treating none as all.
            if (selected == total || selected == 0)
            {
                value = "Drawings Types".@_();
            }
            else
            {
                value = string.Format("{0}/{1} drawing types".@_(), selected.ToString(), total.ToString());
            }
            BindedObject.UpdateHtml(ValueId, HtmlAction.SetInnerHtml, value);

        }

        protected override void OnClearFilter()
        {
            base.OnClearFilter();
            // Every item is unchecked after the base clear, and then listeners are notified;
            // Selected then returns all types.
            filterMenu.Items.ForEach(i => i.IsChecked = false);
            OnFiltrationChanged();
        }
    }
}
