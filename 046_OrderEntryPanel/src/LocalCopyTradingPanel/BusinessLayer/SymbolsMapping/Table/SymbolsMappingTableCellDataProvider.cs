/*
 * Supplies each cell of the symbols mapping table, where rows are header objects or dependency
 * models and columns are symbol maps. A null column asks for the row caption. A SymbolMapModel
 * column yields a cell that carries a view controller factory, which the table calls later, and a
 * binding model. Any other row or column type gives null.
 */
namespace LocalCopyTradingPanel.BusinessLayer.SymbolsMapping.Table
{
	using System.Linq;
	using Models;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Models;
	using ViewControllers.Table;

	public class SymbolsMappingTableCellDataProvider : ITableCellDataProvider
	{
		public object? GetCellData(ITableDataObject rowDataObject, ITableDataObject? columnDataObject)
		{
			if (rowDataObject is SymbolsMappingHeaderDataObject headerDataObject)
			{
				if (columnDataObject == null)
				{
					return !headerDataObject.IsParent
						? "Child symbol"
						: "Parent symbol";
				}

				if (columnDataObject is SymbolMapModel symbolMapModel)
				{
					return new ViewControllerTableCellData
					{
						CreateViewControllerFunc = (browser, parentId) =>
						{
							// The header's IsParent flag picks a parent symbol selector for the
							// parent row and a child symbol selector for the child row, each tied
							// to that side's connection.
							if (headerDataObject.IsParent)
							{
								return new ParentSymbolViewController(
									browser,
									symbolMapModel.ParentSymbol?.ConnectionId,
									parentId);
							}
							else
							{
								return new ChildSymbolViewController(
									browser,
									parentId,
									"childSymbol",
									symbolMapModel.ChildSymbol?.ConnectionId);
							}
						},
						BindingContext = symbolMapModel
					};
				}
			}
			else if (rowDataObject is DependencySymbolsMapsModel dependencySymbolsMapModel)
			{
				if (columnDataObject == null)
				{
					return dependencySymbolsMapModel.DependencyModel.ToString();
				}

				if (columnDataObject is SymbolMapModel symbolMapModel)
				{
					// FirstOrDefault leaves the binding context null when this dependency has no
					// map for the column's parent map.
					var dependencySymbolMapModel = dependencySymbolsMapModel.Maps.FirstOrDefault(m => object.Equals(m.ParentSymbolMap, symbolMapModel));

					return new ViewControllerTableCellData
					{
						CreateViewControllerFunc = (browser, parentId) => new ChildSymbolViewController(
							browser,
							parentId,
							"symbol",
							dependencySymbolsMapModel.DependencyModel.ConnectionId),
						BindingContext = dependencySymbolMapModel
					};
				}
			}

			return null;
		}
	}
}
