/*
 * Row object for the mapping table's header rows, telling the cell provider whether the row lists
 * parent or child symbols.
 */
namespace LocalCopyTradingPanel.BusinessLayer.SymbolsMapping.Table
{
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

	public class SymbolsMappingHeaderDataObject : ITableDataObject
	{
		public ICopyTradingSymbolsMapper CopyTradingSymbolsMapper { get; init; }

		public bool IsParent { get; init; }
	}
}
