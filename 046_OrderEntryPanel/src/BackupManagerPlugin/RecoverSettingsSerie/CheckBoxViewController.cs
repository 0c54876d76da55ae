/*
 * Models a checkbox as an input "<id>:input" with a label "<id>:button" linked to it through
 * SetFor, wrapping a ButtonViewController on the same element id to receive clicks. Initialize and
 * Populate are forwarded to the inner button. The button's Click is raised again as this control's
 * Click only while Enabled. IsChecked, Text and the enabled state reach the page as HTML updates
 * on the input and the label.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BackupManagerPlugin.RecoverSettingsSerie
{
    internal class CheckBoxViewController : ViewController
    {
        private readonly ButtonViewController button;
        private bool isChecked;
        private string text;

        public event EventHandler Click;

        public bool IsChecked
        {
            get => this.isChecked;
            set
            {
                this.isChecked = value;
                // The bool is sent as text with SetAttribute, and the update is sent even when the
                // value is unchanged.
                this.BindedObject.UpdateHtml($"{this.ElementId}:input", HtmlAction.SetAttribute, this.isChecked.ToString());
            }
        }

        public virtual string Text
        {
            get => text;
            set
            {
                // Text starts null, so assigning null, or the same text again, sends no HTML
                // update.
                if (text == value) { return; }
                text = value;
                this.BindedObject.UpdateHtml($"{this.ElementId}:button", HtmlAction.SetInnerHTML, this.text);
            }
        }

        public CheckBoxViewController(IHtmlBindable bindedObject, string elementId) : base(bindedObject, elementId)
        {
            this.button = new ButtonViewController(this.BindedObject, elementId);
            // Links the label to the input, so a click on the label acts on the checkbox in the
            // page.
            this.BindedObject.UpdateHtml($"{this.ElementId}:button", HtmlAction.SetFor, $"{this.ElementId}:input");
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.button.Populate();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.button.Initialize();
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            // SetOptionalAttribute receives the inverse of Enabled, e.g. "True" when the control
            // is disabled.
            this.BindedObject.UpdateHtml($"{this.ElementId}:input", HtmlAction.SetOptionalAttribute, (!this.Enabled).ToString());
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.button.Click += this.Button_Click;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.button.Click -= this.Button_Click;
        }

        public override void Dispose()
        {
            this.button.Dispose();
            base.Dispose();
        }

        private void Button_Click(object sender, EventArgs e)
        {
            // Clicks that still reach the button while the control is disabled are dropped here.
            if (this.Enabled)
            {
                this.Click?.Invoke(this, e);
            }
        }
    }
}
