/*
 * Shows the accounts of connected connections in a table, one vendor group at a time, picked from
 * a toolbar combo box, with a filter button that narrows rows to chosen connections. When the
 * vendor changes, the columns after the first eight are rebuilt from the accounts' additional info
 * items, and the column and action settings of each vendor are cached and swapped in. The Settings
 * property saves and restores the vendor, the filter, the column state and that per-vendor cache.
 * Context menus are grouped by the header-key sets built while the columns are laid out, and they
 * offer RTD formulas that are copied to the clipboard as tab-separated text. Initialize must run
 * before Populate and ConnectionGroupChanged, because they use the toolbar controllers it creates.
 */
namespace AccountOverviewPanel;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

/// <summary>
/// Represents the account overview panel, which displays information about the user's accounts.
/// </summary>
public class AccountOverviewPanel : TablePlugin
{
    /// <summary>
    /// GetGroupName strips the "#" prefix up to the first period, so this becomes "General" and
    /// INFO_GROUP becomes "Info".
    /// </summary>
    private const string GENERAL_GROUP = "#10.General";
    private const string INFO_GROUP = "#80.Info";

    /// <summary>
    /// Maps a table column index, counted from 8 up, to the Id of the additional info item shown in
    /// that column. It is handed to every AccountTableItem and read by CopyRTDFormula to find the
    /// info key of a column.
    /// </summary>
    private Dictionary<int, string> additionalInfoColumns;
    /// <summary>
    /// Keyed by vendor name; each value holds the table "Columns" setting and the base "Actions"
    /// setting that were in force while that vendor was shown.
    /// </summary>
    private Dictionary<string, IList<SettingItem>> groupColumnsSettings;
    /// <summary>
    /// Maps a display group name to the header keys of its columns. DivideIntoGroups and the
    /// per-group "Copy all" read it, so it must match the current column layout.
    /// </summary>
    private Dictionary<string, HashSet<string>> groupHeaderKeys;
    /// <summary>
    /// Header key and comparing type of each additional info column, in column order. Columns are
    /// rebuilt from it when the current vendor has no accounts, and it is persisted under
    /// "ColumnsState".
    /// </summary>
    private List<ColumnState> columnsState;

    private ToolBarRenderer toolBarRenderer;
    private ToolbarRendererComboBoxItem activeVendorConnectionController;
    private ToolbarFilterButtonItem filterActiveConnectionController;
    private string currentConnectionVendorName;
    /// <summary>
    /// Ids of the connections checked in the filter menu. When it is empty, PopulateTable shows
    /// every account of the current vendor.
    /// </summary>
    private List<string> activeConnectionIdVisibility = new List<string>();
    private NativeMenuItem copyRtdFormulaMenuItem;
    /// <summary>
    /// Clones of the alerts as they were right after base initialization; SetGroupColumnsSettings
    /// restores clones of these whenever it applies cached vendor settings.
    /// </summary>
    private List<AlertData> defaultTableAlertsData;

    /// <summary>
    /// The setter also refreshes forced-update columns and marks the background dirty, so toggling
    /// it from the menu or from settings repaints at once.
    /// </summary>
    private bool ShowTotal
    {
        get
        {
            return this.table.ShowTotal;
        }
        set
        {
            this.table.ShowTotal = value;
            this.table.UpdateForceUpdateColumns();
            this.table.BGIsDirty();
        }
    }

