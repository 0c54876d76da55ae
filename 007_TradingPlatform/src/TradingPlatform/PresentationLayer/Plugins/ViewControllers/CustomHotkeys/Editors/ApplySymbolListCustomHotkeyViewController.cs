/*
 * Edits an apply-symbol-list hotkey with a drop-down of symbol lists. OnPopulate reloads the
 * available lists into a name-keyed dictionary and fills the drop-down from it, preselecting the
 * stored list by name. A change in the drop-down looks the chosen name up in that dictionary,
 * stores the list on the hotkey information and raises DataChanged.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomHotkeys.Editors;

#region Usings

using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

#endregion


internal class ApplySymbolListCustomHotkeyViewController : CustomHotkeyViewController
{
    private readonly ApplySymbolListCustomHotkeyInformation customInfo;

    private readonly DropDownViewController symbolListDropDown;

    /// <summary>
    /// Maps each list name to its list; it is rebuilt on every populate.
    /// </summary>
    private readonly IDictionary<string, SymbolList> symbolLists;

    public ApplySymbolListCustomHotkeyViewController(IHtmlBindable bindedObject, ApplySymbolListCustomHotkeyInformation customInfo, string id = null)
        : base(bindedObject, customInfo, "CustomHotkeyViewController", id)
    {
        this.customInfo = customInfo;
        symbolLists = new Dictionary<string, SymbolList>();
        symbolListDropDown = new DropDownViewController(bindedObject, $"{ElementId}_select");
    }

    /// <inheritdoc />
    protected override void OnInitialize()
    {
        base.OnInitialize();

        symbolListDropDown.Initialize();
        BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "symbol-list-selection");
    }

    /// <inheritdoc />
    protected override void OnPopulate()
    {
        base.OnPopulate();

        if (customInfo != null)
        {
            symbolLists.Clear();

            foreach (var list in customInfo.GetAvailableSymbolLists())
            {
                // Uses indexer assignment, so a later list with a name already used replaces the
                // earlier one, and only one entry per name reaches the drop-down.
                symbolLists[list.Name] = list;
            }

            PopulateDropDown();
        }
    }

    /// <inheritdoc />
    protected override void SubscribeEvents()
    {
        base.SubscribeEvents();

        symbolListDropDown.ValueChanged += SymbolListDropDown_ValueChanged;
    }

    /// <inheritdoc />
    protected override void UnsubscribeEvents()
    {
        base.UnsubscribeEvents();

        symbolListDropDown.ValueChanged -= SymbolListDropDown_ValueChanged;
    }

    /// <inheritdoc />
    public override void Dispose()
    {
        base.Dispose();

        symbolListDropDown.Dispose();
    }

    private void SymbolListDropDown_ValueChanged(ViewController a)
    {
        // The selection is stored only when the item value is a string found among the loaded
        // lists; DataChanged is raised either way.
        if (symbolListDropDown.SelectedItem?.Value is string value &&
            symbolLists.TryGetValue(value, out var symbolList))
        {
            customInfo.SelectedSymbolList = symbolList;
        }

        RaiseDataChanged();
    }

    private void PopulateDropDown()
    {
        // With no lists, Items are left as they were, but the drop-down is still populated.
        if (symbolLists?.Count > 0)
        {
            symbolListDropDown.Items = symbolLists.Values.Select(l => new ComboItem(l.Name, l.Name)).ToList();

            if (customInfo.SelectedSymbolList != null)
            {
                // If no item carries the stored list's name, FirstOrDefault yields null and
                // nothing is selected.
                symbolListDropDown.SelectedItem = symbolListDropDown.Items.FirstOrDefault(IsSelectedSymbolList);
            }
        }

        symbolListDropDown.Populate();
    }

    private bool IsSelectedSymbolList(ComboItem a)
    {
        // Called only when SelectedSymbolList is non-null; it compares the item value with that
        // list's name.
        return a.Value.Equals(customInfo.SelectedSymbolList.Name);
    }
}
