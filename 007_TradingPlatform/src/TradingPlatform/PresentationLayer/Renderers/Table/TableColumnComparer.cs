/*
 * Two orderings for table columns. One sorts by display position; the other sorts by menu position
 * and then by column index. Both fall back to a culture-sensitive comparison of the header text
 * when the numbers tie.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table;

using System;
using System.Collections.Generic;

public class TableColumnComparer : IComparer<TableColumn>
{
    public int Compare(TableColumn x, TableColumn y)
    {
        // The difference is negative when x is displayed before y.
        int result = x.DisplayIndex - y.DisplayIndex;

        if (result == 0)
            result = string.Compare(x.HeaderText, y.HeaderText);

        return result;
    }
}

public class TableColumnInMenuComparer : IComparer<TableColumn>
{
    public int Compare(TableColumn x, TableColumn y)
    {
        int result = x.MenuIndex - y.MenuIndex;

        if (result == 0)
            result = x.Index - y.Index;

        if (result == 0)
            result = string.Compare(x.HeaderText, y.HeaderText);

        return result;
    }
}