    /// <summary>
    /// Provides base information about plugin.
    /// </summary>
    public static PluginInfo GetInfo() => new ()
    {
        Name = nameof(AccountOverviewPanel),
        Title = loc.key("Account overview"),
        Group = PluginGroup.Panel,
        ShortName = "Over",
        AllowSettings = true,
        WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel) { AllowDrop = true, BrowserUsageType = BrowserUsageType.LoginSystem },
        CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } }
    };

    protected override TableItem AssociatedTableItem => new AccountTableItem();

    /// <summary>
    /// Three layout units wide and one unit high.
    /// </summary>
    public override Size DefaultSize => new(this.UnitSize.Width * 3, this.UnitSize.Height);

    protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

    /// <summary>
    /// Constructor account overview panel.
    /// </summary>
    public AccountOverviewPanel()
    {
        this.additionalInfoColumns = new Dictionary<int, string>();
        this.groupColumnsSettings = new Dictionary<string, IList<SettingItem>>();
        this.groupHeaderKeys = new Dictionary<string, HashSet<string>>();
        this.columnsState = new List<ColumnState>();
    }

    public override void Initialize()
    {
        base.Initialize();

        this.AlertsAllowed = true;
        this.table.AllowShowUnit = true;
        // Cloned after base.Initialize so the snapshot holds the base defaults; later edits to
        // TableAlertsData leave the snapshot unchanged.
        this.defaultTableAlertsData = this.TableAlertsData.Select(a => (AlertData)a.Clone()).ToList();
        this.table.ShowTotal = true;

        this.table.AfterEditItem += this.Table_AfterEditItem;
        this.table.ProcessCellValueBeforeEdit += this.Table_ProcessCellValueBeforeEdit;
        // Swaps the base header menu handler for one that first regroups the items by column
        // group.
        this.table.HeaderContextMenuReady -= this.ShowHeaderContextMenu;
        this.table.HeaderContextMenuReady += this.ShowTableHeaderContextMenu;
        this.toolBarRenderer = new ToolBarRenderer(this.Window);
        this.toolBarRenderer.AddItem(this.activeVendorConnectionController = new ToolbarRendererComboBoxItem()
        {
            Tooltip = loc._("Connection group"),
            Width = 180,
            Height = 20,
            TextCorrectionY = -2,
            Padding = 5,
        });

        this.toolBarRenderer.AddItem(this.filterActiveConnectionController = new ToolbarFilterButtonItem(this, "Connections") { Padding = 5 });
        this.toolBarRenderer.Layout.ColumnSpan = 2;
        this.toolBarRenderer.Initialize();

        this.activeVendorConnectionController.ValueChanged += this.ConnectionGroupChanged;
        this.filterActiveConnectionController.AplyFiltration += this.ActiveConnectionController_AplyFiltration;
        // Sets the filter button's status for its still-empty menu before Populate fills it.
        this.filterActiveConnectionController?.UpdateFilterStatus();

        this.copyRtdFormulaMenuItem = new NativeMenuItem { Text = loc._("Copy RTD formula") };
        this.table.ContextMenuItems.Add(this.copyRtdFormulaMenuItem);
    }

    /// <summary>
    /// Hands the edited value to the account row, which knows what the column index means; rows of
    /// other types are ignored.
    /// </summary>
    private void Table_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
    {
        if (item is AccountTableItem accountTableItem)
        {
            accountTableItem.ProcessAfterEditItem(index, value);
        }
    }

    /// <summary>
    /// Lets an account row supply the value shown in the cell editor; any other row edits the raw
    /// cell value.
    /// </summary>
    private object Table_ProcessCellValueBeforeEdit(TableCell cell, TableRow row)
    {
        if (row.item is AccountTableItem accountTableItem)
        {
            return accountTableItem.ProcessCellValueBeforeEdit(cell);
        }

        return cell.Value;
    }

    /// <summary>
    /// Builds one filter entry per connected connection of the current vendor, tagged with its Id.
    /// An entry is checked only when its Id is already in the visibility list, so an empty list
    /// gives all entries unchecked. No vendor gives an empty menu.
    /// </summary>
    private List<TableStringFilterMenuItem> GetFilterMenuConnectionsItems()
    {
        if (string.IsNullOrEmpty(this.currentConnectionVendorName))
        {
            return new List<TableStringFilterMenuItem>();
        }

        return Core.Instance.Connections.Connected
            .Where(c => c.GetUserFriendlyVendorName() == this.currentConnectionVendorName)
            .Select(
                c => new TableStringFilterMenuItem()
                {
                    Key = loc.key(c.Name),
                    Tag = c.Id,
                    IsChecked = this.activeConnectionIdVisibility.Any() ? this.activeConnectionIdVisibility.Contains(c.Id) : false,
                }).ToList();
    }

    /// <summary>
    /// Fills the vendor combo with one entry per distinct friendly vendor name of the connected
    /// connections. It keeps the stored vendor if it is still connected, else takes the first. If
    /// the stored vendor is no longer connected, the selection becomes null.
    /// </summary>
    public override void Populate(PluginParameters args = null)
    {
        base.Populate(args);

        var groupVendorNameList = Core.Instance.Connections.Connected
            .DistinctBy(v => v.GetUserFriendlyVendorName())
            .Select(v => new ComboItem(v.GetUserFriendlyVendorName())).ToList();

        // With no stored vendor this picks the first connected vendor; with no connections at all
        // both branches yield null.
        var currentVendorName = string.IsNullOrEmpty(this.currentConnectionVendorName) ? groupVendorNameList.FirstOrDefault()
            : groupVendorNameList.FirstOrDefault(i => (string)i.Value == this.currentConnectionVendorName);

        this.activeVendorConnectionController.Items = groupVendorNameList;
        this.activeVendorConnectionController.SelectedItem = currentVendorName;
        this.filterActiveConnectionController.filterMenu.Items = this.GetFilterMenuConnectionsItems();

        this.PopulateTable();
        this.toolBarRenderer.BGisDirty();
    }

    /// <summary>
    /// The order matters. The settings of the vendor being left are saved under its name before
    /// currentConnectionVendorName changes. Then the columns are rebuilt, the new vendor's cached
    /// settings are applied, and the filter is rebuilt. An empty selection leaves everything as it
    /// was.
    /// </summary>
    private void ConnectionGroupChanged()
    {
        var currentVendorName = (string)this.activeVendorConnectionController.SelectedItem?.Value;
        if (string.IsNullOrEmpty(currentVendorName))
        {
            return;
        }

        this.SaveColumnsGroupSettings();

        this.currentConnectionVendorName = currentVendorName;
        this.UpdateTableColumns();
        this.SetGroupColumnsSettings();

        this.filterActiveConnectionController.filterMenu.Items = this.GetFilterMenuConnectionsItems();
        this.filterActiveConnectionController.UpdateFilterStatus();

        // Re-reads the checked entries of the new menu. For example, if connection A1 of vendor X
        // was checked and vendor Y has B1 and B2, neither is checked. The visibility list
        // therefore becomes empty, and all of Y's accounts are shown.
        this.ActiveConnectionController_AplyFiltration();
    }

    private void ActiveConnectionController_AplyFiltration()
    {
        // Collects the Tag of each checked entry, which GetFilterMenuConnectionsItems set to a
        // connection Id.
        this.activeConnectionIdVisibility = this.filterActiveConnectionController.filterMenu.Items.Where(i => i.IsChecked)
            .Select(i => (string)i.Tag).ToList();
        this.PopulateTable();
    }

    /// <summary>
    /// Rebuilds every row. A non-empty visibility list selects accounts by connection Id alone;
    /// otherwise accounts are matched by the friendly vendor name of their connection.
    /// </summary>
    private void PopulateTable()
    {
        this.table.ClearAll();
        IEnumerable<Account> filteredAccounts = this.activeConnectionIdVisibility.Any()
            ? Core.Instance.Accounts.Where(a => this.activeConnectionIdVisibility.Contains(a.ConnectionId))
            : Core.Instance.Accounts.Where(a => a.Connection.GetUserFriendlyVendorName() == this.currentConnectionVendorName).ToList();

        foreach (Account account in filteredAccounts)
        {
            var accountItem = new AccountTableItem(account, this.additionalInfoColumns);
            this.table.AddItem(accountItem);
            accountItem.Initialize();
        }
    }

    /// <summary>
    /// Lays out the columns from index 8 on for the current vendor. It pools the additional info of
    /// its accounts, keeps the first item per Id, groups the items by GroupInfo in key order, and
    /// gives each visible item the next free column. The table must have at least 8 plus that many
    /// columns. With no accounts it falls back on the saved column state.
    /// </summary>
    private void UpdateTableColumns()
    {
        var filteredAccounts = Core.Instance.Accounts.Where(a => a.Connection.GetUserFriendlyVendorName() == this.currentConnectionVendorName).ToList();
        if (!filteredAccounts.Any())
        {
            this.UpdateTableColumnsByLastColumnState();
            return;
        }

        var additionalInfoItems = new List<AdditionalInfoItem>();
        filteredAccounts.ForEach(a =>
        {
            additionalInfoItems.AddRange(a.AdditionalInfo);
        });
        additionalInfoItems = additionalInfoItems.DistinctBy(i => i.Id).ToList();

        var groupedAdditionalInfoItems = additionalInfoItems
            .GroupBy(i => i.GroupInfo)
            .OrderBy(e => e.Key)
            .ToList();

        // All three structures are rebuilt from scratch, and every non-general column is hidden,
        // so columns left over from the previous vendor disappear.
        this.groupHeaderKeys.Clear();
        this.additionalInfoColumns.Clear();
        this.columnsState.Clear();
        for (int i = 8; i < this.table.columns.Count; i++)
        {
            this.table.columns[i].Hidden = true;
        }

        int index = 8; // skip general columns
        foreach (var group in groupedAdditionalInfoItems)
        {
            // Items without group info get no column and no menu group.
            if (group.Key == null)
            {
                continue;
            }

            string groupHeaderKeyName = this.GetGroupName(group.Key);
            var groupHeaderKeys = new HashSet<string>();
            foreach (var info in group)
            {
                // Hidden items are skipped without using up a column index.
                if (info.Hidden)
                {
                    continue;
                }

                // A NameKey found in another group is prefixed with this group's display name. For
                // example, "Balance" in groups "Margin" and "Cash" becomes "Margin Balance" and
                // "Cash Balance", while a name that occurs in only one group stays "Balance".
                string headerKey = groupedAdditionalInfoItems.Any(g => g != group && g.Any(i => i.NameKey == info.NameKey))
                    ? loc.key(groupHeaderKeyName + " " + info.NameKey) : loc.key(info.NameKey);
                groupHeaderKeys.Add(headerKey);
                this.additionalInfoColumns.Add(index, info.Id);

                TableColumn column = this.table.columns[index];
                column.HeaderKey = headerKey;
                column.HeaderText = loc._(headerKey);
                column.Visible = true;
                column.Hidden = false;
                // Only Decimal and Integer columns get totals; Double is sorted and aligned as a
                // number but not totaled.
                column.ShowTotal = info.DataType == ComparingType.Decimal || info.DataType == ComparingType.Integer;
                if (info.DataType == ComparingType.Decimal || info.DataType == ComparingType.Integer || info.DataType == ComparingType.Double)
                {
                    column.SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Decimal;
                    column.ContentAlignment = DataGridViewContentAlignment.MiddleRight;
                }
                else if (info.DataType == ComparingType.DateTime)
                {
                    column.SortRule = AdvancedDataGridViewTextBoxColumnSortRule.DateTime;
                }

                // The column definition is kept in step with the visible column, since both are
                // read back by table settings and the RTD menu.
                TableColumnDefinition columnDef = this.table.ColumnDefinitions[index];
                columnDef.HeaderKey = headerKey;
                columnDef.Visible = true;
                columnDef.Hidden = false;
                columnDef.ShowTotal = info.DataType == ComparingType.Decimal || info.DataType == ComparingType.Integer;
                // Any type not listed falls back to String.
                columnDef.ColumnType = info.DataType switch
                {
                    ComparingType.Decimal => TableComparingType.Decimal,
                    ComparingType.Integer => TableComparingType.Integer,
                    ComparingType.Double => TableComparingType.Double,
                    ComparingType.DateTime => TableComparingType.DateTime,
                    ComparingType.String => TableComparingType.String,
                    _ => TableComparingType.String,
                };

                // Recorded from the definition just set, so the saved state matches what is shown.
                this.columnsState.Add(new ColumnState(this.table.ColumnDefinitions[index].HeaderKey, this.table.ColumnDefinitions[index].ColumnType));

                index++;
            }

            // Dictionary.Add throws if two GroupInfo keys reduce to the same display name, such as
            // "#10.X" and "#20.X".
            this.groupHeaderKeys.Add(groupHeaderKeyName, groupHeaderKeys);
        }

        // The fixed columns are added to the General and Info groups. If an additional info group
        // already uses one of those names, the fixed columns join its set.
        string generalGroupName = this.GetGroupName(GENERAL_GROUP);
        if (!this.groupHeaderKeys.ContainsKey(generalGroupName))
        {
            this.groupHeaderKeys.Add(this.GetGroupName(generalGroupName), new HashSet<string>());
        }

        // Columns 0 and 3 form the General group; 1, 2, 4, 5, 6 and 7 form the Info group.
        this.groupHeaderKeys[generalGroupName].Add(this.table.columns[0].HeaderKey);
        this.groupHeaderKeys[generalGroupName].Add(this.table.columns[3].HeaderKey);

        string infoGroupName = this.GetGroupName(INFO_GROUP);
        if (!this.groupHeaderKeys.ContainsKey(infoGroupName))
        {
            this.groupHeaderKeys.Add(infoGroupName, new HashSet<string>());
        }

        this.groupHeaderKeys[infoGroupName].Add(this.table.columns[1].HeaderKey);
        this.groupHeaderKeys[infoGroupName].Add(this.table.columns[2].HeaderKey);
        this.groupHeaderKeys[infoGroupName].Add(this.table.columns[5].HeaderKey);
        this.groupHeaderKeys[infoGroupName].Add(this.table.columns[6].HeaderKey);
        this.groupHeaderKeys[infoGroupName].Add(this.table.columns[4].HeaderKey);
        this.groupHeaderKeys[infoGroupName].Add(this.table.columns[7].HeaderKey);

        this.table.ColorColumns();
        this.table.UpdateForceUpdateColumns();
        this.table.UpdateSortedColumns();
        this.table.UpdateHeaderContextMenu();
    }

    /// <summary>
    /// Restores the column headers and types recorded in columnsState, starting at column 8. It
    /// leaves additionalInfoColumns and groupHeaderKeys as they were.
    /// </summary>
    private void UpdateTableColumnsByLastColumnState()
    {
        for (int i = 8; i < this.table.columns.Count; i++) // skip general columns
        {
            this.table.columns[i].Hidden = true;
        }

        int generalColumsCount = 8; // skip general columns
        int index = generalColumsCount;
        foreach (ColumnState columnState in this.columnsState)
        {
            TableColumn column = this.table.columns[index];
            // Keys are stored raw and passed through loc.key again here, while the header text is
            // localized from the same key.
            column.HeaderKey = loc.key(columnState.HeaderKey);
            column.HeaderText = loc._(columnState.HeaderKey);
            column.Visible = true;
            column.Hidden = false;

            TableColumnDefinition columnDef = this.table.ColumnDefinitions[index];
            columnDef.HeaderKey = loc.key(columnState.HeaderKey);
            columnDef.Visible = true;
            columnDef.Hidden = false;
            columnDef.ColumnType = columnState.ComparingType;

            // Matches the rule in UpdateTableColumns: totals only for Decimal and Integer.
            if (columnDef.ColumnType == TableComparingType.Decimal || columnDef.ColumnType == TableComparingType.Integer)
            {
                column.ShowTotal = true;
                columnDef.ShowTotal = true;
            }

            index++;
        }

        this.table.ColorColumns();
        this.table.UpdateForceUpdateColumns();
        this.table.UpdateSortedColumns();
        this.table.UpdateHeaderContextMenu();
    }

    /// <summary>
    /// Strips a "#&lt;prefix&gt;." lead-in, so "#80.Info" gives "Info". A value without "#" or
    /// without a period is returned unchanged, and only text up to the first period is removed.
    /// </summary>
    private string GetGroupName(string groupValue)
    {
        if (groupValue.StartsWith("#"))
        {
            int periodowIndex = groupValue.IndexOf(".");
            if (periodowIndex != -1)
            {
                return groupValue.Remove(0, periodowIndex + 1);
            }
        }

        return groupValue;
    }

    /// <summary>
    /// Stores the current table "Columns" setting and the base "Actions" setting under the current
    /// vendor, replacing any earlier entry. With no vendor it does nothing.
    /// </summary>
    private void SaveColumnsGroupSettings()
    {
        if (string.IsNullOrEmpty(this.currentConnectionVendorName))
        {
            return;
        }

        SettingItem actionsSetting = base.Settings.GetItemByName(nameof(TablePlugin.Actions));
        SettingItem columns = this.table.Settings.GetItemByName("Columns");
        var settings = new List<SettingItem> { columns, actionsSetting };
        if (!this.groupColumnsSettings.TryAdd(this.currentConnectionVendorName, settings))
        {
            this.groupColumnsSettings[this.currentConnectionVendorName] = settings;
        }
    }

    /// <summary>
    /// If the current vendor has cached settings, they are applied to the table and the base. The
    /// alerts are reset to clones of the Initialize snapshot in between. Column 3 is marked for
    /// totals in either case.
    /// </summary>
    private void SetGroupColumnsSettings()
    {
        if (string.IsNullOrEmpty(this.currentConnectionVendorName))
        {
            return;
        }

        if (this.groupColumnsSettings.TryGetValue(this.currentConnectionVendorName, out var groupSettings))
        {
            this.table.Settings = groupSettings;

            var alertsData = this.TableAlertsData;
            // Marks every alert that is not a filter alert for removal and assigns the list back,
            // so those alerts are removed before the defaults replace the list.
            alertsData.ForEach(a => { a.ToRemove = !a.FilterAlert; });
            this.TableAlertsData = alertsData;

            this.TableAlertsData = this.defaultTableAlertsData.Select(a => (AlertData)a.Clone()).ToList();

            base.Settings = groupSettings;
        }

        this.table.columns[3].ShowTotal = true;
    }

    /// <summary>
    /// On top of the base settings, adds the ShowTotal flag and these hidden entries: the vendor
    /// name, the column state, the checked connection Ids, and the per-vendor cache.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;

            settings.Add(new SettingItemBoolean(nameof(this.ShowTotal), this.ShowTotal)
            {
                Text = loc._("Show total"),
                SortIndex = 31,
            });

            settings.Add(new SettingItemString("CurrentVendorName", this.currentConnectionVendorName)
            {
                VisibilityMode = VisibilityMode.Hidden,
            });

            List<SettingItem> columnsStateGroup = new List<SettingItem>();
            foreach (ColumnState columnState in this.columnsState)
            {
                // Each column becomes a group named "column" plus its header key, holding the key
                // and the comparing type as an integer; the setter reads them back by the same
                // names.
                columnsStateGroup.Add(new SettingItemGroup(group: "column" + columnState.HeaderKey,
                items: new List<SettingItem>
                {
                        new SettingItemString(nameof(ColumnState.HeaderKey), columnState.HeaderKey),
                        new SettingItemInteger(nameof(ColumnState.ComparingType), (int)columnState.ComparingType),
                }));
            }

            settings.Add(new SettingItemGroup(group: "ColumnsState", items: columnsStateGroup)
            {
                VisibilityMode = VisibilityMode.Hidden,
            });

            List<SettingItem> selectedConnectionId = new List<SettingItem>();
            foreach (string connectionName in this.activeConnectionIdVisibility)
            {
                // Each Id is used as both the name and the value; the setter reads only the value.
                selectedConnectionId.Add(new SettingItemString(connectionName, connectionName));
            }

            settings.Add(new SettingItemGroup(group: "SelectedConnections", items: selectedConnectionId)
            {
                VisibilityMode = VisibilityMode.Hidden,
            });

            // Refreshes the current vendor's cache entry, so the saved settings include the layout
            // as it is now.
            this.SaveColumnsGroupSettings();

            List<SettingItem> groupColumnsSettings = new List<SettingItem>();
            foreach (var visibilityGroup in this.groupColumnsSettings)
            {
                groupColumnsSettings.Add(new SettingItemGroup(group: visibilityGroup.Key,
                    items: visibilityGroup.Value)
                {
                    VisibilityMode = VisibilityMode.Hidden,
                });
            }

            var viewSettings = new SettingItemGroup(group: "GroupColumnsSettings", items: groupColumnsSettings);
            // Per-column ShowTotal entries are stripped, so the cached vendor settings do not
            // carry them.
            this.RemoveShowTotalSIFromGroupColumns(viewSettings);
            settings.Add(viewSettings);

            return settings;
        }
        set
        {
            // The order matters here. The column state is loaded before the vendor is applied,
            // because UpdateTableColumns falls back on columnsState when the vendor has no
            // accounts.
            base.Settings = value;
            SettingsHolder settingsHolder = new SettingsHolder(value);

            if (settingsHolder.TryGetValue(nameof(this.ShowTotal), out var showTotal))
            {
                this.ShowTotal = (bool)showTotal.Value;
            }

            if (settingsHolder.TryGetValue("ColumnsState", out var columnsState))
            {
                var groupSettings = new SettingsHolder(columnsState.Value as IList<SettingItem>);
                foreach (var si in groupSettings)
                {
                    SettingsHolder columnStateSettings = new SettingsHolder(si.Value.Value as IList<SettingItem>);

                    if (columnStateSettings.TryGetValue(nameof(ColumnState.HeaderKey), out var columnheaderKey)
                    && columnStateSettings.TryGetValue(nameof(ColumnState.ComparingType), out var comparingType))
                    {
                        // Entries are appended to columnsState; groups lacking either value are
                        // skipped.
                        this.columnsState.Add(new ColumnState(columnheaderKey.GetValue<string>(), comparingType.GetValue<TableComparingType>()));
                    }
                }
            }

            if (settingsHolder.TryGetValue("CurrentVendorName", out var currentVendorName))
            {
                this.currentConnectionVendorName = currentVendorName.GetValue<string>();
                this.UpdateTableColumns();
            }

            if (settingsHolder.TryGetValue("SelectedConnections", out var selectedConnections))
            {
                var items = selectedConnections.Value as IList<SettingItem>;
                // The saved Ids replace the current filter selection.
                this.activeConnectionIdVisibility.Clear();
                foreach (var item in items)
                {
                    this.activeConnectionIdVisibility.Add((string)item.Value);
                }
            }

            // The cache is merged only when the value was not a default, and it is then applied to
            // the current vendor. That branch returns without SaveColumnsGroupSettings, so the
            // loaded entry is not overwritten by the table's present settings.
            if (settingsHolder.TryGetValue("GroupColumnsSettings", out var groupSettingItem) && groupSettingItem.ValueChangingReason != SettingItemValueChangingReason.Default)
            {
                this.RemoveShowTotalSIFromGroupColumns(groupSettingItem);

                var groupSettings = new SettingsHolder(groupSettingItem.Value as IList<SettingItem>);
                foreach (var si in groupSettings)
                {
                    if (!this.groupColumnsSettings.TryAdd(si.Key, si.Value.Value as IList<SettingItem>))
                    {
                        this.groupColumnsSettings[si.Key] = si.Value.Value as IList<SettingItem>;
                    }
                }

                this.SetGroupColumnsSettings();
                return;
            }

            // Without a cache to load, the present layout is stored for the current vendor.
            this.SaveColumnsGroupSettings();
        }
    }

    /// <summary>
    /// Walks each vendor entry of the group, finds its "Columns" list, and removes the "ShowTotal"
    /// item from every column's settings. Entries without a "Columns" list are skipped.
    /// </summary>
    private void RemoveShowTotalSIFromGroupColumns(SettingItem groupColumnsSettings)
    {
        var groupSettings = new SettingsHolder(groupColumnsSettings.Value as IList<SettingItem>);
        foreach (var si in groupSettings)
        {
            var columnList = si.Value.Value as IList<SettingItem>;

            if (columnList?.GetItemByName("Columns")?.Value is IList<SettingItem> siList)
            {
                foreach (var columnSI in siList)
                {
                    var columnSettings = columnSI.Value as IList<SettingItem>;
                    var showTotalSI = columnSettings.GetItemByName("ShowTotal");
                    if (showTotalSI != null)
                    {
                        columnSettings.Remove(showTotalSI);
                    }
                }
            }
        }
    }

    /// <summary>
    /// The panel needs at least one live connection.
    /// </summary>
    public override ConnectionDependency GetConnectionStateDependency() =>
        new () { Behavior = ConnectionDependencyBehavior.RequireAtLeastOneConnected };

    /// <summary>
    /// The RTD submenu is rebuilt on every opening from the visible columns, grouped like the
    /// header menu. Each group ends with a "Copy all" that passes the group's text, which is the
    /// groupHeaderKeys key, so CopyRTDFormula can find the group's columns.
    /// </summary>
    protected override void ShowContextMenu(NativeContextMenu contextMenu)
    {
        bool rtdEnabled = (bool)Application.Instance.Settings.GetSettingValue("EnableRTD");
        this.copyRtdFormulaMenuItem.Visible = rtdEnabled;

        if (rtdEnabled)
        {
            List<NativeMenuItem> columnItems = new ();
            foreach (TableColumn column in this.table.columns.Where(c => c.Visible && !c.Hidden))
            {
                columnItems.Add(new NativeMenuItem
                {
                    Text = column.HeaderText,
                    Action = _ => this.CopyRTDFormula(indexColumn: column.index),
                    Tag = column,
                });
            }

            var columnRTDItems = this.DivideIntoGroups(columnItems);

            foreach (var item in columnRTDItems)
            {
                item.Items.Add(new NativeMenuSeparator());
                item.Items.Add(new NativeMenuItem
                {
                    Text = "Copy all",
                    Action = nativeMenuItem => this.CopyRTDFormula(-1, item.Text),
                });
            }

            this.copyRtdFormulaMenuItem.Items = columnRTDItems;
            this.copyRtdFormulaMenuItem.Items.Add(new NativeMenuSeparator());
            // The top-level "Copy all" passes no column or group, so every visible column is
            // copied.
            this.copyRtdFormulaMenuItem.Items.Add(new NativeMenuItem
            {
                Text = "Copy all",
                Action = nativeMenuItem => this.CopyRTDFormula(),
            });
        }

        // The base "Columns visibility" menu, found by its text, is regrouped the same way when it
        // is present.
        var columnsVisibilityMenu = contextMenu.Items.FirstOrDefault(c => c.Text == "Columns visibility");
        if (columnsVisibilityMenu != null)
        {
            columnsVisibilityMenu.Items = this.DivideIntoGroups(columnsVisibilityMenu.Items);
        }

        var viewItem = new NativeMenuItem()
        {
            Text = "View",
            Items = new List<NativeMenuItem>()
            {
                new ()
                {
                    Text = "Show total",
                    IsCheckable = true,
                    Checked = this.ShowTotal,
                    Action = e => this.ShowTotal = !this.ShowTotal,
                },
            },
        };

        // Inserted before the last item; the menu must already hold at least one item, or Insert
        // gets -1 and throws.
        contextMenu.Items.Insert(contextMenu.Items.Count - 1, viewItem);
        base.ShowContextMenu(contextMenu);
    }

    /// <summary>
    /// The base shows a fresh menu holding the regrouped items instead of the one it built.
    /// </summary>
    protected void ShowTableHeaderContextMenu(NativeContextMenu contextMenu)
    {
        NativeContextMenu headerContextMenu = new NativeContextMenu();
        var groupedItems = this.DivideIntoGroups(contextMenu.Items);
        headerContextMenu.Items = groupedItems;
        base.ShowHeaderContextMenu(headerContextMenu);
    }

    /// <summary>
    /// Makes one submenu per entry of groupHeaderKeys, holding the items whose Tag is a TableColumn
    /// with a header key in that group. Items without such a tag fall into no group, and a column
    /// listed in two groups appears in both.
    /// </summary>
    private List<NativeMenuItem> DivideIntoGroups(List<NativeMenuItem> contextMenuItems)
    {
        List<NativeMenuItem> groupedItems = new ();
        foreach (KeyValuePair<string, HashSet<string>> item in this.groupHeaderKeys)
        {
            groupedItems.Add(new NativeMenuItem
            {
                Text = item.Key,
                Items = contextMenuItems.Where(i => item.Value.Contains((i.Tag as TableColumn)?.HeaderKey)).ToList(),
            });
        }

        return groupedItems;
    }

    protected override void OnLayoutUpdated()
    {
        base.OnLayoutUpdated();

        if (this.table != null)
        {
            // The table is pushed down by 30 when the toolbar is shown, which matches the toolbar
            // height set below.
            this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);
        }

        if (this.toolBarRenderer != null)
        {
            this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
            this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
            this.toolBarRenderer.Layout.Height = 30;
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
        }
    }

    public override void Localize()
    {
        base.Localize();

        this.filterActiveConnectionController?.UpdateFilterStatus();
        this.copyRtdFormulaMenuItem.Text = loc._("Copy RTD formula");
    }

    /// <summary>
    /// Unsubscribes the handlers Initialize attached before the base disposes the table.
    /// </summary>
    public override void Dispose()
    {
        this.table.AfterEditItem -= this.Table_AfterEditItem;
        this.table.ProcessCellValueBeforeEdit -= this.Table_ProcessCellValueBeforeEdit;
        this.table.HeaderContextMenuReady -= this.ShowTableHeaderContextMenu;
        this.activeVendorConnectionController.ValueChanged -= this.ConnectionGroupChanged;
        this.filterActiveConnectionController.AplyFiltration -= this.ActiveConnectionController_AplyFiltration;
        base.Dispose();
    }

    /// <summary>
    /// With nothing selected it returns before touching the clipboard. The columns are picked by
    /// index, else by group name, else all visible ones, and the group and all-columns cases are
    /// ordered by DisplayIndex. A header row is followed by one row of formulas per selected
    /// account.
    /// </summary>
    private void CopyRTDFormula(int indexColumn = -1, string groupeName = null)
    {
        if (this.table.SelectedItems.Count == 0)
        {
            return;
        }

        var sb = new StringBuilder();

        try
        {
            var rtdFormula = (string)Application.Instance.Settings.GetSettingValue("RtdCustomFormula");
            var rtdSeparator = (string)Application.Instance.Settings.GetSettingValue("RtdCustomSeparator");
            List<int> columnIndexList = new ();
            if (indexColumn != -1)
            {
                columnIndexList.Add(indexColumn);
            }
            else if (!string.IsNullOrEmpty(groupeName) && this.groupHeaderKeys.TryGetValue(groupeName, out var groupeItems))
            {
                var columns = this.table.columns.Where(i => groupeItems.Contains(i.HeaderKey)).ToList();
                columnIndexList.AddRange(columns
                    .FindAll(c => c.Visible && !c.Hidden)
                    .OrderBy(c => c.DisplayIndex)
                    .Select(c => c.Index)
                    .ToList());
            }
            else
            {
                columnIndexList.AddRange(this.table.columns
                    .FindAll(c => c.Visible && !c.Hidden)
                    .OrderBy(c => c.DisplayIndex)
                    .Select(c => c.Index)
                    .ToList());
            }

            // Headers are joined by tabs, with no tab before the first.
            bool first = true;
            for (int i = 0; i < columnIndexList.Count; i++)
            {
                int columnvalue = columnIndexList[i];
                if (!first)
                {
                    sb.Append('\t');
                }

                sb.Append(this.table.columns[columnvalue].HeaderText);
                first = false;
            }

            sb.Append("\r\n");

            for (int n = 0; n < this.table.SelectedItems.Count; n++)
            {
                if (this.table.SelectedItems[n] is AccountTableItem item)
                {
                    for (int i = 0; i < columnIndexList.Count; i++)
                    {
                        int columnvalue = columnIndexList[i];
                        // Default columns get their key from the row; additional info columns get
                        // it from the index map. A column with neither produces no cell in that
                        // row.
                        if (item.TryGetDefaultColumnInfoKey(columnvalue, out string infoKey) ||
                            this.additionalInfoColumns.TryGetValue(columnvalue, out infoKey))
                        {
                            var parameters = new[]
                            {
                                "\"TradingPlatform\"",
                                "\"\"",
                                "\"GetAccountInfo\"",
                                "\"" + item.CurrentAccount.Id + "\"",
                                "\"" + infoKey + "\"",
                                "\"" + item.CurrentAccount.Connection.Name + "\"",
                            };

                            // With formula "RTD", separator ";", account "42", key "K" and
                            // connection "C", this yields
                            // =RTD("TradingPlatform";"";"GetAccountInfo";"42";"K";"C"). Every cell
                            // is followed by a tab.
                            string rtdFunction = $"={rtdFormula}({string.Join(rtdSeparator, parameters)})";

                            sb.Append(rtdFunction);
                            sb.Append('\t');
                        }
                    }

                    sb.Append("\r\n");
                }
            }
        }
        catch (Exception ex)
        {
            // A failure is logged, and whatever text was built so far is still copied below.
            Core.Instance.Loggers.Log(ex, "AccountOverviewPanel:CopyRTDFormula");
        }

        this.Window.ClipboardManager.SetTextToClipboard(sb.ToString());
    }

    /// <summary>
    /// Header key and table comparing type of one additional info column, kept so the column can be
    /// restored and persisted.
    /// </summary>
    private class ColumnState
    {
        public string HeaderKey { get; set; }

        public TableComparingType ComparingType { get; set; }

        public ColumnState(string headerKey, TableComparingType tableComparingType)
        {
            this.HeaderKey = headerKey;
            this.ComparingType = tableComparingType;
        }
    }
}
