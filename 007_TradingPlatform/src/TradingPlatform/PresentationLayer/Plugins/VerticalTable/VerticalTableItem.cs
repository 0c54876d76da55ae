/*
 * Adapts a VerticalTableInfoItem to a table row with four columns: the localized name, a value
 * fetched from a data provider by the info key, and the group and sort-index columns, which start
 * hidden. The table calls GetCellValue once per column. Row visibility follows the info item's
 * Visible and Hidden flags.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace TradingPlatform.PresentationLayer.Plugins.VerticalTable;

using System;
using System.Collections.Generic;

public class VerticalTableItem : TableItem
{
    private readonly ITableItemDataProvider manager;
    private readonly VerticalTableInfoItem info;
    /// <summary>
    /// Static and shared by every row, so changing a definition here affects all vertical table
    /// rows. Columns 2 and 3 start with Visible false and Hidden true.
    /// </summary>
    private static readonly List<TableColumnDefinition> columns =
    [
        new TableColumnDefinition(loc.key("Name"),
            TableComparingType.String, 70, true, false),
        new TableColumnDefinition(loc.key("Value"),
            TableComparingType.String, 70, true, false),
        new TableColumnDefinition(loc.key("Group"),
            TableComparingType.String, 70, true, false)
        {
            Visible = false, Hidden = true,
        },
        new TableColumnDefinition(loc.key("Sort index"),
            TableComparingType.Int, 70, true, false)
        {
            Visible = false, Hidden = true,
        },
    ];

    public override List<TableColumnDefinition> ColumnsDefinition => columns;

    public override bool Visible
    {
        // Setting this to true does not show a row whose info is Hidden, because the setter writes
        // only Visible.
        get => info.Visible && !info.Hidden;
        set => info.Visible = value;
    }

    public string InfoKey => info?.Key;

    public VerticalTableItem()
    {
    }

    public VerticalTableItem(VerticalTableInfoItem info, ITableItemDataProvider manager)
    {
        this.info = info;
        this.DataObject = info;
        this.manager = manager;
    }

    public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true,
        bool showUnit = true)
    {
        string value = null;
        object rawValue = null;
        switch (columnIndex)
        {
            case 0:
                rawValue = loc._(info.ItemName, null, string.Empty);
                break;
            case 1:
                // The value column skips the formatting below, because the provider returns both
                // the raw value and the text.
                return manager.GetValue(info.Key, RequireFormattedValue, showUnit);
            case 2:
                rawValue = loc._(info.GroupName, null, string.Empty);
                break;
            case 3:
                rawValue = info.SortIndex;
                break;
        }

        // Only the other columns reach this point. For example, a sort index of 1000 returns
        // (1000, "1000"), and an unknown column index returns (null, null).
        if (RequireFormattedValue && value == null && rawValue != null)
            value = rawValue.ToString();

        return new ValueTuple<object, string>(rawValue, value);
    }

    public override string ToString()
    {
        return InfoKey;
    }
}
