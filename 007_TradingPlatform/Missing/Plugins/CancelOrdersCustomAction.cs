using TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// Base of the cancel-orders custom actions: by its filter it cancels the orders of all symbols, of the symbol of its
/// target (the alert's current symbol) or of a chosen symbol.
/// </summary>
internal abstract class CancelOrdersCustomAction : CustomAction
{
    private SymbolFilterType filterType;
    private Symbol selectedSymbol;

    protected CancelOrdersCustomAction(ICustomActionContext context)
        : base(context)
    { }

    protected CancelOrdersCustomAction(CancelOrdersCustomAction origin)
        : base(origin)
    {
        this.filterType = origin.filterType;
        this.selectedSymbol = origin.selectedSymbol;
    }

    /// <summary>The name the orders' cancel requests carry.</summary>
    protected string SendingSource => this.GetType().Name;

    public override void Execute(object obj)
    {
        if (!this.Enabled)
            return;

        switch (this.filterType)
        {
            case SymbolFilterType.All:
                this.Execute();
                break;
            case SymbolFilterType.Current:
                var symbol = obj as Symbol ?? (obj as ICurrentSymbol)?.CurrentSymbol;
                if (symbol != null)
                    this.Execute(symbol);
                break;
            case SymbolFilterType.Symbol:
                if (this.selectedSymbol != null)
                    this.Execute(this.selectedSymbol);
                break;
        }
    }

    protected abstract void Execute(Symbol symbol);

    protected abstract void Execute();

    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            settings.Add(new SettingItemInteger(LocalIdentifiers.FilterType, (int)this.filterType));
            settings.Add(new SettingItemSymbol(LocalIdentifiers.Symbol, this.selectedSymbol));
            return settings;
        }
        set
        {
            base.Settings = value;
            var holder = new SettingsHolder(value);
            if (holder.TryGetValue(LocalIdentifiers.FilterType, out var filter) && filter.Value is int filterValue)
                this.filterType = (SymbolFilterType)filterValue;
            if (holder.TryGetValue(LocalIdentifiers.Symbol, out var symbol))
                this.selectedSymbol = symbol.Value as Symbol;
        }
    }

    internal static new IList<SettingItem> DefaultSettings
    {
        get
        {
            var settings = CustomAction.DefaultSettings;
            settings.Add(new SettingItemInteger(LocalIdentifiers.FilterType, (int)SymbolFilterType.Current));
            settings.Add(new SettingItemSymbol(LocalIdentifiers.Symbol, null));
            return settings;
        }
    }
}
