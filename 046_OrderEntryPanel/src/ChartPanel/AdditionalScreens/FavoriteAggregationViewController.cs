/*
 * Shows one favorite history aggregation as an HTML element. The element holds a label with the
 * aggregation and its period, and a delete button. A click on the element raises
 * AggregationClickEvent. A click on the delete button opens a confirmation popup, whose callback
 * raises DeleteAggregationEvent. The label and button controllers are bound to this controller's
 * own ElementId. The base lifecycle drives them: OnInitialize initializes them, OnPopulate writes
 * the label text, SubscribeEvents and UnsubscribeEvents attach and detach the handlers as a pair,
 * and Dispose releases the children after the base.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens
{
    /// <summary>
    /// Represents the FavoriteAggregationViewController class.
    /// </summary>
    /// <inheritdoc/>
    internal sealed class FavoriteAggregationViewController : TemplateViewController
    {
        /// <summary>
        /// Occurs when DeleteAggregation event occurs.
        /// </summary>
        public event Action<HistoryAggregation> DeleteAggregationEvent;

        /// <summary>
        /// Occurs when AggregationClickEvent event occurs.
        /// </summary>
        public event Action<HistoryAggregation> AggregationClickEvent;

        /// <summary>
        /// Read only by Description, where its period becomes the text in parentheses.
        /// </summary>
        private readonly DateTimeRange range;

        /// <summary>
        /// Shares this controller's ElementId, so the label text and Tooltip apply to the same
        /// bound element.
        /// </summary>
        private readonly LabelViewController textController;

        private readonly ButtonViewController deleteController;

        /// <summary>
        /// Gets aggregation.
        /// </summary>
        internal HistoryAggregation Aggregation { get; private set; }

        /// <inheritdoc cref="ViewController.Tooltip"/>
        public override string Tooltip { get => textController.Tooltip; set => textController.Tooltip = value; }

        /// <summary>
        /// Sets value indicating whether is active.
        /// </summary>
        public bool IsActive
        {
            // Write-only, and nothing is stored: each assignment adds or removes the "active" CSS
            // class on the bound element at that moment.
            set
            {
                BindedObject.UpdateHtml(ElementId, value ? HtmlAction.AddClass : HtmlAction.RemoveClass, "active");
            }
        }

        /// <inheritdoc cref="FavoriteAggregationViewController"/>
        internal FavoriteAggregationViewController(HistoryAggregation aggregation, DateTimeRange range, IHtmlBindable bindedObject, string templateName, string parentId = null) :
            base(bindedObject, templateName, parentId)
        {
            Aggregation = aggregation;
            this.range = range;
            // Both children are created here but stay unusable until OnInitialize calls their
            // Initialize.
            textController = new LabelViewController(BindedObject, ElementId);
            deleteController = new ButtonViewController(BindedObject, ElementId);
        }

        /// <inheritdoc cref="TemplateViewController.OnInitialize"/>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            textController.Initialize();
            deleteController.Initialize();
            // Set after the button's Initialize, so the tooltip is applied to an initialized
            // control.
            deleteController.Tooltip = loc._("Remove");
        }
        /// <inheritdoc cref="TemplateViewController.OnPopulate"/>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            // Description is rebuilt on every populate, so the label follows the current
            // Aggregation and range.
            textController.Text = Description;
        }
        /// <summary>
        /// Subscribes the events.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            deleteController.Click += DeleteController_Click;
            // Every handler added here is removed in UnsubscribeEvents; leaving one out would
            // leave a handler attached after unsubscribe.
            BindedObject.AddEventHandler(ElementId, "onclick", OnAggregation_Click, true, "value");
        }
        private void DeleteController_Click(object sender, EventArgs e)
        {
            // Moves the popup anchor 40 units up and 5 units left of the delete button's location,
            // so the popup sits just above the button.
            var bounds = deleteController.Bounds.Location;
            bounds.Y -= 40;
            bounds.X -= 5;

            // Nothing is deleted here. DeleteAggregationEvent is raised only through the CALLBACK
            // action handed to the popup plugin.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                { Name = "ConfirmationPopupPlugin", Parameters = new PluginParameters().Add("POSITION", bounds).Add("TEXT", loc._("Are you sure you want to delete this item?")).Add("CALLBACK", new Action(() => DeleteAggregationEvent?.Invoke(Aggregation))) });
        }
        /// <summary>
        /// Unsubscribes the events.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            deleteController.Click -= DeleteController_Click;
            BindedObject.RemoveEventHandler(ElementId, "onclick", OnAggregation_Click);
        }
        /// <inheritdoc/>
        public override void Dispose()
        {
            // The base is disposed first. The "as BindableView" casts with ?. skip any child that
            // is not a BindableView.
            base.Dispose();
            (textController as BindableView)?.Dispose();
            (deleteController as BindableView)?.Dispose();
        }

        private string Description
        {
            get
            {
                // Spaces are removed first, then hyphens become spaces; for example, a period text
                // "1 - Day" becomes "1-Day" and then "1 Day", shown as "<aggregation>  (1 Day)".
                return $"{Aggregation}  ({range.Period.ToString().Replace(" ", string.Empty).Replace("-", " ")})";
            }
        }

        private void OnAggregation_Click(string elementId, object args)
        {
            AggregationClickEvent?.Invoke(Aggregation);
        }
    }
}
