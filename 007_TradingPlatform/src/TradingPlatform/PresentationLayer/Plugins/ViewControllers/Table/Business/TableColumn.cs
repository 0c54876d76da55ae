/*
 * Holds the table data object for one column, set once in the constructor and exposed read-only
 * through DataObject.
 */
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Business;

public class TableColumn
{
    private readonly ITableDataObject _dataObject;

    public ITableDataObject DataObject => _dataObject;

    public TableColumn(ITableDataObject dataObject)
    {
        _dataObject = dataObject;
    }
}
