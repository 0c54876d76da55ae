namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

/// <summary>An object a HTML table shows as a row or a column (a marker: the table finds its rows by the object itself).</summary>
public interface ITableDataObject
{
}
