/*
 * Holds the state of one symbol-map row: an on/off flag, a symbol and a loading flag. Each setter
 * goes through SetValue, so bound views see the change, while ParentSymbolMap can be set only at
 * creation.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace LocalCopyTradingPanel.Models;

public class DependencySymbolMapModel : BindableEntity, ITableDataObject
{
    //
    // Fields
    //
    private bool           enabled;
    private Symbol?        symbol;
    private bool           isLoading;

    //
    // Properties
    //
    public SymbolMapModel? ParentSymbolMap { get; init; }

    /// <summary>
    /// These Bindable names are the keys that views bind to, and ChildSymbolViewController binds to
    /// "enabled" and "isLoading" by these exact strings.
    /// </summary>
    [Bindable("enabled")]
    public bool Enabled 
    {
        get => enabled;
        set => SetValue(ref enabled, value);
    }
    
    [Bindable("symbol")]
    public Symbol? Symbol 
    {
        get => symbol;
        set => SetValue(ref symbol, value);
    }
    
    [Bindable("isLoading")]
    public bool IsLoading 
    {
        get => isLoading;
        set => SetValue(ref isLoading, value);
    }

    //
    // Methods
    //
    public override string ToString()
    {
        // Gives text such as "True - " followed by the symbol's text, and an unset symbol leaves
        // nothing after the dash.
        return $"{Enabled} - {Symbol}";
    }
}
