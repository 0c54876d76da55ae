/*
 * Shows a message label and an action button inside one templated element, used as the placeholder
 * when a list has no items. The parent sets LabelText and ButtonText and listens to ButtonClick.
 * Initialize, populate and dispose go to both children after the base class runs. A click on the
 * inner button is raised again from this controller.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TradingPlatform.PresentationLayer.Plugins.Arbitrage
{
    class EmptyListViewController : TemplateViewController
    {
        private ButtonViewController actionButton;
        private LabelViewController messageLabel;

        /// <summary>
        /// Backing delegate for ButtonClick; it stays null until a handler is added, which is why
        /// OnButtonClick invokes it with a null check.
        /// </summary>
        private Action<object, EventArgs> buttonClickHandler;

        public event Action<object, EventArgs> ButtonClick
        {
            add => buttonClickHandler += value;
            remove => buttonClickHandler -= value;
        }

        protected override HtmlInsertPosition HtmlInsertPosition => HtmlInsertPosition.AfterBegin;
        public string LabelText
        {
            // Both properties pass straight through to the child controllers; with a missing child
            // the getter returns an empty string and the setter drops the value.
            get => messageLabel?.Text ?? string.Empty;
            set
            {
                if (messageLabel != null) messageLabel.Text = value;
            }
        }

        public string ButtonText
        {
            get => actionButton?.Text ?? string.Empty;
            set
            {
                if (actionButton != null) actionButton.Text = value;
            }
        }

        public EmptyListViewController(IHtmlBindable bindedObject, string containerId) : base(bindedObject, g.qf.냞내(), containerId)
        {
            // Both children take this controller's ElementId as their container, so they render
            // inside its template.
            actionButton = new ButtonViewController(bindedObject, ElementId);
            messageLabel = new LabelViewController(bindedObject, ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            actionButton?.Initialize();
            messageLabel?.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            actionButton?.Populate();
            messageLabel?.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            // Unlike the other overrides, this has no null check, so it relies on the constructor
            // having created actionButton.
            actionButton.Click += OnButtonClick;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            actionButton.Click -= OnButtonClick;
        }

        protected override void UpdateVisibility()
        {
            // Shows or hides this element according to Visible.
            BindedObject.UpdateHtml(ElementId, Visible ? HtmlAction.SetVisible : HtmlAction.SetHidden, g.qf.냎낷());
        }

        public override void Dispose()
        {
            base.Dispose();
            actionButton?.Dispose();
            messageLabel?.Dispose();
        }

        private void OnButtonClick(object sender, EventArgs e)
        {
            // Raised with this controller as sender and a new EventArgs, so subscribers never see
            // the inner button or its arguments.
            buttonClickHandler?.Invoke(this, new EventArgs());
        }
    }
}
