namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

/// <summary>An object a HTML table shows as a row or a column, told apart by its id.</summary>
public interface ITableDataObject
{
    string Id { get; }
}
