/*
 * Wraps one CheckBoxViewController in a template built on "checkboxElement" and exposes its label
 * and checked state as Text and Checked. Populate, initialize and event subscription each run the
 * base step first, then the checkbox's. A change reported by the checkbox is raised again as this
 * controller's own value change. SetCheckedState sets the box between SuspendEvents and
 * ReleaseEvents, and visibility changes are pushed to the bound HTML element.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.ExporterScreen.ViewControllers
{
    internal class RootCheckBoxTemplateViewController : TemplateViewController
    {
        protected CheckBoxViewController checkbox;

        public string Text
        {
            get => this.checkbox.Label;
            set => this.checkbox.Label = value;
        }

        public virtual bool Checked
        {
            get => this.checkbox.Checked;
            set => this.checkbox.Checked = value;
        }

        public RootCheckBoxTemplateViewController(IHtmlBindable bindedObject, string parentId) : base(bindedObject, "checkboxElement", parentId)
        {
            // The checkbox binds to the same object and to the element id the base constructor
            // produced for this template.
            this.checkbox = new CheckBoxViewController(base.BindedObject, base.ElementId);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkbox.Populate();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.checkbox.Initialize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.checkbox.ValueChanged += Checkbox_ValueChanged;
        }

        protected virtual void Checkbox_ValueChanged(ViewController viewController)
        {
            // Passes this rather than the inner checkbox, so listeners receive the template
            // controller.
            base.OnValueChanged(this);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.checkbox.ValueChanged -= Checkbox_ValueChanged;
        }

        internal void SetCheckedState(bool state)
        {
            base.SuspendEvents();
            this.checkbox.Checked = state;
            base.ReleaseEvents();
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            BindedObject.UpdateHtml(ElementId, Visible ? HtmlAction.Show : HtmlAction.Hide, "none");
        }
    }
}
