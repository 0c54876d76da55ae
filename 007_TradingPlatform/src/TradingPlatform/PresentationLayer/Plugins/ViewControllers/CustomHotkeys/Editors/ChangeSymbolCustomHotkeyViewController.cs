/*
 * Edits a change-symbol hotkey with a symbol lookup. The stored symbol is shown on populate, and
 * each lookup change is copied back to the hotkey information and reported through DataChanged.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

#region Usings

using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

#endregion


internal class ChangeSymbolCustomHotkeyViewController : CustomHotkeyViewController
{
    private readonly ChangeSymbolCustomHotkeyInformation customInfo;

    private readonly SymbolLookupViewController symbolLookup;

    public ChangeSymbolCustomHotkeyViewController(IHtmlBindable bindedObject, ChangeSymbolCustomHotkeyInformation customInfo, string id = null)
        : base(bindedObject, customInfo, "CustomHotkeyViewController", id)
    {
        this.customInfo = customInfo;
        // The lookup is bound to the element whose id is ElementId plus _name.
        symbolLookup = new SymbolLookupViewController(bindedObject, $"{ElementId}_name");
    }

    /// <inheritdoc />
    protected override void OnInitialize()
    {
        base.OnInitialize();

        symbolLookup.Initialize();
        BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "symbol-lookup");
    }

    /// <inheritdoc />
    protected override void OnPopulate()
    {
        base.OnPopulate();
        // The stored symbol is set before Populate, so the populated lookup shows the hotkey's
        // symbol.
        symbolLookup.SelectedSymbol = customInfo.Symbol;
        symbolLookup.Populate();
    }

    /// <inheritdoc />
    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();
        symbolLookup.ValueChanged += SymbolLookup_ValueChanged;
    }

    /// <inheritdoc />
    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();
        symbolLookup.ValueChanged -= SymbolLookup_ValueChanged;
    }

    /// <inheritdoc />
    public override void Dispose()
    {
        // The base editor is disposed first, then the lookup.
        base.Dispose();
        symbolLookup.Dispose();
    }

    private void SymbolLookup_ValueChanged(ViewController a)
    {
        // Whatever the lookup now holds is stored without checks, then the parent is told through
        // DataChanged.
        customInfo.Symbol = symbolLookup.SelectedSymbol;
        RaiseDataChanged();
    }
}
