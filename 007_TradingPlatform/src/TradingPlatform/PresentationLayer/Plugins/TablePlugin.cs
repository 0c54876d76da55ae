/*
 * Hosts a Table inside a plugin window and routes the plugin's lifecycle into it. Initialize
 * builds the table from the subclass's AssociatedTableItem and hooks its menu, drag and filter
 * events, while timer, key, layout, localization, alert and settings calls are passed on to it.
 * The same table is offered as a real-time data source: turning BroadcastTableRTD on registers the
 * plugin by ID with the application's RDP connection manager, and GetTableSnapshot and
 * RTDUpdateTimerTick serve that role. The copy action writes formula text for selected rows that
 * addresses cells by plugin ID, row and column. Dispose and OnWindowClose release the table and
 * the registration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.RTD;

namespace TradingPlatform.PresentationLayer.Plugins
{
    public abstract partial class TablePlugin : Plugin, ITablePlugin, IRTDTableDataProvider
    {
        /// <summary>
        /// Created in Initialize and set back to null in Dispose. Timer, key, layout and localize
        /// calls check it for null, but the alerts setter, Settings and GetExportData assume it
        /// exists.
        /// </summary>
        protected Table table = null!;

        private bool _broadcastTableRTD;
        public Table Table => table;

        /// <summary>
        /// Subclasses must override this: Initialize passes it to table.Initialize, so this base
        /// getter makes Initialize throw.
        /// </summary>
        protected virtual TableItem AssociatedTableItem => throw new Exception("If this plugin inherits from TableByItemPlugingGeneric<TData>, it will define this for you.");

        public bool BroadcastTableRTD
        {
            get { return _broadcastTableRTD; }
            set
            {
                // An unchanged value returns early, so the connection manager is not touched again
                // for the same state.
                if (value == _broadcastTableRTD) return;
                _broadcastTableRTD = value;
                if (_broadcastTableRTD)
                {
                    // The Contains checks keep a single registration under this plugin's ID,
                    // whatever state the manager was left in.
                    if(!Application.Instance.RDPConnectionManager.ContainsDataProvider(this.ID))
                        Application.Instance.RDPConnectionManager.AddDataProvider(this.ID, this);
                }
                else
                {
                    if(Application.Instance.RDPConnectionManager.ContainsDataProvider(this.ID))
                        Application.Instance.RDPConnectionManager.RemoveDataProvider(this.ID);
                }
            }
        }

        private Action _rTDUpdateTimerTick;
        public event Action RTDUpdateTimerTick
        {
            add
            {
                System.Action initialValue, computedValue;
                // Subscribers are added without a lock: each attempt reads the current delegate,
                // builds the combined one, and swaps it in only if the field still holds what was
                // read, retrying when another thread changed it in between.
                do
                {
                    initialValue = _rTDUpdateTimerTick;
                    computedValue = (System.Action)System.Delegate.Combine(initialValue, value);
                }
                while ((System.Action)System.Threading.Interlocked.CompareExchange(ref _rTDUpdateTimerTick, computedValue, initialValue) != initialValue);
            }
            remove
            {
                System.Action initialValue, computedValue;
                do
                {
                    initialValue = _rTDUpdateTimerTick;
                    computedValue = (System.Action)System.Delegate.Remove(initialValue, value);
                }
                while ((System.Action)System.Threading.Interlocked.CompareExchange(ref _rTDUpdateTimerTick, computedValue, initialValue) != initialValue);
            }
        }

        protected bool AllowBroadcastTableRTD = false;
        protected NativeMenuItem? CopyTableRtdFormulaMenuItem;

        public override void Initialize()
        {
            base.Initialize();
            // Both flags are reset on every Initialize, so setting AllowBroadcastTableRTD before
            // calling this base method has no effect. Resetting BroadcastTableRTD also unregisters
            // any provider left over from an earlier run.
            AllowBroadcastTableRTD = false;
            BroadcastTableRTD = false;

            table = new Table(Window);
            // The table is built from the window first and only then initialized with
            // AssociatedTableItem.
            table.Initialize(AssociatedTableItem);

            table.ContextMenuReady += ShowContextMenu;
            table.HeaderContextMenuReady += ShowHeaderContextMenu;
            // The table's settings menu entry opens the panel settings only when the plugin allows
            // settings; otherwise the click does nothing.
            table.OnSettingsContextMenuClick += () =>
            {
                if (this.PluginInfo.AllowSettings)
                    ShowPanelSettings(Strings.MenuPanelTitle);
            };
            table.OnDoDragDrop += Table_OnDoDragDrop;
            table.TableFilterMenuReady += ShowFilterMenu;

            // Starts disabled, because BroadcastTableRTD was reset to false just above. Its action
            // copies formulas for all visible columns with a header row.
            CopyTableRtdFormulaMenuItem = new NativeMenuItem { Text = Strings.CopyTableRTDFormula, Action = CopyTableRtdFormulaMenuItem_Action, Enabled = this.BroadcastTableRTD };

            CustomPluginTitle = new TablePluginTitle(table);

            table?.Localize(PluginInfo.FolderName);
        }

        protected override List<AlertData> TableAlertsData
        {
            get
            {
                // A missing table or alerts switched off gives an empty list rather than null.
                if (table?.AllowAlert != true)
                    return new List<AlertData>();

                return table.GetAletrsData();
            }
            set
            {
                // Values are dropped when the table disallows alerts; otherwise the base stores
                // them and the table receives what the base stored.
                if (!table.AllowAlert)
                    return;

                base.TableAlertsData = value;
                table.SetAlertsData(base.TableAlertsData);
            }
        }

        protected override ExporterData GetExportData()
        {
            return table.GetExpoprterData();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (table != null)
            {
                // Keeps the table clear of the window's non-client area each time the layout
                // changes.
                table.Layout.Margin = NonClientMargin;
            }
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            // The table ticks before RTD subscribers are notified.
            table?.OnTickAsync();
            this._rTDUpdateTimerTick?.Invoke();
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // The table handles the key before the base plugin does.
            table?.ProcessKeyDown(ev);
            base.OnKeyDown(ev);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                // Table settings are nested as one group named Strings.Settings; the setter below
                // looks them up by that same name.
                settings.Add(new SettingItemGroup(Strings.Settings, table.Settings));

                // The broadcast switch appears only when the plugin allows broadcasting, with sort
                // index 100.
                if (AllowBroadcastTableRTD)
                    settings.Add(new SettingItemBoolean(Strings.BroadcastTableRTD, BroadcastTableRTD, 100)
                    { Text = loc._(Strings.BroadcastTableRTDTitle) });

                return settings;
            }
            set
            {
                try
                {
                    base.Settings = value;

                    SettingsHolder settingsHolder = new SettingsHolder(value);

                    // Each part is optional: a missing group or switch leaves that state as it
                    // was.
                    if (settingsHolder.TryGetValue(Strings.Settings, out SettingItem? item))
                    {
                        table.Settings = item.Value as IList<SettingItem>;
                    }

                    if (settingsHolder.TryGetValue(Strings.BroadcastTableRTD, out item))
                    {
                        // Setting the switch on here registers the plugin as a data provider
                        // through the property setter.
                        this.BroadcastTableRTD = (bool)item.Value;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure is logged and swallowed, so steps applied before it stay in
                    // effect.
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        public override void Localize()
        {
            table?.Localize(PluginInfo.FolderName);
            UpdateTitle();
            base.Localize();
        }

        public override void Dispose()
        {
            if (table != null)
            {
                table.Dispose();
                // Nulling the field lets the null checks in timer, key, layout and localize calls
                // skip the disposed table.
                table = null!;
            }
            base.Dispose();
        }

        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            SettingItemVisualGroup generalCategory = new SettingItemVisualGroup(loc._(Strings.MenuPanelTitle), 10);
            // Places the table's Settings group under a general category with sort index 10.
            settings.ApplyVisualGroup(generalCategory, Strings.Settings, Strings.MenuPanelTitle);

            SettingItemVisualGroup appearanceCategory = new SettingItemVisualGroup(loc._(Strings.Appearance), sortIndex: 20);
            // Each visible entry under Settings > Appearance becomes its own subgroup inside an
            // appearance category (sort index 20), and its sub-items are moved into that subgroup.
            // Each such entry must hold a list of sub-items.
            foreach (SettingItem item in settings.GetItemsByPath(Strings.Settings, Strings.Appearance))
            {
                if (item.VisibilityMode == VisibilityMode.HiddenInGUI)
                    continue;
                SettingItemVisualGroup group = new SettingItemVisualGroup(loc._(item.Text), item.SortIndex, appearanceCategory);
                foreach (var subItem in (item.Value as IList<SettingItem>)!)
                    subItem.VisualGroup = group;
            }
        }

        protected virtual void Table_OnDoDragDrop(object[] obj)
        {
            DoDragDrop(obj);
        }

        public override bool ContainsActiveAlgoLogic()
        {
            // Returns true as soon as one enabled alert has an algo custom action among its
            // actions. Disabled alerts never count.
            if (table == null || table.alerts == null)
                return false;

            foreach (var a in table.alerts.alerts)
            {
                if (!a.Enabled)
                    continue;

                bool isAlgoActionIncluded = a.actions.Any(item => item is AlgoCustomAction);
                if (isAlgoActionIncluded)
                {
                    return true;
                }
            }

            return false;
        }

        public RTDTableSnapshot GetTableSnapshot(int[] rows, int[] columns)
        {
            RTDTableSnapshot snapshot = new RTDTableSnapshot();

            // Rows outside RowsArray are skipped silently, while column indices go to GetCellData
            // unchecked. Example: rows [-1, 0, 5] on a 3-row table yield values for row 0 only.
            foreach (var row in rows.Where(r => r >= 0 && r < Table.RowsArray.Count))
            {
                TableRow tableRow = Table.RowsArray[row];

                foreach (var column in columns)
                {
                    var cellData = Table.GetCellData(tableRow, column);
                    snapshot.AddValue(row, column, cellData);
                }
            }

            return snapshot;
        }

        private void CopyTableRtdFormulaMenuItem_Action(NativeMenuItem arg1)
        {
            copy_to_clipboard(-1, true);
        }
        private void copy_to_clipboard(int colIndex = -1, bool include_header = false)
        {
            // With no selection the clipboard is not touched at all, not even for the header.
            if (this.table.SelectedItems.Count == 0)
                return;

            StringBuilder sb = new StringBuilder();

            try
            {

                // Both settings are used only inside each cell's formula text, not to join cells
                // or rows.
                string delimiter = (string)Application.Instance.Settings.GetSettingValue(Strings.CellDelimiter);
                string row_separator = (string)Application.Instance.Settings.GetSettingValue(Strings.RowSeparator);

                List<int> visibility_sorted_clipboard_of_tableplugin_columns = new List<int>();

                // Uses either the one requested column or every visible, non-hidden column in
                // on-screen order, storing each column's Index. Example: columns A, B, C with
                // DisplayIndex 2, 0, 1 are listed B, C, A.
                if (colIndex != -1) visibility_sorted_clipboard_of_tableplugin_columns.Add(colIndex);
                else
                    visibility_sorted_clipboard_of_tableplugin_columns.AddRange(this.table.columns.FindAll(a => a.Visible && !a.Hidden).OrderBy(a => a.DisplayIndex).Select(a => a.Index).ToList());

                if (include_header)
                {
                    bool first = true;
                    // Header cells follow the same column order as the data, separated by tabs and
                    // ended by a line break.
                    for (int i = 0; i < visibility_sorted_clipboard_of_tableplugin_columns.Count; i++)
                    {
                        var columnIndex = visibility_sorted_clipboard_of_tableplugin_columns[i];
                        if (!first)
                            sb.Append(Strings.Tab);
                        sb.Append(this.table.columns[columnIndex].HeaderText);
                        first = false;
                    }
                    sb.Append(Strings.NL);
                }

                List<int> selectedRowIndices = new List<int>();
                // Rows are matched to selected items by ItemId, so output follows table order
                // rather than selection order. Rows without an item are never copied.
                foreach (var rwi in this.Table.RowsArray)
                {
                    if (rwi.item != null && this.Table.SelectedItems.Any(a => a.ItemId == rwi.item.ItemId))
                    {
                        selectedRowIndices.Add(this.Table.RowsArray.IndexOf(rwi));
                    }
                }

                foreach (var currentRow in selectedRowIndices)
                {
                    bool first = true;
                    foreach (var colIdx in visibility_sorted_clipboard_of_tableplugin_columns)
                    {
                        // Null or empty cell text is skipped without adding a separator, so the
                        // row's remaining values close up.
                        string? cellValue = cell_to_clipboard(currentRow, colIdx, delimiter, row_separator);
                        if (!string.IsNullOrEmpty(cellValue))
                        {
                            if (!first)
                                sb.Append(Strings.Tab);
                            sb.Append(cellValue);
                            first = false;
                        }
                    }
                    sb.Append(Strings.NL);
                }


            }
            catch (Exception ex)
            {
                // On failure the error is logged, and whatever was built so far still goes to the
                // clipboard.
                Core.Instance.Loggers.Log(ex, Strings.TablePluginCopyLog, BusinessLayer.LoggingLevel.Error);
            }

            Window.ClipboardManager.SetTextToClipboard(sb.ToString());
        }

        string? cell_to_clipboard(int rowIndex, int columnIndex, string delimiter, string row_separator)
        {
            // Without an RTD function name every cell returns null, so the copy holds only the
            // header and one line break per selected row.
            string RTDFunctionName = Strings.GetRTDFunctionName();
            if (string.IsNullOrEmpty(RTDFunctionName)) return null;

            // The last three arguments address the cell by plugin ID, RowsArray position and
            // column Index, each wrapped in Strings.Quota.
            string[] arguments =
                [
                    Strings.RTDFirstArgument,
                    Strings.RTDEmptyArgument,
                    Strings.Quota + RTDFunctionName + Strings.Quota,
                    Strings.RTDEmptyArgument,
                    Strings.Quota + this.ID + Strings.Quota,
                    $"{Strings.Quota}{rowIndex}{Strings.Quota}",
                    $"{Strings.Quota}{columnIndex}{Strings.Quota}",
                ];

            // The arguments are joined with the row_separator setting value, while delimiter sits
            // between the cell prefix and the argument start.
            return $"{Strings.CellStartPrefix}{delimiter}{Strings.CellArgumentsStart}{string.Join(row_separator, arguments)}{Strings.CellEndPostfix}";
        }

        protected override void OnWindowClose()
        {
            // Unregisters the data provider so the manager does not keep this plugin after its
            // window closes. The broadcast flag itself is left unchanged.
            if (Application.Instance.RDPConnectionManager.ContainsDataProvider(this.ID))
                Application.Instance.RDPConnectionManager.RemoveDataProvider(this.ID);
            base.OnWindowClose();
        }

        /// <summary>
        /// Collects connection IDs from each table item's symbol dependencies and from its account.
        /// If none are found, the base dependency is returned unchanged.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            List<string> list = new();
            if (this.table != null)
            {
                foreach (TableItem item in this.table.GetTableItems<TableItem>())
                {
                    if (item.CurrentSymbol != null)
                    {
                        var depsFromSymbol = item.CurrentSymbol.GetConnectionStateDependency();
                        list.AddRange(depsFromSymbol.DependentConnectionsIds);
                    }
                    if (item.CurrentAccount != null)
                    {
                        list.Add(item.CurrentAccount.ConnectionId);
                    }
                }
            }

            var baseDep = base.GetConnectionStateDependency();
            if (list.Count == 0) return baseDep;
            // Otherwise the base IDs are merged in, duplicates are removed, and all must share one
            // source. Example: items on connection A twice plus base [B] give [A, B].
            if (baseDep.DependentConnectionsIds != null)
                list.AddRange(baseDep.DependentConnectionsIds);
            return new ConnectionDependency()
            {
                Behavior = ConnectionDependencyBehavior.RequireSameSourceForAll,
                DependentConnectionsIds = [.. list.Distinct()]
            };
        }
    }
}
