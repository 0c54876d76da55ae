/*
 * An abstract panel that shows details of one symbol as a two-column vertical table, with labels
 * in column 0 and values in column 1, grouped into sections. Initialize configures the table,
 * builds a context menu for copying RTD formulas and creates a toolbar whose symbol item drives
 * the panel. Each symbol change runs SymbolController_ValueChanged, which rebuilds all rows from a
 * SymbolDetailsDataProvider and attaches editors to link or editable rows. Edits return through
 * TableOnAfterEditItem into the row's setting item and its callback. The async timer refreshes
 * every row, and CopyRTDFormula turns the selected rows into tab-separated clipboard text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using TradingPlatform.PresentationLayer.Plugins.VerticalTable;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace SymbolDetailsPanel
{
    public abstract class SymbolDetails : TablePlugin
    {
        #region Overridden properties and methods

        protected override ToolBarRenderer TopToolBar => toolBarRenderer;

        /// <summary>
        /// Two unit heights tall and one unit wide.
        /// </summary>
        public override Size DefaultSize => new(UnitSize.Width, UnitSize.Height * 2);

        protected override TableItem AssociatedTableItem => new VerticalTableItem();

        public override void Initialize()
        {
            base.Initialize();

            // Created once and repopulated for every symbol change; rows keep a reference to it.
            manager = new SymbolDetailsDataProvider();

            table.HeaderVisible = false;
            table.GroupIndex = 2;
            table.SortIndex = 3;
            table.AllowSorting = false;
            table.DefaultExpandGroupRow = true;
            table.AllowFilter = false;
            table.resizeColumnType = TableResizeColumnType.PerAll;
            table.AllowHeaderContextMenu = false;
            table.DefaultGroupRowsVisibility = true;
            table.DrawGroupRowBorder = true;
            table.ShowGrid = TableGridType.BoxBorders;

            table.FormatGroup += Table_FormatGroup;
            table.AfterEditItem += TableOnAfterEditItem;


            // The items are kept in fields so Localize can retranslate them. Label passes column
            // 0, Value passes column 1, and "All above" passes the default -1, which means all
            // visible columns.
            CopyRtdFormulaMenuItem = new NativeMenuItem
            {
                Text = loc._("Copy RTD formula"),
                Items = new List<NativeMenuItem>
                {
                    (CopyRtdFormulaLabelMenuItem = new NativeMenuItem
                    {
                        Text = loc._("Label"),
                        Action = _ => CopyRTDFormula(0)
                    }),

                    (CopyRtdFormulaValueMenuItem = new NativeMenuItem
                    {
                        Text = loc._("Value"),
                        Action = _ => CopyRTDFormula(1)
                    }),

                    new NativeMenuSeparator(),

                    (CopyRtdFormulaRowMenuItem = new NativeMenuItem
                    {
                        Text = loc._("All above"),
                        Action = _ => CopyRTDFormula()
                    }),
                }
            };

            table.ContextMenuItems.Add(CopyRtdFormulaMenuItem);

            toolBarRenderer = new ToolBarRenderer(Window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 0);
            toolBarRenderer.AddItem(symbolToolbarItem = new ToolBarRendererSymbolItem
            {
                AddHistoricaSymbols = true
            });

            symbolToolbarItem.ValueChanged += SymbolController_ValueChanged;
            symbolToolbarItem.OnDoDragDrop += SymbolController_OnDoDragDrop;

            CustomPluginTitle = new SymbolInPluginTitle(this);

            // Called once here so the two column colours are set before any theme change; it
            // indexes columns 0 and 1, so the table must already have them.
            OnThemeChanged();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (table != null)
            {
                // The table is pushed down by 30 when the toolbar is shown, matching the toolbar
                // height set below, so the two do not overlap.
                table.Layout.Margin = NonClientMargin.AddTop(ShowToolBar ? 30 : 0);
            }

            if (toolBarRenderer != null)
            {
                toolBarRenderer.Layout.Margin = NonClientMargin;
                toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                toolBarRenderer.Layout.Height = 30;
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            table.columns[0].ForeColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            table.columns[1].ForeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        }


        public override void OnAsyncTimer()
        {
            // Refreshes every row on each tick so that values follow live symbol data.
            table?.UpdateAllItems();

            base.OnAsyncTimer();
        }

        public override void Dispose()
        {
            if (toolBarRenderer != null)
            {
                // Nulled before base.Dispose so that a later OnLayoutUpdated skips the toolbar
                // through its null check.
                toolBarRenderer.Dispose();
                toolBarRenderer = null;
            }

            base.Dispose();
        }

        public override void Localize()
        {
            base.Localize();

            CopyRtdFormulaMenuItem.Text = loc._("Copy RTD formula");

            CopyRtdFormulaLabelMenuItem.Text = loc._("Label");
            CopyRtdFormulaValueMenuItem.Text = loc._("Value");
            CopyRtdFormulaRowMenuItem.Text = loc._("All above");
        }

        #endregion Overridden properties and methods

        #region Variables

        protected ToolBarRenderer toolBarRenderer;
        private SymbolDetailsDataProvider manager;

        private NativeMenuItem CopyRtdFormulaMenuItem;
        private NativeMenuItem CopyRtdFormulaRowMenuItem;
        private NativeMenuItem CopyRtdFormulaLabelMenuItem;
        private NativeMenuItem CopyRtdFormulaValueMenuItem;

        private ToolBarRendererSymbolItem symbolToolbarItem;

        #endregion Variables

        #region Properties

        public override Symbol CurrentSymbol
        {
            // Null-safe, so it returns null before Initialize has created the toolbar item.
            get => symbolToolbarItem?.CurrentSymbol;
            set => symbolToolbarItem.CurrentSymbol = value;
        }

        #endregion Properties

        #region Context menu

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // The RTD menu is visible only when the EnableRTD setting is on, and enabled only when
            // at least one row is selected, which CopyRTDFormula also requires.
            CopyRtdFormulaMenuItem.Visible = (bool)Application.Instance.Settings.GetSettingValue("EnableRTD");
            CopyRtdFormulaMenuItem.Enabled = table.SelectedItems.Count > 0;

            base.ShowContextMenu(contextMenu);
        }

        #endregion Context menu

        #region Event handlers

        private string Table_FormatGroup(string groupValue)
        {
            string value = string.Empty;
            // Known keys such as "#10.General" map to fixed localization keys. Any other key
            // starting with '#' drops everything up to the first dot, so "#30.Margin" becomes
            // "Margin". A '#' key with no dot yields an empty string, and any other key passes
            // through unchanged.
            switch (groupValue)
            {
                case "#10.General":
                    value = loc.key("General");
                    break;
                case "#20.Trading info":
                    value = loc.key("Trading info");
                    break;
                default:
                    if (groupValue.StartsWith("#"))
                    {
                        var indexPoint = groupValue.IndexOf(".");
                        if (indexPoint == -1)
                        {
                            break;
                        }

                        value = groupValue.Remove(0, indexPoint + 1);
                    }
                    else
                    {
                        value = groupValue;
                    }

                    break;
            }

            return loc._(value);
        }

        private void TableOnAfterEditItem(object sender, TableItem item, int index, object value, int comboindex)
        {
            if (item.DataObject is not VerticalTableInfoItem row)
            {
                return;
            }

            // An edit applies only to rows that carry both a setting item and a callback to
            // receive it.
            if (row.EditingInfo?.SettingItem == null || row.EditingInfo?.ValueChanged == null)
            {
                return;
            }

            // only value item index [1] can be edited
            if (index != 1)
                return;

            // The edited value is stored on the row's own setting item, and the callback receives
            // a copy made after that assignment.
            row.EditingInfo.SettingItem.Value = value;

            row.EditingInfo.ValueChanged?.Invoke(row.EditingInfo.SettingItem.GetCopy());
        }

        private protected virtual void SymbolController_ValueChanged()
        {
            // Group expansion state is saved before the rows are cleared, and drawing stays
            // suspended so the rebuild is not redrawn row by row.
            table.SaveGroupsState();
            table.SuspendDrawing = true;
            table.ClearAll();
            manager.Populate(symbolToolbarItem.CurrentSymbol);
            foreach (var info in manager.SymbolDetails)
            {
                var row = table.AddItem(new VerticalTableItem(info, manager));
                if (row != null)
                {
                    row.cells[0].ToolTip = row.cells[1].ToolTip = loc._(info.ToolTip);
                    // Link rows get a link control. Rows with EditingInfo get a numeric spinner
                    // that reads the setting item through a delegate each time. All other rows
                    // keep the table's default, non-editable value cell.
                    if (info.IsLink)
                    {
                        row.cells[1].ReadOnly = false;
                        row.cells[1].QuickTableEditingInfo = new TableEditingInfo
                        {
                            ControlType = ControlType.GradientRendererLink
                        };
                    }
                    else if (info.EditingInfo != null)
                    {
                        row.cells[1].ReadOnly = false;
                        row.cells[1].QuickTableEditingInfo = new TableEditingInfo
                        {
                            ControlType = ControlType.NumericSpinner,
                            SettingItemFunc = () => info.EditingInfo.SettingItem
                        };
                    }
                }

            }

            // Regrouping happens while drawing is still suspended; resorting and the title update
            // follow so that both reflect the new symbol.
            table.Regroup();

            table.SuspendDrawing = false;

            table.Resort();

            UpdateTitle();
        }

        #endregion Event handlers

        private void CopyRTDFormula(int indexColumn = -1)
        {
            if (table.SelectedItems.Count == 0)
                return;

            var strBuilder = new StringBuilder();
            try
            {
                var formula = (string)Application.Instance.Settings.GetSettingValue("RtdCustomFormula");
                var separator = (string)Application.Instance.Settings.GetSettingValue("RtdCustomSeparator");

                var columns = new List<int>();
                // An explicit column copies just that cell. With -1, all visible, non-hidden
                // columns are copied in display order, with ties broken by column index.
                if (indexColumn != -1)
                {
                    columns.Add(indexColumn);
                }
                else
                {
                    columns.AddRange(table.columns.FindAll(c => c.Visible && !c.Hidden).OrderBy(c => c.DisplayIndex)
                        .ThenBy(c => c.Index).Select(c => c.Index).ToList());
                }

                for (var i = 0; i < table.SelectedItems.Count; i++)
                {
                    // Only VerticalTableItem rows are copied; other selected items are skipped
                    // entirely.
                    if (table.SelectedItems[i] is not VerticalTableItem selectedItem)
                        continue;

                    for (var j = 0; j < columns.Count; j++)
                    {
                        // Column 0 copies the label text. Any other column becomes a formula built
                        // from the RTD settings: with formula "RTD" and separator ";", the result
                        // is =RTD("TradingPlatform";"";"GetSymbolInfo";"<symbol id>";"<info
                        // key>";"<connection name>"). A symbol without a connection gives "" for
                        // the last argument.
                        if (columns[j] == 0)
                        {
                            strBuilder.Append(selectedItem.GetCellValue(0).Item2);
                        }
                        else
                        {
                            var args = new string[]
                            {
                                "\"TradingPlatform\"",
                                "\"\"",
                                "\"GetSymbolInfo\"",
                                $"\"{CurrentSymbol.Id}\"",
                                $"\"{selectedItem.InfoKey}\"",
                                $"\"{CurrentSymbol.Connection?.Name ?? string.Empty}\"",
                            };

                            var copiedValue = $"={formula}({string.Join(separator, args)})";
                            strBuilder.Append(copiedValue);
                        }

                        // Every cell is followed by a tab and every row by CRLF, so the text
                        // pastes as a grid, with a trailing tab on each row.
                        strBuilder.Append("\t");
                    }

                    strBuilder.Append("\r\n");
                }
            }
            catch (Exception ex)
            {
                // A failure is only logged; the clipboard call below is outside the try, so any
                // text built before the exception is still copied.
                Core.Instance.Loggers.Log(ex, nameof(SymbolDetailsPanel) + ":" + nameof(CopyRTDFormula));
            }

            Window.ClipboardManager.SetTextToClipboard(strBuilder.ToString());
        }

        protected virtual void SymbolController_OnDoDragDrop(object[] obj)
        {
            // Forwards a drag started on the toolbar's symbol item to the panel's own drag-drop.
            DoDragDrop(obj);
        }

        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                var supportedTypes = base.DragDropSupportedTypes;
                // Adding ICurrentSymbol to the base list lets the panel accept dropped symbols.
                supportedTypes.Add(typeof(ICurrentSymbol));
                return supportedTypes;
            }
        }
    }
}
