/*
 * Wraps a symbol lookup control as the editor for one setting item whose value is a Symbol. Each
 * lifecycle step (initialize, populate, localize, dispose) and the enabled and visible state are
 * forwarded to the lookup. On populate, the lookup's selection is seeded from the setting value.
 * When the user picks a symbol, the selection is written back to the setting and this controller
 * raises its own value-changed notification.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;

    public class SettingItemSymbolViewController : SettingItemViewController
    {
        private readonly SymbolLookupViewController symbolLookup;

        public SettingItemSymbolViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.낰냋(), parentId)
        {
            // The lookup gets this controller's ElementId, so both address the same HTML element.
            this.symbolLookup = new SymbolLookupViewController(bindedObject, this.ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.symbolLookup.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.symbolLookup.Populate();
            // The 'as' cast leaves the selection null when the setting value is not a Symbol.
            this.symbolLookup.SelectedSymbol = this.SettingItem.Value as Symbol;
            this.Localize();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.symbolLookup.ValueChanged += new ViewControllerValueChangedHandler(this.OnSymbolChanged);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.symbolLookup.ValueChanged -= new ViewControllerValueChangedHandler(this.OnSymbolChanged);
        }

        protected override void UpdateEnability()
        {
            this.symbolLookup.Enabled = base.Enabled;
        }

        protected override void UpdateVisibility()
        {
            this.symbolLookup.Visible = base.Visible;
        }

        public override void Localize()
        {
            base.Localize();
            // The label is re-read from SettingItem.Text on every Localize, so a language change
            // updates it without repopulating.
            this.symbolLookup.Label = loc._(this.SettingItem.Text, null, g.qf.냖냅());
        }

        public override void Dispose()
        {
            this.symbolLookup.Dispose();
            base.Dispose();
        }

        private void OnSymbolChanged(ViewController sender)
        {
            // The setting is written before OnValueChanged, so listeners already see the new
            // symbol on the setting item.
            this.SettingItem.Value = this.symbolLookup.SelectedSymbol;
            this.OnValueChanged(null);
        }
    }
}
