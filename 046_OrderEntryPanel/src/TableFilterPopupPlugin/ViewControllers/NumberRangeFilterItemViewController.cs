/*
 * Shows a "range" template with two numeric inputs, filled at initialization with the starting
 * bounds and their labels. Each input's onchange value is parsed and reported through its own
 * event. An emptied input reports null, and text that does not parse reports nothing, so the last
 * valid value stays in effect. The controller holds only the starting bounds and never stores
 * edited values, which are kept by whoever handles the events.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TableFilterPopupPlugin.ViewControllers
{
    class NumberRangeFilterItemViewController: TemplateViewController
    {
        private const string MORE_THAN_INPUT = "more_than";
        private const string LESS_THAN_INPUT = "less_than";
        /// <summary>
        /// These hold only the values passed to the constructor and are used only to fill the
        /// inputs at initialization.
        /// </summary>
        private decimal? StartValue { get; }
        private decimal? EndValue { get; }

        public event Action<decimal?> StartValueChanged;
        public event Action<decimal?> EndValueChanged;

        public NumberRangeFilterItemViewController(IHtmlBindable bindedObject, decimal? startValue, decimal? endValue) :
            base(bindedObject, "range", null)
        {
            StartValue = startValue;
            EndValue = endValue;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // A null bound leaves the input empty.
            BindedObject.UpdateHtml($"{ElementId}:{MORE_THAN_INPUT}", HtmlAction.SetValue, StartValue?.ToString() ?? "");
            BindedObject.UpdateHtml($"{ElementId}:{LESS_THAN_INPUT}", HtmlAction.SetValue, EndValue?.ToString() ?? "");
            BindedObject.UpdateHtml($"{ElementId}:{MORE_THAN_INPUT}:label", HtmlAction.Set, loc._("More than"));
            BindedObject.UpdateHtml($"{ElementId}:{LESS_THAN_INPUT}:label", HtmlAction.Set, loc._("Less than"));

        }

        private void StartValueChangedHandler(string elementId, object args)
        {
            // The value arrives as the input's "value" string requested in SubscribeEvents;
            // anything that is not a string counts as empty.
            var strValue = args as string;
            if (string.IsNullOrEmpty(strValue))
            {
                StartValueChanged?.Invoke(null);
                return;
            }

            // decimal.TryParse without a culture argument uses the current culture: "12.5" reports
            // 12.5 where the period is the decimal separator, and "abc" raises no event.
            if (decimal.TryParse(strValue, out var i))
                StartValueChanged?.Invoke(i);
        }

        private void EndValueChangedHandler(string elementid, object args)
        {
            var strValue = args as string;
            if (string.IsNullOrEmpty(strValue))
            {
                EndValueChanged?.Invoke(null);
                return;
            }

            if (decimal.TryParse(strValue, out var i))
                EndValueChanged?.Invoke(i);
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            // Both handlers are attached to "onchange", so values are reported when an input's
            // change is committed, not on each keystroke.
            BindedObject.AddEventHandler($"{ElementId}:{MORE_THAN_INPUT}", "onchange", StartValueChangedHandler, true, "value");
            BindedObject.AddEventHandler($"{ElementId}:{LESS_THAN_INPUT}", "onchange", EndValueChangedHandler, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            BindedObject.RemoveEventHandler($"{ElementId}:{MORE_THAN_INPUT}", "onchange", StartValueChangedHandler);
            BindedObject.RemoveEventHandler($"{ElementId}:{LESS_THAN_INPUT}", "onchange", EndValueChangedHandler);
        }
    }
}
