/*
 * View controller for one P&L alert entry built from the message template, with a text element and
 * Flatten and Cancel buttons whose ids are prefixed by the entry's ElementId. Clicking a button
 * runs the matching handler of the ZalvimexPLAlertMessageItem, then raises OnClose so the owner
 * can remove and dispose the entry. Dispose also removes the entry's element from the page.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace TorbeNia
{
    class ZalvimexPLAlertMessageItemViewController : TemplateViewController
    {
        private const string MESSAGE_TEMPLATE = "message";
        private const string FLATTEN_BUTTON_TEMPLATE = "flatten";
        private const string CANCEL_BUTTON_TEMPLATE = "cancel";

        /// <summary>
        /// Raised after either button's handler has run; the controller does not dispose itself
        /// when it raises this event.
        /// </summary>
        public event Action<ZalvimexPLAlertMessageItemViewController> OnClose;

        public string MessageText
        {
            get => messageText;
            // Setting the text also writes it to the "{ElementId}:text" element of the page.
            private set
            {
                messageText = value;
                this.BindedObject.UpdateHtml($"{this.ElementId}:text", HtmlAction.UpdateDOM, value);
            }
        }
        public ZalvimexPLAlertMessageItem MessageItem { get; private set; }

        private readonly ButtonViewController flattenButtonController;
        private readonly ButtonViewController cancelButtonController;
        private string messageText;

        public ZalvimexPLAlertMessageItemViewController(IHtmlBindable bindedObject, ZalvimexPLAlertMessageItem message, string parentId = null)
            : base(bindedObject, MESSAGE_TEMPLATE, parentId)
        {
            MessageItem = message;
            // Child ids are built from ElementId, for example "{ElementId}:flatten", so several
            // entries on one page keep separate buttons.
            this.flattenButtonController = new ButtonViewController(bindedObject, $"{this.ElementId}:{FLATTEN_BUTTON_TEMPLATE}");
            this.cancelButtonController = new ButtonViewController(bindedObject, $"{this.ElementId}:{CANCEL_BUTTON_TEMPLATE}");

        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.flattenButtonController?.Initialize();
            this.cancelButtonController?.Initialize();

            // Initialization sends the item's text to the page through the MessageText setter.
            MessageText = MessageItem.Text;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.flattenButtonController?.Populate();
            this.cancelButtonController?.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.flattenButtonController.Click += FlattenButtonController_Click;
            this.cancelButtonController.Click += CancelButtonController_Click;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            // Mirrors SubscribeEvents, so each handler is attached once and detached once.
            this.flattenButtonController.Click -= FlattenButtonController_Click;
            this.cancelButtonController.Click -= CancelButtonController_Click;
        }

        public override void Dispose()
        {
            base.Dispose();
            this.flattenButtonController?.Dispose();
            this.cancelButtonController?.Dispose();

            // The entry's root element is removed from the page last, after the buttons are
            // disposed.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Remove, null);
        }

        public override void Localize()
        {
            if (this.flattenButtonController != null)
            {
                this.flattenButtonController.Text = loc._("Flatten");
            }

            if (this.cancelButtonController != null)
            {
                // A custom cancel caption is also passed through loc._; a null or empty one falls
                // back to Cancel.
                this.cancelButtonController.Text = string.IsNullOrEmpty(this.MessageItem.CustomCancelButtonText) ? loc._("Cancel") : loc._(MessageItem.CustomCancelButtonText);
            }
        }

        private void CancelButtonController_Click(object sender, EventArgs e)
        {
            // The item's handler runs before OnClose, so it acts while the entry still exists.
            this.MessageItem.OnCancelHandler?.Invoke();
            this.OnClose?.Invoke(this);
        }

        private void FlattenButtonController_Click(object sender, EventArgs e)
        {
            this.MessageItem.OnFlattenHandler?.Invoke();
            this.OnClose?.Invoke(this);
        }
    }
}
