/*
 * Renders one child symbol row made of a checkbox and a symbol lookup, both addressed by the row's
 * element id plus a suffix. A non-empty connection id filters the lookup by accounts of that
 * connection. Initialize and populate are passed on to both controls. BindContext ties them to the
 * row's enabled, isLoading and symbol values, and Dispose releases both before the base.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace LocalCopyTradingPanel.ViewControllers.Table;

public class ChildSymbolViewController : TemplateViewController
{
    //
    // Fields
    //
    private readonly string symbolBindingName;
    private readonly CheckBoxViewController checkBox;
    private readonly SymbolLookupViewController symbolLookup;

    //
    // Constructors
    //
    public ChildSymbolViewController(IHtmlBindable bindedObject, string parentId, string symbolBindingName, string connectionId)
        : base(bindedObject, "childSymbol", parentId)
    {
        this.symbolBindingName  = symbolBindingName;
        checkBox = new CheckBoxViewController(bindedObject, ElementId + ":checkbox");
        symbolLookup = new SymbolLookupViewController(bindedObject, ElementId + ":symbol");
        // A null or empty connection id leaves Filtration unset here.
        if (!string.IsNullOrEmpty(connectionId))
            symbolLookup.Filtration = new SymbolLookupViewControllerFiltration
            {
                FiltrationType = SymbolLookupViewControllerFiltrationType.ByAccounts,
                ConnectionIds  = [connectionId]
            };
    }
    
    //
    // Methods
    //
    protected override void OnInitialize()
    {
        base.OnInitialize();
        checkBox.Initialize();
        symbolLookup.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        checkBox.Populate();
        symbolLookup.Populate();
    }
    
    protected override void BindContext()
    {
        base.BindContext();
        // Disables the checkbox while loading, since the converter inverts isLoading and true
        // becomes enabled false.
        Bind(checkBox, "enabled", "isLoading").WithConvertor(new ValueConverter<bool>(v => !v)).ApplyValue();
        Bind(checkBox, "checked", "enabled").ApplyValue();
        Bind(symbolLookup, "enabled").ApplyValue();
        Bind(symbolLookup, "symbol", symbolBindingName).ApplyValue();
        // The predicate lets this binding act only when its argument is not this row's own lookup.
        Bind(symbolLookup, "isLoading").WithPredicate(e => e != symbolLookup).ApplyValue();
    }

    public override void Dispose()
    {
        checkBox.Dispose();
        symbolLookup.Dispose();
        // Both child controls are released before the base controller.
        base.Dispose();
    }
}
