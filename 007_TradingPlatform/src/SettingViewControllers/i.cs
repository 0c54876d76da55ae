/*
 * Editors for single setting items. SymbolItemViewController is a removable row wrapping a symbol
 * lookup and is used by the symbol list. AccountSettingItemViewController binds an account lookup
 * to a setting. ActionSettingItemViewController shows a button that invokes the delegate stored as
 * the setting's value, plus an optional label. Each editor builds its child controls in the
 * constructor, initializes and populates them after the base, and writes selections straight into
 * the setting item before raising OnValueChanged.
 */
namespace SettingViewControllers {
    internal sealed class SymbolItemViewController : RemovableItemViewController {
        private readonly TradingPlatform.PresentationLayer.Plugins.ViewControllers.SymbolLookupViewController symbolLookup;

        /// <summary>
        /// Public so the symbol list can remove exactly this entry from its list value.
        /// </summary>
        public readonly TradingPlatform.BusinessLayer.SettingItemSymbol SymbolSettingItem;

        /// <summary>
        /// The template id is a fixed string, and the lookup shares this row's ElementId.
        /// </summary>
        public SymbolItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItemSymbol settingItem, string containerId = null) : base(bindedObject, g.qf.냖냁(), containerId) {
            SymbolSettingItem = settingItem;
            symbolLookup = new(bindedObject, ElementId);
        }

        protected override void OnInitialize() {
            base.OnInitialize();

            symbolLookup.Initialize();
        }

        protected override void OnPopulate() {
            base.OnPopulate();

            symbolLookup.Populate();
            // A value that is not a Symbol, such as null on a newly added entry, shows no
            // selection.
            symbolLookup.SelectedSymbol = SymbolSettingItem.Value as TradingPlatform.BusinessLayer.Symbol;
            // The label is set again every time the row is repopulated.
            Localize();
        }

        protected override void SubscribeEvents() {
            base.SubscribeEvents();

            symbolLookup.ValueChanged += OnSymbolChanged;
        }

        protected override void UnsubscribeEvents() {
            base.UnsubscribeEvents();

            symbolLookup.ValueChanged -= OnSymbolChanged;
        }

        protected override void UpdateEnability() => symbolLookup.Enabled = Enabled;

        protected override void UpdateVisibility() => symbolLookup.Visible = Visible;

        public override void Localize() {
            base.Localize();

            // The label is the setting's text passed through localization.
            symbolLookup.Label = TradingPlatform.BusinessLayer.loc._(SymbolSettingItem.Text, null, g.qf.냖냱());
        }

        public override void Dispose() {
            symbolLookup.Dispose();

            base.Dispose();
        }

        private void OnSymbolChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender) {
            // The item is the same object held in the parent's list, so the list value reflects
            // the new symbol without copying.
            SymbolSettingItem.Value = symbolLookup.SelectedSymbol;
            OnValueChanged();
        }
    }

    internal class AccountSettingItemViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewController {
        public TradingPlatform.PresentationLayer.Plugins.ViewControllers.AccountLookupViewController AccountLookup;

        public AccountSettingItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string containerId = null) : base(bindedObject, settingItem, g.qf.낰냼(), containerId) => AccountLookup = new(bindedObject, ElementId);

        protected override void OnInitialize() {
            base.OnInitialize();

            AccountLookup.Initialize();
        }

        protected override void OnPopulate() {
            base.OnPopulate();

            AccountLookup.Populate();
            // A value that is not an Account shows no selection.
            AccountLookup.SelectedAccount = SettingItem.Value as TradingPlatform.BusinessLayer.Account;
        }

        protected override void UpdateVisibility() {
            if (AccountLookup != null)
                AccountLookup.Visible = Visible;
        }

        protected override void UpdateEnability() {
            if (AccountLookup != null)
                AccountLookup.Enabled = Enabled;
        }

        protected override void SubscribeEvents() {
            base.SubscribeEvents();

            AccountLookup.ValueChanged += OnAccountChanged;
        }

        protected override void UnsubscribeEvents() {
            base.UnsubscribeEvents();

            AccountLookup.ValueChanged -= OnAccountChanged;
        }

        private void OnAccountChanged(TradingPlatform.PresentationLayer.Plugins.ViewControllers.ViewController sender) {
            // The selection is stored first, so handlers of the change read the new account.
            SettingItem.Value = AccountLookup.SelectedAccount;
            OnValueChanged();
        }

        public override void Localize() {
            base.Localize();

            AccountLookup.Label = TradingPlatform.BusinessLayer.loc._(SettingItem.Text, null, g.qf.냖냠());
        }

        public override void Dispose() {
            base.Dispose();

            AccountLookup.Dispose();
        }
    }

    internal sealed class ActionSettingItemViewController : TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewController {
        private TradingPlatform.BusinessLayer.SettingItemAction actionSettingItem;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController button;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.LabelViewController label;

        /// <summary>
        /// The main element gets a suffixed id, separate from the button, which uses ElementId.
        /// </summary>
        protected override string MainElementId => ElementId + g.qf.너낲();

        public ActionSettingItemViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string containerId = null) : base(bindedObject, settingItem, g.qf.냖낔(), containerId) {
            // The typed view of the setting, used by OnButtonClick to reach the delegate.
            actionSettingItem = settingItem as TradingPlatform.BusinessLayer.SettingItemAction;
            button = new(bindedObject, ElementId);
            label = new(bindedObject, ElementId + g.qf.냎냎());
        }

        protected override void OnInitialize() {
            base.OnInitialize();

            button.Initialize();
        }

        protected override void OnPopulate() {
            base.OnPopulate();

            button.Populate();
            button.Text = TradingPlatform.BusinessLayer.loc._(SettingItem.Text, null, g.qf.냖냩());
            label.Populate();
            // Both texts are localized in the same way. The label text comes from the action
            // item's LabelText.
            label.Text = TradingPlatform.BusinessLayer.loc._(((TradingPlatform.BusinessLayer.SettingItemAction)SettingItem).LabelText, null, g.qf.냖냩());
            // The label shows only when its localized text is non-empty.
            label.Visible = !string.IsNullOrEmpty(label.Text);
        }

        protected override void SubscribeEvents() {
            base.SubscribeEvents();

            button.Click += OnButtonClick;
        }

        protected override void UnsubscribeEvents() {
            base.UnsubscribeEvents();

            button.Click -= OnButtonClick;
        }

        /// <summary>
        /// If the value is not a SettingItemActionDelegate, the cast yields null and the click does
        /// nothing. Otherwise the delegate is invoked with null.
        /// </summary>
        private void OnButtonClick(object sender, System.EventArgs e) => (actionSettingItem.Value as TradingPlatform.BusinessLayer.SettingItemActionDelegate)?.Invoke(null);

        protected override void UpdateEnability() {
            // Only enabled state is mirrored. Visibility is not overridden here.
            if (button != null)
                button.Enabled = Enabled;
            if (label != null)
                label.Enabled = Enabled;
        }

        /// <summary>
        /// Refreshes only the button text. The label text is set in OnPopulate.
        /// </summary>
        public override void Localize() => button.Text = TradingPlatform.BusinessLayer.loc._(SettingItem.Text, null, g.qf.냖냩());

        public override void Dispose() {
            base.Dispose();

            button.Dispose();
            label.Dispose();
            // Drops the reference to the setting after the controls are disposed.
            actionSettingItem = null;
        }
    }
}
