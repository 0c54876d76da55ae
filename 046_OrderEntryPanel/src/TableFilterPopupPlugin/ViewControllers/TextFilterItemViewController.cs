using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TableFilterPopupPlugin.ViewControllers
{
    /// <summary>
    /// A view controller for a filter item in a text filter, providing a checkbox with a label reflecting the item's key.
    /// </summary>
    internal class TextFilterItemViewController : TemplateViewController
    {
        /// <summary>
        /// The template's checkbox element ids are built as the controller's ElementId plus
        /// ":input" or ":label", so these suffixes must match the template markup.
        /// </summary>
        private const string RADIO_INPUT = "input";
        private const string RADIO_INPUT_LABEL = "label";


        /// <summary>
        /// Gets or sets the associated TableStringFilterMenuItem for this view controller.
        /// </summary>
        private TableStringFilterMenuItem Item { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="TextFilterItemViewController"/> class.
        /// </summary>
        /// <param name="bindedObject">The interface to bind UI elements.</param>
        /// <param name="item">The filter item representing this entry.</param>
        /// <param name="parentId">The parent element ID (if any).</param>
        public TextFilterItemViewController(IHtmlBindable bindedObject, TableStringFilterMenuItem item, string parentId = null)
            : base(bindedObject, "checkbox", parentId)
        {
            Item = item;
            // The subscription is never removed here, so the item keeps a reference to this
            // controller for as long as the item lives.
            Item.VisibleChanged += new Action(Item_VisibleChanged);
        }

        /// <summary>
        /// Occurs when the checked state of the item changes.
        /// </summary>
        public event Action<TableStringFilterMenuItem> CheckedChanged;

        /// <summary>
        /// Called after populating the view controller; updates the label with the item's key and sets the checkbox state.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            // Bind the label to the input element.
            BindedObject.UpdateHtml(ElementId + $":{RADIO_INPUT_LABEL}", HtmlAction.SetFor, ElementId + $":{RADIO_INPUT}");
            // Set the label text to the item's key.
            BindedObject.UpdateHtml(ElementId + $":{RADIO_INPUT_LABEL}", HtmlAction.SetInnerHtml, Item.Key);
            // Initialize the checkbox state.
            SetChecked(Item.IsChecked);
        }

        /// <summary>
        /// Gets or sets the tooltip text for the view. Setting this property updates the label's title.
        /// </summary>
        public override string Tooltip
        {
            get
            {
                return base.Tooltip;
            }

            set
            {
                base.Tooltip = value;
                // Update the label element's title with the new tooltip.
                BindedObject.UpdateHtml(ElementId + $":{RADIO_INPUT_LABEL}", HtmlAction.SetTitle, value);
            }
        }

        /// <summary>
        /// Subscribes to the change event on the checkbox input.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            BindedObject.AddEventHandler(ElementId + $":{RADIO_INPUT}", "onchange", OnCheckedChanged, true, "value");
        }

        /// <summary>
        /// Unsubscribes from the change event on the checkbox input.
        /// </summary>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            BindedObject.RemoveEventHandler(ElementId + $":{RADIO_INPUT}", "onchange", OnCheckedChanged);
        }

        /// <summary>
        /// Handles the change event for the checkbox input.
        /// Toggles the item's checked state, updates the UI, and raises the <see cref="CheckedChanged"/> event.
        /// </summary>
        /// <param name="elementId">The element identifier triggering the event.</param>
        /// <param name="args">Event parameters.</param>
        private void OnCheckedChanged(string elementId, object args)
        {
            // The stored state is flipped rather than read from the event value, so it stays
            // correct only if every onchange corresponds to exactly one user toggle.
            Item.IsChecked = !Item.IsChecked;
            // The checkbox is re-rendered from the item's state so the UI and the model cannot
            // drift apart.
            SetChecked(Item.IsChecked);
            // Subscribers receive the item after its state has already been updated.
            CheckedChanged?.Invoke(Item);
        }

        /// <summary>
        /// Sets the checkbox state in the user interface.
        /// </summary>
        /// <param name="isChecked">True to check the checkbox; otherwise, false.</param>
        private void SetChecked(bool isChecked)
        {
            BindedObject.UpdateHtml(ElementId + $":{RADIO_INPUT}", HtmlAction.SetChecked, isChecked.ToString());
        }

        /// <summary>
        /// Handles visibility changes of the item; updates the UI to show or hide this element accordingly.
        /// </summary>
        private void Item_VisibleChanged()
        {
            // This runs only on VisibleChanged, so an item that is already hidden before
            // population is not hidden by this handler.
            BindedObject.UpdateHtml(ElementId, Item.Visible ? HtmlAction.Show : HtmlAction.Hide, "none");
        }
    }
}
