/*
 * Renders a parent symbol row with a delete button and a symbol lookup, each addressed by the
 * row's element id plus a suffix. A non-empty connection id restricts the lookup by accounts of
 * that connection. Initialize and populate are passed on to both controls, and BindContext wires
 * the button to the context's deleteCommand and the lookup to its parentSymbol value. Dispose
 * releases both before the base.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace LocalCopyTradingPanel.ViewControllers.Table;

public class ParentSymbolViewController : TemplateViewController
{
    //
    // Fields
    //
    private readonly ButtonViewController deleteButton;
    private readonly SymbolLookupViewController symbolLookup;

    //
    // Constructors
    //
    public ParentSymbolViewController(IHtmlBindable bindedObject, string connectionId, string? parentId = null)
        : base(bindedObject, "parentSymbol", parentId)
    {
        deleteButton = new ButtonViewController(bindedObject, ElementId + ":trash");
        symbolLookup = new SymbolLookupViewController(bindedObject, ElementId + ":symbol");
        // A null or empty connection id leaves the lookup's Filtration unset here.
        if (!string.IsNullOrEmpty(connectionId))
            symbolLookup.Filtration = new SymbolLookupViewControllerFiltration
            {
                FiltrationType = SymbolLookupViewControllerFiltrationType.ByAccounts,
                ConnectionIds = [connectionId]
            };
    }

    //
    // Methods
    //
    protected override void OnInitialize()
    {
        base.OnInitialize();
        deleteButton.Initialize();
        symbolLookup.Initialize();
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        deleteButton.Populate();
        symbolLookup.Populate();
    }

    protected override void BindContext()
    {
        base.BindContext();
        // The button gets this row's binding context before its command binding is applied.
        deleteButton.BindingContext = BindingContext;
        Bind(deleteButton, "command", "deleteCommand").ApplyValue();
        // The symbol binding name is fixed as "parentSymbol", while ChildSymbolViewController
        // takes it from its caller.
        Bind(symbolLookup, "symbol", "parentSymbol").ApplyValue();
    }

    public override void Dispose()
    {
        deleteButton.Dispose();
        symbolLookup.Dispose();
        base.Dispose();
    }
}
