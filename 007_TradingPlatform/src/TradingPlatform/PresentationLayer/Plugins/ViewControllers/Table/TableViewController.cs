/*
 * Drives an HTML table from two bindable observable collections, one of column objects and one of
 * row objects, and keeps a grid of row controllers and their cells in step with them. Replacing
 * either collection rebuilds its side of the grid and moves the change subscription to the new
 * collection. Later Add, Remove and Reset notifications then add or remove single columns or rows.
 * Each row, header or body, holds one cell per known column, created through the shared cell data
 * provider. Pinned columns are kept apart from the bound ones, so rebinding and clearing touch
 * only unpinned columns.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Abstractions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table.Business;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Table
{
    public class TableViewController : ViewController
    {
        #region Constants

        /// <summary>
        /// These are the element ids of the table sections that header and body rows render into;
        /// each is passed as the parent id of a row.
        /// </summary>
        public const string HEAD = "head";
        public const string BODY = "body";

        #endregion

        #region Properties

        /// <summary>
        /// Backing fields of the bound collections. The setters below keep exactly one
        /// CollectionChanged subscription, on the current instance.
        /// </summary>
        private ObservableCollection<ITableDataObject> _columnsObjects;
        private ObservableCollection<ITableDataObject> _rowsObjects;
        private readonly ITableCellDataProvider _dataProvider;
        /// <summary>
        /// Pinned columns come only from AddColumn with isPinned true; the bound collection and its
        /// events only ever touch _unpinnedColumns.
        /// </summary>
        private readonly List<TableColumn> _pinnedColumns;
        private readonly List<TableColumn> _unpinnedColumns;
        /// <summary>
        /// Header rows are added only by AddHeader and are not tied to the rows collection, so
        /// rebinding or resetting rows leaves them in place.
        /// </summary>
        private readonly List<TableRowViewController> _headerRows;
        private readonly List<TableRowViewController> _bodyRows;


        [Bindable("columns")]
        private ObservableCollection<ITableDataObject> ColumnsObjects
        {
            get => _columnsObjects;
            set
            {
                // The old collection is kept so its handler can be detached once SetValue reports
                // a change; an unchanged value returns early and keeps the current cells.
                var old = _columnsObjects;
                if (!SetValue(ref _columnsObjects, value))
                    return;

                if (old != null)
                {
                    old.CollectionChanged -= ColumnsCollectionChanged;
                }

                // Every unpinned cell is removed from all rows before the list is cleared, and
                // pinned cells stay. For example, with two header rows, three body rows and four
                // bound columns, twenty cell removals run before the new columns are added.
                foreach (var column in _unpinnedColumns)
                {
                    foreach (var headerRow in _headerRows)
                    {
                        headerRow.RemoveCell(column.DataObject);
                    }

                    foreach (var bodyRow in _bodyRows)
                    {
                        bodyRow.RemoveCell(column.DataObject);
                    }
                }
                _unpinnedColumns.Clear();
                // A null collection leaves the table with only pinned columns and no subscription.
                if (_columnsObjects == null)
                    return;

                foreach (var column in _columnsObjects)
                {
                    // Each item goes through AddColumn, which appends a cell to every existing
                    // row.
                    AddColumn(column, false);
                }
                _columnsObjects.CollectionChanged += ColumnsCollectionChanged;
            }
        }

        [Bindable("rows")]
        private ObservableCollection<ITableDataObject> RowsObjects
        {
            get => _rowsObjects;
            set
            {
                var old = _rowsObjects;
                if (!SetValue(ref _rowsObjects, value))
                    return;

                if (old != null)
                {
                    old.CollectionChanged -= RowsCollectionChanged;
                }

                // Body rows are always rebuilt from scratch, and a null collection leaves the body
                // empty.
                RemoveRows();
                if (_rowsObjects == null)
                    return;

                // The loop variable holds a row object despite its name; each one becomes a new
                // body row with one cell per current column.
                foreach (var column in _rowsObjects)
                {
                    AddRow(column);
                }
                _rowsObjects.CollectionChanged += RowsCollectionChanged;
            }
        }

        #endregion

        #region Constructor

        public TableViewController(IHtmlBindable bindedObject, string elementId, ITableCellDataProvider dataProvider)
            : base(bindedObject, elementId)
        {
            _dataProvider = dataProvider;
            _pinnedColumns = new List<TableColumn>();
            _unpinnedColumns = new List<TableColumn>();
            _headerRows = new List<TableRowViewController>();
            _bodyRows = new List<TableRowViewController>();
        }

        #endregion

        #region Methods

        public void AddHeader(ITableDataObject dataObject)
        {
            // Header rows go into the HEAD section and receive cells for all current columns when
            // they are created.
            var row = CreateRow(HEAD, dataObject);
            _headerRows.Add(row);
        }

        public void AddRow(ITableDataObject dataObject)
        {
            var row = CreateRow(BODY, dataObject);
            _bodyRows.Add(row);
        }

        /// <summary>
        /// Existing rows get the new cell appended after their current cells, pinned or not, while
        /// rows created later place pinned cells before unpinned ones.
        /// </summary>
        public void AddColumn(ITableDataObject dataObject, bool isPinned = false)
        {
            var column = new TableColumn(dataObject);
            if (isPinned)
            {
                _pinnedColumns.Add(column);
            }
            else
            {
                _unpinnedColumns.Add(column);
            }

            foreach (var headerRow in _headerRows)
            {
                headerRow.AddCell(_dataProvider, column.DataObject);
            }

            foreach (var bodyRow in _bodyRows)
            {
                bodyRow.AddCell(_dataProvider, column.DataObject);
            }
        }

        public void RemoveColumn(ITableDataObject dataObject)
        {
            // Only unpinned columns are searched, so a pinned column cannot be removed through
            // this method, and an unknown one is ignored.
            var column = _unpinnedColumns.FirstOrDefault(x => Equals(x.DataObject, dataObject));
            if (column == null)
                return;

            RemoveColumn(column);
        }

        private void RemoveColumn(TableColumn column)
        {
            // The column leaves _unpinnedColumns before ColumnsObjects.Remove runs. That Remove
            // raises CollectionChanged, whose handler calls back into RemoveColumn with the same
            // object, finds nothing and returns, so each cell is removed only once.
            _unpinnedColumns.Remove(column);
            ColumnsObjects.Remove(column.DataObject);

            foreach (var headerRow in _headerRows)
            {
                headerRow.RemoveCell(column.DataObject);
            }

            foreach (var bodyRow in _bodyRows)
            {
                bodyRow.RemoveCell(column.DataObject);
            }
        }

        public override void Dispose()
        {
            // Body rows are disposed through RemoveRows and header rows in the loop below. The
            // column lists are only cleared, since the cells belong to the rows.
            RemoveRows();
            _pinnedColumns.Clear();
            _unpinnedColumns.Clear();
            foreach (var header in _headerRows)
            {
                header.Dispose();
            }
            _headerRows.Clear();
            base.Dispose();
        }

        /// <summary>
        /// Pinned cells are added before unpinned ones, so a new row shows pinned columns first,
        /// then bound columns in the order they were added.
        /// </summary>
        private TableRowViewController CreateRow(string sectionElementId, ITableDataObject dataObject)
        {
            var row = new TableRowViewController(BindedObject, sectionElementId, dataObject);
            row.Initialize();
            row.Populate();

            foreach (var column in _pinnedColumns)
            {
                row.AddCell(_dataProvider, column.DataObject);
            }

            foreach (var column in _unpinnedColumns)
            {
                row.AddCell(_dataProvider, column.DataObject);
            }

            return row;
        }

        private void RemoveRow(ITableDataObject dataObject)
        {
            // The variable holds a row controller. It leaves _bodyRows first, so the
            // CollectionChanged raised by RowsObjects.Remove re-enters here, finds no row and
            // returns, and the row is disposed only once.
            var column = _bodyRows.FirstOrDefault(x => Equals(x.DataObject, dataObject));
            if (column == null)
                return;

            _bodyRows.Remove(column);
            RowsObjects.Remove(dataObject);
            column.Dispose();
        }

        private void RemoveRows()
        {
            foreach (var row in _bodyRows)
            {
                row.Dispose();
            }
            _bodyRows.Clear();
        }

        #endregion

        #region Events

        private void ColumnsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Reset:
                    // A ToArray snapshot is iterated because RemoveColumn removes items from
                    // _unpinnedColumns during the loop.
                    foreach (var column in _unpinnedColumns.ToArray())
                    {
                        RemoveColumn(column);
                    }
                    break;
                case NotifyCollectionChangedAction.Add:
                    if (e.NewItems == null)
                        break;

                    // OfType skips items that are not ITableDataObject instead of failing on a
                    // cast.
                    foreach (var item in e.NewItems.OfType<ITableDataObject>())
                    {
                        AddColumn(item, false);
                    }
                    break;
                // Move and Replace are ignored, so reordering or replacing items in the bound
                // collection leaves the rendered columns as they are.
                case NotifyCollectionChangedAction.Move:
                    break;
                case NotifyCollectionChangedAction.Remove:
                    if (e.OldItems == null)
                        break;

                    foreach (var item in e.OldItems.OfType<ITableDataObject>())
                    {
                        RemoveColumn(item);
                    }
                    break;
                case NotifyCollectionChangedAction.Replace:
                    break;
                default:
                    break;
            }
        }

        private void RowsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Reset:
                    // Reset disposes all body rows but keeps the header rows.
                    RemoveRows();
                    break;
                case NotifyCollectionChangedAction.Add:
                    if (e.NewItems == null)
                        break;

                    foreach (var item in e.NewItems.OfType<ITableDataObject>())
                    {
                        AddRow(item);
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    if (e.OldItems == null)
                        break;

                    foreach (var item in e.OldItems.OfType<ITableDataObject>())
                    {
                        RemoveRow(item);
                    }
                    break;
                // As with columns, Move and Replace do not change the rendered rows.
                case NotifyCollectionChangedAction.Move:
                    break;
                case NotifyCollectionChangedAction.Replace:
                    break;
                default:
                    break;
            }
        }

        #endregion


    }
}
