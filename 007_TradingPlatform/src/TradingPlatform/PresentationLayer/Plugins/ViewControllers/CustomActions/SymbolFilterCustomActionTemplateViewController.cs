/*
 * Custom action row that configures a symbol filter: a drop-down picks the filter kind and a
 * symbol lookup picks the symbol. Both values live in the shared settings holder under the
 * FilterType and Symbol keys. The constructor reads them into fields and OnPopulate pushes them
 * into the controls. The change handlers write them back through the property setters and raise
 * the value-changed notification.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{

    internal class SymbolFilterCustomActionTemplateViewController : CustomActionTemplateViewController
    {
        DropDownViewController FilterTypeDropDown;
        SymbolLookupViewController SymbolLookup;
        SymbolFilterType filterType;
        Symbol selectedSymbol;

        protected SymbolFilterType FilterType
        {
            get => this.filterType;
            set
            {
                this.filterType = value;
                // Stored as an int, matching the int values the drop-down items carry, so the
                // constructor's cast back to SymbolFilterType round-trips.
                this.settingsHolder[LocalIdentifiers.FilterType].Value = (int)value;
            }
        }

        protected Symbol SelectedSymbol
        {
            get => this.selectedSymbol;
            set
            {
                // A null symbol is ignored, so clearing the lookup keeps the last chosen symbol in
                // the settings.
                if (value is null)
                    return;

                // The symbol is resolved again through Core from its info, and that resolved
                // instance is the one stored.
                this.selectedSymbol = Core.Instance.GetSymbol(value.CreateInfo());
                this.settingsHolder[LocalIdentifiers.Symbol].Value = this.selectedSymbol;
            }
        }

        public SymbolFilterCustomActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, string parentId = null)
            : base(bindedObject, ActionNames.symbolFilter, actionType, actionWrapper, parentId)
        {
            this.FilterTypeDropDown = new DropDownViewController(bindedObject, this.ElementId + LocalIdentifiers.FilterTypeDropDown);
            this.SymbolLookup = new SymbolLookupViewController(bindedObject, this.ElementId + LocalIdentifiers.SymbolLookup);
            // Fields are set directly so that construction writes nothing back. The stored filter
            // type must be a boxed int or SymbolFilterType and the symbol a Symbol or null, or
            // these casts throw.
            this.filterType = (SymbolFilterType)this.settingsHolder[LocalIdentifiers.FilterType].Value;
            this.selectedSymbol = (Symbol)this.settingsHolder[LocalIdentifiers.Symbol].Value;
        }

        #region Overrides

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.FilterTypeDropDown.Initialize();
            this.SymbolLookup.Initialize();
            // Item values 0, 1 and 2 are cast straight to SymbolFilterType on selection, so they
            // must stay aligned with that enum.
            this.FilterTypeDropDown.Items = new List<ComboItem>
            {
                new ComboItem(LocalIdentifiers.FilterTypeAll, 0),
                new ComboItem(LocalIdentifiers.FilterTypeCurrent, 1),
                new ComboItem(LocalIdentifiers.FilterTypeSymbol, 2),
            };
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.FilterTypeDropDown.Populate();
            this.SymbolLookup.Populate();
            // The current filter is matched by boxed int value; with no match the selection is
            // null.
            this.FilterTypeDropDown.SelectedItem = this.FilterTypeDropDown.Items.FirstOrDefault(x => x.Value.Equals((int)this.FilterType));
            this.SymbolLookup.SelectedSymbol = this.SelectedSymbol;
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.FilterTypeDropDown.ValueChanged += this.FilterTypeDropDown_ValueChanged;
            this.SymbolLookup.ValueChanged += this.SymbolLookup_ValueChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.FilterTypeDropDown.ValueChanged -= this.FilterTypeDropDown_ValueChanged;
            this.SymbolLookup.ValueChanged -= this.SymbolLookup_ValueChanged;
        }

        public override void Dispose()
        {
            // Handlers are detached here as well as in UnsubscribeEvents, so disposal leaves none
            // attached either way.
            if (this.FilterTypeDropDown is not null)
            {
                this.FilterTypeDropDown.ValueChanged -= this.FilterTypeDropDown_ValueChanged;
                this.FilterTypeDropDown.Dispose();
            }

            if (this.SymbolLookup is not null)
            {
                this.SymbolLookup.ValueChanged -= this.SymbolLookup_ValueChanged;
                this.SymbolLookup.Dispose();
            }

            base.Dispose();
        }

        #endregion

        void FilterTypeDropDown_ValueChanged(ViewController sender)
        {
            // A cleared selection leaves the filter unchanged.
            if (this.FilterTypeDropDown.SelectedItem is null)
                return;

            this.FilterType = (SymbolFilterType)this.FilterTypeDropDown.SelectedItem.Value;
            // Example: picking an item whose value casts to SymbolFilterType.Symbol shows the
            // lookup; any other kind hides it, and the stored symbol is kept.
            this.SymbolLookup.Visible = this.FilterType == SymbolFilterType.Symbol;
            this.OnValueChanged(null);
        }

        void SymbolLookup_ValueChanged(ViewController sender)
        {
            this.SelectedSymbol = this.SymbolLookup.SelectedSymbol;
            this.OnValueChanged(null);
        }
    }
}
