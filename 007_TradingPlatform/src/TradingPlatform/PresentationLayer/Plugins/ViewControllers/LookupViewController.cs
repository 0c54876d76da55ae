/*
 * Base for lookup inputs made of a label, a value input and a clickable main element, with derived
 * classes deciding what a click does. The constructor derives the value-text and combo ids from
 * ElementId and makes the value element the container. OnInitialize ties the label to the value
 * element, and SubscribeEvents wires focus on the value element to select its whole text and
 * clicks on the main element to the abstract OnComboClicked. Enability and visibility overrides
 * forward the current state to the value, outer and label elements, and UnsubscribeEvents removes
 * exactly the two handlers that SubscribeEvents added.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer.DataBinding;

    /// <summary>
    /// This class represents a wrapper for HTML input type Lookup.
    /// </summary>
    public abstract class LookupViewController : ViewController
    {
        /// <summary>
        /// Built in the constructor from ElementId, e.g. "symbol" gives "symbol_ValueText" and
        /// "symbol_Combo"; read-only so derived classes can rely on them.
        /// </summary>
        protected readonly string valueTextId,
                                  comboId;

        private string _label;
        /// <summary>
        /// Gets or sets label string.
        /// </summary>
        public string Label
        {
            get => _label;
            set
            {
                if (_label == value) return;
                _label = value;
                BindedObject.UpdateHtml(LabelId, HtmlAction.SetInnerHtml, _label);
            }
        }

        /// <summary>
        /// Initializes new instance.
        /// </summary>
        /// <param name="bindedObject">Visual container.</param>
        /// <param name="elementId">Element id.</param>
        public LookupViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {
            valueTextId = ElementId + "_ValueText";
            comboId = ElementId + "_Combo";

            ContainerId = ValueId;
        }

        /// <inheritdoc/>
        protected override void OnInitialize()
        {
            base.OnInitialize();
            // Setting the label's for attribute to ValueId links the label to the value input, so
            // clicking the caption focuses the input.
            BindedObject.UpdateHtml(LabelId, HtmlAction.SetAttributeFor, ValueId);
        }

        /// <inheritdoc/>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            BindedObject.AddEventHandler(ValueId, HtmlEvent.Focus, OnLookupFocus, true, "function(){return null;}");
            BindedObject.AddEventHandler(MainElementId, HtmlEvent.Click, OnComboClicked, true, "function(){return null;}");
        }

        private void OnLookupFocus(string elementId, dynamic args)
        {
            // Selecting all text on focus lets a typed search replace the previous value instead
            // of appending to it.
            BindedObject.UpdateHtml(ValueId, HtmlAction.SetSelectAll, null);
        }

        /// <inheritdoc/>
        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            // The "lookup" argument travels with both Enable and Disable, so the host receives the
            // same tag in either state.
            BindedObject.UpdateHtml(ValueId, Enabled ? HtmlAction.Enable : HtmlAction.Disable, "lookup");
        }

        /// <inheritdoc/>
        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            // The whole element is collapsed when hidden, and the label additionally gets "True"
            // or "False" from bool.ToString.
            BindedObject.UpdateHtml(ElementId, Visible ? HtmlAction.Show : HtmlAction.Collapse, true);
            BindedObject.UpdateHtml(LabelId, HtmlAction.SetVisible, Visible.ToString());
        }

        /// <inheritdoc/>
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            BindedObject.RemoveEventHandler(ValueId, HtmlEvent.Focus, OnLookupFocus);
            BindedObject.RemoveEventHandler(MainElementId, HtmlEvent.Click, OnComboClicked);
        }

        /// <summary>
        /// Implemented by derived classes to react when the main element is clicked; called only
        /// while the handler registered in SubscribeEvents is attached.
        /// </summary>
        protected abstract void OnComboClicked(string elementId, dynamic args);
    }
}
