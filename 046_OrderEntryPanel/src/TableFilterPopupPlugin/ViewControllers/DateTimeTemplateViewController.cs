/*
 * Wraps a DateTimeViewController inside an HTML template and adds a label to it. The inner
 * controller is created in the constructor against this template's ElementId. Initialize, Populate
 * and Dispose on the wrapper are passed on to it in the same order. The wrapper's date reads and
 * writes the inner controller's date directly, its ValueChanged is raised with the inner
 * controller as the argument, and its visibility and enabled state are copied to the inner
 * controller whenever they change.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;


namespace TableFilterPopupPlugin.ViewControllers
{
    sealed class DateTimeTemplateViewController : TemplateViewController
    {
        private readonly DateTimeViewController dtViewController;

        private string text;

        public DateTime? SelectedDate
        {
            get => dtViewController.SelectedDate;
            set => dtViewController.SelectedDate = value;
        }

        public string Text
        {
            get => text;
            set
            {
                // Setting the same text again does not touch the HTML.
                if (text == value)
                {
                    return;
                }

                text = value;
                BindedObject.UpdateHtml(LabelId, HtmlAction.Set, text);
            }
        }

        public DateTimeTemplateViewController(IHtmlBindable bindedObject, string templateName, string parentId = null) : base(bindedObject, templateName, parentId)
        {
            // Assigned only after the base constructor has run, so the overrides below check for
            // null in case they are called before this point.
            dtViewController = new DateTimeViewController(bindedObject, ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            dtViewController.Initialize();
            // Handlers subscribed to the wrapper receive the inner controller as their argument,
            // not the wrapper.
            dtViewController.ValueChanged += DtViewController_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            dtViewController.Populate();
        }

        public override void Dispose()
        {
            if (dtViewController != null)
            {
                // The handler is detached before the inner controller is disposed, so no event
                // from it reaches a disposed wrapper.
                dtViewController.ValueChanged -= DtViewController_ValueChanged;
                dtViewController.Dispose();
            }
            base.Dispose();
        }

        private void DtViewController_ValueChanged(ViewController viewController)
        {
            OnValueChanged(viewController);
        }

        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();
            if (dtViewController != null)
            {
                dtViewController.Visible = Visible;
            }
        }

        protected override void UpdateEnability()
        {
            base.UpdateEnability();
            if (dtViewController != null)
            {
                dtViewController.Enabled = Enabled;
            }
        }

    }
}
