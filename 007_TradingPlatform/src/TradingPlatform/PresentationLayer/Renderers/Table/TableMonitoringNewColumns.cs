/*
 * Collects the indexes of added columns, without duplicates and in the order first added, until a
 * caller drains them.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table;

using System;
using System.Collections.Generic;
using System.Linq;

public class TableMonitoringNewColumns
{
    public bool Active = true;
    readonly List<int> newColumns = new List<int>();

    public bool HasNewColumns
    {
        get
        {
            return newColumns.Count > 0;
        }
    }

    public void ColumnWasAdded(int column)
    {
        if (!newColumns.Contains(column))
            newColumns.Add(column);
    }

    public int[] GetNewColumns()
    {
        // Copies the list and then clears it, so each index is returned once. A second call
        // returns an empty array until more columns are added.
        int[] result = newColumns.ToArray();
        newColumns.Clear();
        return result;
    }
}
