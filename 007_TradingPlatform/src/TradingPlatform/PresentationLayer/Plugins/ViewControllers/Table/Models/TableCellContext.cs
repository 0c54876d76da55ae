/*
 * Groups a cell's data provider with its row and column data objects; init-only setters fix them
 * after creation.
 */
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Models;

public class TableCellContext
{
    public ITableCellDataProvider DataProvider { get; init; }

    public ITableDataObject RowDataObject { get; init; }

    public ITableDataObject ColumnDataObject { get; init; }
}
