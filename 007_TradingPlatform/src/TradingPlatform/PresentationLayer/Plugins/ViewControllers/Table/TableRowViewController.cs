/*
 * Represents one table row as a template-based controller that owns one cell controller per
 * column. A cell is created, initialized and populated as soon as it is added. Each cell carries
 * the row's data object and a column's data object, so the provider can resolve its content.
 * Removal and disposal keep the cell list and the rendered cells in step.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table
{
    public class TableRowViewController : TemplateViewController
    {
        public ITableDataObject DataObject { get; }
        private readonly List<TableCellViewController> _tableCells;

        public TableRowViewController(IHtmlBindable bindedObject, string parentId, ITableDataObject dataObject)
            : base(bindedObject, HtmlRenderer.Html.TemplateType.TableRow, parentId)
        {
            DataObject = dataObject;
            _tableCells = new List<TableCellViewController>();
        }

        public void AddCell(ITableCellDataProvider dataProvider, ITableDataObject columnDataObject)
        {
            // The cell template depends on the row: a row whose template is TableHeader gets
            // header cells, and any other row gets ordinary cells. Every cell renders under this
            // row's ElementId.
            var tableCell = new TableCellViewController(BindedObject,
                TemplateName == HtmlRenderer.Html.TemplateType.TableHeader
                    ? HtmlRenderer.Html.TemplateType.TableHeaderCell
                    : HtmlRenderer.Html.TemplateType.TableCell, ElementId, new Models.TableCellContext
                    {
                        DataProvider = dataProvider,
                        ColumnDataObject = columnDataObject,
                        RowDataObject = DataObject
                    });

            tableCell.Initialize();
            tableCell.Populate();

            _tableCells.Add(tableCell);
        }

        public void RemoveCell(ITableDataObject columnDataObject)
        {
            // Columns are matched with object.Equals, and only the first matching cell is removed;
            // an unknown column is ignored.
            var cell = _tableCells.FirstOrDefault(x => Equals(columnDataObject, x.Context.ColumnDataObject));
            if (cell == null)
                return;

            _tableCells.Remove(cell);
            cell.Dispose();
        }

        public override void Dispose()
        {
            base.Dispose();
            // Cells are disposed after the row's own base disposal, and the list is then cleared,
            // so a later call has nothing left to dispose.
            foreach (var cell in _tableCells)
            {
                cell.Dispose();
            }
            _tableCells.Clear();
        }
    }
}
