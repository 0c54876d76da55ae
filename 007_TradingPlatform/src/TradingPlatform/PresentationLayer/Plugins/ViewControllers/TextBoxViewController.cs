/*
 * Binds a label and a text input in the page to a Label and a Text property. Setting either
 * property writes it into the DOM only when the value changes. OnInitialize ties the label to the
 * input element, OnPopulate writes the current text, and browser events on the input flow back
 * through TextChanged into Text. The readonly triggerOnInput flag chooses, once at construction,
 * whether the input or the change event is used, so subscribe and unsubscribe always pair on the
 * same event.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using TradingPlatform.BusinessLayer.DataBinding;

    /// <summary>
    /// View controller that represents the text box and its label.
    /// </summary>
    public class TextBoxViewController : ViewController
    {
        private string label;
        private string text;
        /// <summary>
        /// With true, text is taken on each browser input event, that is each edit. With false, it
        /// is taken only on the change event, when the user commits the edit.
        /// </summary>
        private readonly bool triggerOnInput;

        /// <summary>
        /// Triggers when <see cref="Text"/> of <see cref="TextBoxViewController"/> has been changed
        /// </summary>
        public event Action OnTextChanged;

        /// <summary>
        /// Label of the text box.
        /// </summary>
        [Bindable("label")]
        public string Label
        {
            get => this.label;
            set
            {
                // The DOM update is skipped when SetValue reports no change.
                if (this.SetValue(ref this.label, value))
                {
                    // The label is written as inner HTML, so any markup in a localized label is
                    // rendered rather than shown as text.
                    this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetInnerHtml, this.label);
                }
            }
        }

        /// <summary>
        /// Value of the text box.
        /// </summary>
        [Bindable("text")]
        public string Text
        {
            get => this.text;
            set
            {
                if (this.SetValue(ref this.text, value))
                {
                    // When the change comes from the browser, this writes the same value back to
                    // the input before raising the value-changed notification.
                    this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetValueString, this.text);
                    this.OnValueChanged();
                }
            }
        }

        /// <summary>
        /// Intiates a new instance of TextBoxViewController
        /// </summary>
        /// <param name="bindedObject"></param>
        /// <param name="elementId"></param>
        /// <param name="triggerOnInput"></param>
        public TextBoxViewController(IHtmlBindable bindedObject, string elementId, bool triggerOnInput = false)
            : base(bindedObject, elementId)
        {
            this.triggerOnInput = triggerOnInput;
        }

        /// <inheritdoc />
        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Points the label's for attribute at the input element, so that clicking the label
            // focuses the input.
            this.BindedObject.UpdateHtml(this.LabelId, HtmlAction.SetAttributeFor, this.ValueId);
        }

        /// <inheritdoc />
        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetValueString, this.Text);
        }

        /// <inheritdoc />
        protected override void SubscribeEvents()
        {
            // The event chosen here must match the one in UnsubscribeEvents; both read the same
            // readonly flag.
            this.BindedObject.AddEventHandler(this.ValueId, this.triggerOnInput ? BrowserEvents.Input : BrowserEvents.Change, this.TextChanged, true, BrowserEventsData.Text);
            this.BindedObject.AddEventHandler(this.ValueId, BrowserEvents.Focus, this.OnFocus, true, BrowserEventsData.Text);
            this.BindedObject.AddEventHandler(this.ValueId, BrowserEvents.Blur, this.OnBlur, true, BrowserEventsData.Text);
            // Blur and FocusOut both route to the same handler, so either one ends up in OnBlur.
            this.BindedObject.AddEventHandler(this.ValueId, BrowserEvents.FocusOut, this.OnBlur, true, BrowserEventsData.Text);
        }

        private void OnFocus(string arg1, object arg2)
        {
            // Each focus selects the whole current text, so typing replaces it.
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetSelectAll, null);
        }

        /// <inheritdoc />
        protected override void UnsubscribeEvents()
        {
            this.BindedObject.RemoveEventHandler(this.ValueId, this.triggerOnInput ? BrowserEvents.Input : BrowserEvents.Change, this.TextChanged);
            this.BindedObject.RemoveEventHandler(this.ValueId, BrowserEvents.Focus, this.OnFocus);
            this.BindedObject.RemoveEventHandler(this.ValueId, BrowserEvents.Blur, this.OnBlur);
            this.BindedObject.RemoveEventHandler(this.ValueId, BrowserEvents.FocusOut, this.OnBlur);
        }

        private void OnBlur(string arg1, object arg2)
        {
        }

        /// <inheritdoc />
        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            // The disabled attribute receives the negated Enabled value as "True" or "False".
            this.BindedObject.UpdateHtml(this.ValueId, HtmlAction.SetDisabled, (!this.Enabled).ToString());
        }

        /// <summary>
        /// Processes the change or input event from the browser.
        /// </summary>
        protected void TextChanged(string elementId, object args)
        {
            // Event payloads that are not strings are ignored, so neither Text nor OnTextChanged
            // is touched.
            if (args is string s)
            {
                this.Text = s;
                // OnTextChanged fires on every string event, even when the Text setter found the
                // value unchanged and raised no value-changed notification.
                this.OnTextChanged?.Invoke();
            }
        }
    }
}
