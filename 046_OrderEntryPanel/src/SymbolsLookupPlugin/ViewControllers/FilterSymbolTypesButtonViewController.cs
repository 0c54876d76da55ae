/*
 * Drives a symbol-type filter dropdown. On each populate it marks every SymbolType as allowed
 * (known to the core, plus Synthetic when synthetics exist, then narrowed or excluded by
 * Filtration) and enabled (offered by an allowed connection), then lists the types that are both.
 * Checkbox changes are stored in a per-type dictionary that keeps user selections across
 * repopulation. SelectedSymbolTypes and the status text are both derived from these flags, and an
 * empty selection means every available type counts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace SymbolsLookupPlugin.ViewControllers;

public class FilterSymbolTypesButtonViewController : FilterButtonViewController
{
    private readonly Func<IEnumerable<Connection>> getAllowedConnections;
    private readonly Dictionary<SymbolType, DependFilterationItem> SelectedSymbolTypesDict;

    /// <summary>
    /// With no available type checked, every allowed and enabled type is returned, so an empty
    /// selection acts as no filter rather than as an empty result.
    /// </summary>
    public IList<SymbolType> SelectedSymbolTypes =>
        IsFilterApplied
            ? SelectedSymbolTypesDict.Where(x => x.Value.Allowed && x.Value.Enabled && x.Value.Selected).Select(x => x.Key).ToList()
            : SelectedSymbolTypesDict.Where(x => x.Value.Allowed && x.Value.Enabled).Select(x => x.Key).ToList();

    public SymbolLookupViewControllerFiltration Filtration { get; set; }

    /// <summary>
    /// A type that is checked but is no longer allowed or enabled does not count, so stale
    /// selections alone never turn the filter on.
    /// </summary>
    protected override bool IsFilterApplied => SelectedSymbolTypesDict.Any(x => x.Value.Allowed && x.Value.Enabled && x.Value.Selected);

    public FilterSymbolTypesButtonViewController(IHtmlBindable bindedObject, string elementId, Func<IEnumerable<Connection>> getAllowedConnections)
        : base(bindedObject, elementId)
    {
        this.getAllowedConnections = getAllowedConnections;

        // One entry per enum value is created up front, so indexing by any SymbolType in
        // OnItemCheckedChanged cannot miss; Selected survives repopulation.
        // (Distinct: the core's SymbolType names some values twice.)
        SelectedSymbolTypesDict = Enum.GetValues(typeof(SymbolType)).Cast<SymbolType>().Distinct().ToDictionary(x => x, x => new DependFilterationItem());
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        var symbolTypes = Core.Instance.SymbolTypes.ToList();
        var connectionSymbolTypes = this.getAllowedConnections().SelectMany(c => c.BusinessObjects.SymbolTypes).ToList();
        // Synthetic is added to both lists so it passes both the Allowed and Enabled checks below.
        if (Core.Instance.Synthetics.Count > 0)
        {
            symbolTypes.Add(SymbolType.Synthetic);
            connectionSymbolTypes.Add(SymbolType.Synthetic);
        }

        // A null Filtration or list leaves the allowed types unrestricted, as does any filtration
        // type other than Exclude or Narrow.
        if (Filtration?.SymbolTypelist != null)
        {
            if (this.Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Exclude)
                symbolTypes = symbolTypes.Except(this.Filtration.SymbolTypelist).ToList();
            else if (this.Filtration.FiltrationType == SymbolLookupViewControllerFiltrationType.Narrow)
                symbolTypes = symbolTypes.Intersect(this.Filtration.SymbolTypelist).ToList();
        }

        // Allowed and Enabled are recomputed on every populate, while Selected is left as the user
        // set it.
        foreach (var kvpSymbolType in SelectedSymbolTypesDict)
        {
            kvpSymbolType.Value.Allowed = symbolTypes.Contains(kvpSymbolType.Key);
            kvpSymbolType.Value.Enabled = connectionSymbolTypes.Contains(kvpSymbolType.Key);
        }

        var menuItems = SelectedSymbolTypesDict.Where(x => x.Value.Allowed).Where(x => x.Value.Enabled).Select(x => new TableStringFilterMenuItem
        {
            Key = x.Key.ToString(),
            IsChecked = x.Value.Selected,
            Tag = x.Key
        }).ToList();

        // With zero or one available type there is nothing to choose, so the button is hidden and
        // the early return leaves the previous menu items and status untouched.
        Visible = menuItems.Count > 1;

        if (!Visible)
            return;

        menuItems.Sort((x, y) => x.Key.CompareTo(y.Key));
        filterMenu.Items = menuItems;
        filterMenu.ColumnName = loc.key("Type");
        UpdateFilterStatus();
    }

    protected override void OnItemCheckedChanged(TableStringFilterMenuItem menuItem)
    {
        // Tags are set to a SymbolType in OnPopulate; items carrying any other tag are ignored.
        if (menuItem.Tag is SymbolType type)
            SelectedSymbolTypesDict[type].Selected = menuItem.IsChecked;

        base.OnItemCheckedChanged(menuItem);
    }

    protected override void OnClearFilter()
    {
        base.OnClearFilter();

        foreach (var item in this.SelectedSymbolTypesDict)
            item.Value.Selected = false;

        OnFiltrationChanged();
        // Repopulating rebuilds the menu so that every checkbox shows the cleared state.
        Populate();
    }

    public override void UpdateFilterStatus()
    {
        var allAllowedTypesCount = this.SelectedSymbolTypesDict.Values.Count(x => x.Allowed);
        var selectedTypesCount = IsFilterApplied
            ? this.SelectedSymbolTypesDict.Where(x => x.Value.Selected).Count()
            : allAllowedTypesCount;

        // For example, with 5 allowed types and 2 checked the text reads "Types 2/5"; with nothing
        // checked both counts match and it reads "All Types".
        var text = selectedTypesCount == allAllowedTypesCount
            ? loc._("All Types")
            : string.Format(loc._("Types {0}/{1}"), selectedTypesCount, allAllowedTypesCount);

        BindedObject.UpdateHtml(ValueId, HtmlAction.Content, text);
    }
}

/// <summary>
/// Per-type flags: Selected is set by the user, Allowed by the core and Filtration, and Enabled by
/// the connections.
/// </summary>
public class DependFilterationItem
{
    public bool Selected { get; set; }

    public bool Allowed { get; set; }

    public bool Enabled { get; set; }
}
