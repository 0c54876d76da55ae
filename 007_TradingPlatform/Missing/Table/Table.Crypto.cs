using System.Collections.Generic;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;

namespace TradingPlatform.PresentationLayer.Renderers.Table;

/// <summary>Members the crypto balances panel calls on the grid, absent from the repository (written from their callers).</summary>
public partial class Table
{
    /// <summary>A panel's own text for a total cell (null or nothing keeps the column's own text).</summary>
    public event TableFormatTotalHandler TableFormatTotal
    {
        add => formatTotalHandler += value;
        remove => formatTotalHandler -= value;
    }

    /// <summary>
    /// Sets the filter's conditions at once, one group per column (as the column filter menus build them). With apply
    /// the filter is turned on (while any condition is left) and run over the rows; without it the conditions are only
    /// kept, the filter stays as it was until it is turned on.
    /// </summary>
    public void UpdateFilters(List<ConditionBase> conditions, bool apply)
    {
        filterAlert.SystemConditions = new List<ConditionGroupBase>();
        foreach (var column in (conditions ?? new List<ConditionBase>()).GroupBy(c => (c as TableAlertCondition)?.ColumnIndex ?? -1))
        {
            var group = new ConditionGroupBase();
            group.Conditions.AddRange(column);
            filterAlert.SystemConditions.Add(group);
        }
        if (!apply)
            return;
        filterAlert.Enabled = filterAlert.SystemConditions.Count > 0;
        _isFiltered = filterAlert.Enabled;
        UpdateForceUpdateColumns();
        ApplyAlertFilter();
    }
}
