/*
 * Shows crypto account balances in a table panel, either for one chosen account or for all crypto
 * accounts together, grouped by asset or by account. Initialize builds the toolbar (two mode
 * combos and an account picker) and the table; Populate then sets the no-data state and calls
 * OnAccountsModeChanged, which rebuilds rows through RepopulateTable and sets grouping and totals
 * through RegroupTable. Rows come from each account's Balances and its BalanceUpdated events, and
 * each added balance is also filed into balancesCache, which the total formatter uses to show a
 * group's share of the USD total. Mode changes from the combos or from restored settings go
 * through the AccountsMode and GroupingMode setters, which react only to a real change.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using static CryptoBalancesPanel.Misc.GroupingMode;

namespace CryptoBalancesPanel
{
    public sealed class CryptoBalancesPanel : Plugin, ILinkable
    {
        #region Fields

        private ToolBarRenderer toolBarRenderer;
        private ToolbarRendererComboBoxItem accountsModeComboBox;
        private ToolbarRendererComboBoxItem groupingModeComboBox;
        private ToolBarRendererAccountItem accountToolbarItem;
        private Table table;
        private Misc.AccountsMode accountsMode;
        private Misc.GroupingMode groupingMode;
        private NativeMenuItem symbolLinkMenuItem;
        /// <summary>
        /// Accounts whose BalanceUpdated event this panel is subscribed to; every path that clears
        /// it unsubscribes first, so no account holds a handler twice.
        /// </summary>
        private readonly List<CryptoAccount> currentAccounts = new();
        /// <summary>
        /// Balances listed under a grouping key: the asset ISO code in AssetCombinedByName mode,
        /// otherwise the connection name, as chosen by CacheBalances.
        /// </summary>
        private readonly Dictionary<string, List<CryptoAssetBalances>> balancesCache = new();

        private bool noDataMode;

        #endregion

        #region Properties

        /// <summary>
        /// Describes the panel to the host: localized title, panel group, sort position, a window
        /// that accepts drops, and the ALLOW_MANUAL_CREATION custom property.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "CryptoBalancesPanel",
                Title = loc.key("Crypto balances"),
                Group = PluginGroup.Panel | PluginGroup.TradingPlatform,
                ShortName = "CrB",
                SortIndex = 20,
                HelpURL = "https://help.tradingdesk.example/informational-panels/crypto-balances",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowDrop = true,
                    BrowserUsageType = BrowserUsageType.BuiltIn
                },
                CustomProperties = new Dictionary<string, object>
                {
                    {"ALLOW_MANUAL_CREATION", true}
                }
            };
        }

        /// <summary>
        /// Two layout units wide and two units tall.
        /// </summary>
        public override Size DefaultSize => new(UnitSize.Width * 2, UnitSize.Height * 2);
        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        /// <summary>
        /// Has a value only in Single mode; in any other mode it reads as null.
        /// </summary>
        public override Account CurrentAccount
        {
            get
            {
                if (this.AccountsMode != Misc.AccountsMode.Single)
                    return null;

                return this.accountToolbarItem?.SelectedAccount;
            }
            set
            {
                // Assignments outside Single mode, and values that are not crypto accounts (null
                // included), are ignored, so the picker keeps its selection.
                if (this.AccountsMode != Misc.AccountsMode.Single)
                    return;

                if (this.accountToolbarItem != null && value is CryptoAccount)
                    this.accountToolbarItem.SelectedAccount = value;
            }
        }

        private Misc.AccountsMode AccountsMode
        {
            get => this.accountsMode;
            set
            {
                // Ignoring a repeated value means re-selecting the same combo entry, or restoring
                // an unchanged setting, does not rebuild the table.
                if (this.accountsMode == value)
                    return;

                this.accountsMode = value;
                this.OnAccountsModeChanged();
            }
        }

        private Misc.GroupingMode GroupingMode
        {
            get => this.groupingMode;
            set
            {
                if (this.groupingMode == value)
                    return;

                this.groupingMode = value;
                this.OnGroupingModeChanged();
            }
        }

        protected override List<AlertData> TableAlertsData
        {
            get => this.table.GetAletrsData();
            // Stores the alerts in the base class first, then hands the base's copy to the table,
            // so both hold the same list.
            set
            {
                base.TableAlertsData = value;
                this.table.SetAlertsData(base.TableAlertsData);
            }
        }

        private bool NoDataMode
        {
            get => this.noDataMode;
            set
            {
                // Only a true value changes the table. It sets the no-data glyph and marks the
                // background dirty, and the message texts come from Localize; false just clears
                // the flag.
                this.noDataMode = value;

                if (value)
                {
                    this.table.NoDataGlyph = "\uE902";
                    this.table.BGIsDirty();
                }
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Appends the table's own settings under "Table" and both modes as hidden
                // integers, so the chosen modes are saved with the panel without appearing in the
                // settings window.
                var result = base.Settings;
                result.Add(new SettingItemGroup("Table", this.table.Settings));
                result.Add(new SettingItemInteger("accountsMode", (int)this.AccountsMode) {VisibilityMode = VisibilityMode.NotVisible});
                result.Add(new SettingItemInteger("groupingMode", (int)this.GroupingMode) {VisibilityMode = VisibilityMode.NotVisible});

                return result;
            }

            set
            {
                // Table settings are applied before the modes, so any rebuild or regrouping set
                // off by a changed mode runs on the restored columns. Each mode falls back to its
                // current value when its key is missing, and then the setter does nothing.
                if (value.GetItemByName("Table")?.Value is IList<SettingItem> tableSettings)
                    this.table.Settings = tableSettings;

                this.AccountsMode = (Misc.AccountsMode)value.GetValueOrDefault((int)this.AccountsMode, "accountsMode");
                this.GroupingMode = (Misc.GroupingMode)value.GetValueOrDefault((int)this.GroupingMode, "groupingMode");
                base.Settings = value;
            }
        }

        /// <summary>
        /// Groups the settings window: the table's View item and HideZeroBalances go under "View"
        /// (sort 10), and each visible column found under Table/Columns gets its own subgroup under
        /// "Columns" (sort 20), named by the column text and ordered by its SortIndex.
        /// </summary>
        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            var viewGroup = new SettingItemVisualGroup("View", 10, null);
            settings.ApplyVisualGroup(viewGroup, "Table", "View");
            settings.ApplyVisualGroup(viewGroup, "HideZeroBalances");

            var columnsGroup = new SettingItemVisualGroup(loc._("Columns"), 20, null);

            foreach (var columnItem in settings.GetItemsByPath("Table", "Columns"))
            {
                // Hidden column entries are skipped, so their inner settings keep whatever visual
                // group they already had.
                if (columnItem.VisibilityMode != VisibilityMode.NotVisible)
                {
                    var columnGroup = new SettingItemVisualGroup(loc._(columnItem.Text), columnItem.SortIndex, columnsGroup);

                    // Every setting inside the column entry is moved into that column's subgroup.
                    foreach (var item in (IList<SettingItem>)columnItem.Value)
                    {
                        item.VisualGroup = columnGroup;
                    }
                }
            }
        }

        #endregion

        #region Constructors

        public CryptoBalancesPanel()
        {
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Must run before Populate, the settings setter or the linking members, all of which use
        /// the toolbar items, the table or the linking service created here.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            this.AlertsAllowed = true;
            this.AllowDataExport = true;

            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 5);

            this.toolBarRenderer.AddItem(this.accountsModeComboBox = new ToolbarRendererComboBoxItem
            {
                Width = 150,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });

            // One combo entry per enum value, shown by its description and carrying the enum value
            // itself, which AccountsModeComboBoxOnValueChanged casts back.
            this.accountsModeComboBox.Items = Enum.GetValues(typeof(Misc.AccountsMode))
                .Cast<Misc.AccountsMode>()
                .Select(i => new ComboItem(i.GetDescription(), i))
                .ToList();

            this.accountsModeComboBox.ValueChanged += this.AccountsModeComboBoxOnValueChanged;

            this.toolBarRenderer.AddItem(this.groupingModeComboBox = new ToolbarRendererComboBoxItem
            {
                Width = 150,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });

            this.groupingModeComboBox.Items = Enum.GetValues(typeof(Misc.GroupingMode))
                .Cast<Misc.GroupingMode>()
                .Select(i => new ComboItem(i.GetDescription(), i))
                .ToList();

            this.groupingModeComboBox.ValueChanged += this.GroupingModeComboBoxOnValueChanged;

            // The account picker is owned by this panel; its ValueChanged rebuilds the rows and
            // the title through AccountLookup_ValueChanged.
            this.toolBarRenderer.AddItem(this.accountToolbarItem = new ToolBarRendererAccountItem {Owner = this});
            this.accountToolbarItem.ValueChanged += this.AccountLookup_ValueChanged;
            this.table = new Table(this.Window);
            // The empty item passed here sets up the table's columns, so the column indexes used
            // below and in RegroupTable are those of CryptoAssetBalancesItem.
            this.table.Initialize(new CryptoAssetBalancesItem());
            this.table.ContextMenuReady += this.ShowContextMenu;
            this.table.TableFilterMenuReady += this.ShowFilterMenu;
            this.table.AfterButtonItem += this.Table_AfterButtonItem;
            this.table.TableFormatTotal += this.TableOnTableFormatTotal;
            // Default filter condition: Total (column 1) not equal to zero, set up without
            // applying it immediately.
            this.table.UpdateFilters(new List<ConditionBase>
            {
                new TableAlertCondition(1, TableConditionType.NotEqual, 0.ToString(), 0)
            }, false);

            // Columns 10 and 11 hold the per-row checkboxes set up in AddTableRow; they are
            // right-aligned.
            this.table.columns[11].ContentAlignment = DataGridViewContentAlignment.MiddleRight;
            this.table.columns[10].ContentAlignment = DataGridViewContentAlignment.MiddleRight;

            this.table.NecessaryColumn1 = 13;
            this.table.NecessaryColumn2 = 14;
            this.table.OnSettingsContextMenuClick += () => ShowPanelSettings("View");
            // Display order becomes column 0, then 14, then 13, then columns 1 through 12;
            // UpdateSortedColumns then applies the new order.
            this.table.columns[0].DisplayIndex = 0;
            this.table.columns[1].DisplayIndex = 3;
            this.table.columns[2].DisplayIndex = 4;
            this.table.columns[3].DisplayIndex = 5;
            this.table.columns[4].DisplayIndex = 6;
            this.table.columns[5].DisplayIndex = 7;
            this.table.columns[6].DisplayIndex = 8;
            this.table.columns[7].DisplayIndex = 9;
            this.table.columns[8].DisplayIndex = 10;
            this.table.columns[9].DisplayIndex = 11;
            this.table.columns[10].DisplayIndex = 12;
            this.table.columns[11].DisplayIndex = 13;
            this.table.columns[12].DisplayIndex = 14;
            this.table.columns[13].DisplayIndex = 2;
            this.table.columns[14].DisplayIndex = 1;
            this.table.UpdateSortedColumns();
            // Turns on the table's total row; RegroupTable later picks which columns show a sum in
            // it.
            this.table.ShowTotal = true;

            // Submenu of symbols for the selected asset, filled again on each selection change by
            // Table_SelectionChanged.
            this.table.ContextMenuItems.Add(this.symbolLinkMenuItem = new NativeMenuItem
            {
                Text = loc.key("Linked symbol")
            });

            this.table.SelectionChanged += this.Table_SelectionChanged;

            // LinkingState and LinkingStateChanged at the end of the class fetch this service, so
            // they need this registration first.
            this.RegisterService<LinkingPluginService>();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // No-data mode when the platform has no crypto account at all; the table is resorted
            // only when there is data.
            this.NoDataMode = !Core.Instance.Accounts.Any(a => a is CryptoAccount);

            if (!this.NoDataMode)
                this.table.Resort();

            // The combos show the modes that may have come from restored settings.
            this.accountsModeComboBox.SetValue(this.AccountsMode);
            this.groupingModeComboBox.SetValue(this.GroupingMode);
            this.accountToolbarItem.Populate();
            // Called directly because the AccountsMode setter skips unchanged values, and the
            // first build of the rows, toolbar visibility and grouping has to happen here.
            this.OnAccountsModeChanged();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The toolbar takes 30 units at the top when shown, none when hidden, and the table's
            // top margin grows by the same height so it starts below the toolbar.
            var toolbarHeight = this.ShowToolBar ? 30 : 0;

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Height = toolbarHeight;
            }

            if (this.table != null)
                this.table.Layout.Margin = NonClientMargin.AddTop(toolbarHeight);
        }

        public override void OnAsyncTimer()
        {
            // In Single mode with no crypto account selected there is nothing to refresh, so the
            // timer tick is skipped.
            if (this.AccountsMode == Misc.AccountsMode.Single && this.CurrentAccount is not CryptoAccount)
                return;

            this.table.UpdateAllItems();
            this.table.OnTickAsync();
        }

        public override void Localize()
        {
            base.Localize();

            if (this.table != null)
            {
                this.table.Localize(this.PluginInfo.FolderName);
                this.table.NoDataMessage = loc._("This panel is crypto-specific");
                this.table.NoDataComment = loc._("You should have at least one active \n crypto-account to use it");
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.accountToolbarItem?.OnThemeChanged();

            // Assigning the flag to itself re-runs its setter, which reapplies the no-data glyph
            // and redraws the background in the new theme when the panel has no data.
            this.NoDataMode = this.NoDataMode;
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // The table sees the key first, then the base class handles it.
            this.table?.ProcessKeyDown(ev);
            base.OnKeyDown(ev);
        }

        protected override ExporterData GetExportData()
        {
            return this.table.GetExpoprterData();
        }

        /// <summary>
        /// Unsubscribes from every source this panel handed a handler to, including each tracked
        /// account's BalanceUpdated, so those objects stop calling into a disposed panel.
        /// </summary>
        public override void Dispose()
        {
            if (this.accountsModeComboBox != null)
            {
                this.accountsModeComboBox.ValueChanged -= this.AccountsModeComboBoxOnValueChanged;
            }

            if (this.groupingModeComboBox != null)
            {
                this.groupingModeComboBox.ValueChanged -= this.GroupingModeComboBoxOnValueChanged;
            }

            if (this.accountToolbarItem != null)
            {
                this.accountToolbarItem.ValueChanged -= this.AccountLookup_ValueChanged;
            }

            this.toolBarRenderer?.Dispose();

            this.table.SelectionChanged -= this.Table_SelectionChanged;

            foreach (var cryptoAccount in this.currentAccounts)
            {
                cryptoAccount.BalanceUpdated -= this.CryptoAccountOnBalanceUpdated;
            }

            this.currentAccounts.Clear();
            base.Dispose();
        }

        /// <summary>
        /// Rebuilds every row from scratch for the current mode: Single uses only the selected
        /// crypto account, any other mode uses every crypto account on the platform.
        /// </summary>
        private void RepopulateTable()
        {
            this.table.ClearAll();

            // Unsubscribing before the list is cleared keeps each account at one handler when it
            // is added again below.
            foreach (var cryptoAccount in this.currentAccounts)
            {
                cryptoAccount.BalanceUpdated -= this.CryptoAccountOnBalanceUpdated;
            }

            this.currentAccounts.Clear();
            // The cache is emptied with the rows because AddTableRow refills it for each balance
            // added.
            this.balancesCache.Clear();

            switch (this.AccountsMode)
            {
                case Misc.AccountsMode.Single:
                    if (this.CurrentAccount is CryptoAccount cryptoAccount1)
                        ProcessCryptoAccount(cryptoAccount1);
                    break;
                default:
                    foreach (var account in Core.Instance.Accounts.OfType<CryptoAccount>())
                    {
                        ProcessCryptoAccount(account);
                    }
                    break;
            }

            void ProcessCryptoAccount(CryptoAccount cryptoAccount)
            {
                this.currentAccounts.Add(cryptoAccount);
                cryptoAccount.BalanceUpdated += this.CryptoAccountOnBalanceUpdated;

                // Balances go in by asset name in descending order, with a missing asset sorted as
                // an empty name.
                foreach (var balances in cryptoAccount.Balances.OrderByDescending(h => h.Asset?.Name ?? string.Empty))
                {
                    this.AddTableRow(balances, cryptoAccount);
                }
            }
        }

        /// <summary>
        /// Wraps one balance in a table item, makes cells 10 and 11 editable checkboxes, files the
        /// balance into the cache under the current grouping key and regroups the table so the new
        /// row lands in its group.
        /// </summary>
        private void AddTableRow(CryptoAssetBalances balance, CryptoAccount cryptoAccount)
        {
            var item = new CryptoAssetBalancesItem(balance, cryptoAccount);

            var row = this.table.AddItem(item);

            row.cells[10].ReadOnly = false;
            row.cells[10].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.CheckBox
            };

            row.cells[11].ReadOnly = false;
            row.cells[11].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.CheckBox
            };

            this.CacheBalances(balance);
            this.table.Regroup();
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            // The panel counts as usable once any one connection is established.
            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.IfAtLeastOneConnectionEstablished
            };
        }

        private void Table_AfterButtonItem(TableItem item, int index)
        {
            if (index is not (10 or 11))
                return;

            _ = item.DataObject as CryptoAssetBalances;
        }

        /// <summary>
        /// Text for total cells. Columns 1-5 and 9 show nothing in the overall total row (groupRow
        /// null) and use the default format or a share in group rows; 6 and 7 use five decimals
        /// plus " BTC", 8 two decimals plus "$". For example 0.123456 in column 6 gives "0.12346
        /// BTC", with separators from the current culture.
        /// </summary>
        private string TableOnTableFormatTotal(double value, int column, TableGroupRow groupRow)
        {
            switch (column)
            {
                case 1:
                    if (groupRow == null)
                        return string.Empty;
                    break;
                case 2:
                    if (groupRow == null)
                        return string.Empty;
                    break;
                case 3:
                    if (groupRow == null)
                        return string.Empty;
                    break;
                case 4:
                    if (groupRow == null)
                        return string.Empty;
                    break;
                case 5:
                    if (groupRow == null)
                        return string.Empty;
                    break;
                case 6:
                case 7:
                    return value.ToString("N" + 5) + " BTC";
                case 8:
                    return value.ToString("N" + 2) + "$";
                case 9:
                    if (groupRow == null)
                        return string.Empty;

                    // Column 9 looks up its group by the row's GroupValue, so it shows text only
                    // where that value matches a cache key built by CacheBalances.
                    if (!this.balancesCache.TryGetValue(groupRow.GroupValue, out var balances))
                        return string.Empty;

                    // Share of this group in the USD total of all cached balances: a group with
                    // 250 out of 1000 shows "25.00%".
                    var total = this.balancesCache.Values.SelectMany(b => b).Sum(b => b.TotalInUSD);
                    var groupTotal = balances.Sum(b => b.TotalInUSD);

                    return $"{groupTotal / total:P2}";
            }

            // Columns not handled above, and group rows of columns 1-5, fall through to the
            // default price format.
            return value.FormatPriceWithMaxPrecision();
        }

        /// <summary>
        /// A new pick in the account picker reloads the rows for that account and refreshes the
        /// panel title.
        /// </summary>
        private void AccountLookup_ValueChanged()
        {
            this.RepopulateTable();
            this.UpdateTitle();
        }

        private void Table_SelectionChanged(object sender, EventArgs e)
        {
            if (this.symbolLinkMenuItem == null)
                return;

            // Runs only when the first selected row is a balance item carrying a
            // CryptoAssetBalances.
            if (this.table?.SelectedItems?.FirstOrDefault() is not CryptoAssetBalancesItem {DataObject: CryptoAssetBalances assetBalances})
                return;

            // Candidates are symbols on the current account's connection whose quoting currency or
            // product is the selected asset.
            var symbols = Core.Instance.Symbols
                .Where(s => s.ConnectionId == this.CurrentAccount?.ConnectionId && (s.QuotingCurrency != null && assetBalances.Asset == s.QuotingCurrency || s.Product != null && assetBalances.Asset == s.Product)).ToList();

            // The submenu is disabled when nothing matches and its items are replaced on every
            // selection, so old symbols never linger.
            this.symbolLinkMenuItem.Enabled = symbols.Count > 0;
            this.symbolLinkMenuItem.Items = new List<NativeMenuItem>();

            foreach (var symbol in symbols)
            {
                this.symbolLinkMenuItem.Items.Add(new NativeMenuItem
                {
                    Text = symbol.Name,
                    Action = _ => this.PublishLinking(LinkingScope.Symbol, symbol)
                });
            }
        }

        private void CryptoAccountOnBalanceUpdated(object sender, CryptoAccountEventArgs e)
        {
            // Only the BalanceUpdate reason adds a row; other reasons are ignored.
            if (e.Reason == AccountBalanceEventReason.BalanceUpdate)
                this.AddTableRow(e.Balances, sender as CryptoAccount);
        }

        private void AccountsModeComboBoxOnValueChanged()
        {
            // Goes through the property, so the rebuild runs only when the picked mode differs
            // from the current one.
            this.AccountsMode = (Misc.AccountsMode)this.accountsModeComboBox.SelectedItem.Value;
        }

        private void GroupingModeComboBoxOnValueChanged()
        {
            this.GroupingMode = (Misc.GroupingMode)this.groupingModeComboBox.SelectedItem.Value;
        }

        #endregion

        #region Private methods

        private void UpdateToolbar()
        {
            // The account picker is shown only in Single mode and the grouping combo only in All
            // mode.
            this.accountToolbarItem.Visible = this.AccountsMode == Misc.AccountsMode.Single;
            this.groupingModeComboBox.Visible = this.AccountsMode == Misc.AccountsMode.All;
        }

        /// <summary>
        /// Sets grouping, total columns and sort for the current modes, saving the group state
        /// first. Single mode turns grouping off and sums only columns 6-8. AssetCombinedByName
        /// groups by column 14, sums columns 1-9 and sorts by 13; AssetGroupedByAccount groups by
        /// 13, sums 6-9 and sorts by column 0.
        /// </summary>
        private void RegroupTable()
        {
            try
            {
                this.table.SaveGroupsState();

                if (this.AccountsMode == Misc.AccountsMode.Single)
                {
                    this.table.GroupIndex = -1;
                    SetShowTotal(1, false);
                    SetShowTotal(2, false);
                    SetShowTotal(3, false);
                    SetShowTotal(4, false);
                    SetShowTotal(5, false);
                    SetShowTotal(6, true);
                    SetShowTotal(7, true);
                    SetShowTotal(8, true);
                    SetShowTotal(9, false);
                    return;
                }

                switch (this.GroupingMode)
                {
                    case AssetCombinedByName:
                        this.table.GroupIndex = 14;
                        SetShowTotal(1, true);
                        SetShowTotal(2, true);
                        SetShowTotal(3, true);
                        SetShowTotal(4, true);
                        SetShowTotal(5, true);
                        SetShowTotal(6, true);
                        SetShowTotal(7, true);
                        SetShowTotal(8, true);
                        SetShowTotal(9, true);
                        this.table.SortIndex = 13;
                        this.table.Asc = true;
                        this.table.needResort = true;
                        break;
                    case Misc.GroupingMode.AssetGroupedByAccount:
                        this.table.GroupIndex = 13;
                        SetShowTotal(1, false);
                        SetShowTotal(2, false);
                        SetShowTotal(3, false);
                        SetShowTotal(4, false);
                        SetShowTotal(5, false);
                        SetShowTotal(6, true);
                        SetShowTotal(7, true);
                        SetShowTotal(8, true);
                        SetShowTotal(9, true);
                        this.table.SortIndex = 0;
                        this.table.Asc = true;
                        this.table.needResort = true;
                        break;
                }
            }
            catch
            {
                // ignored
            }
            finally
            {
                // The finally block means the column refresh and regroup run even when the setup
                // above throws.
                this.table.UpdateForceUpdateColumns();
                this.table.Regroup();
            }

            // Each listed column gets a sum as its total type, whether or not its total is shown.
            void SetShowTotal(int columnIndex, bool showTotal)
            {
                this.table.columns[columnIndex].ShowTotal = showTotal;
                this.table.columns[columnIndex].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;
            }
        }

        private void OnAccountsModeChanged()
        {
            // Entering Single mode with no selection picks the first crypto account; with none on
            // the platform the value is null and the CurrentAccount setter ignores it.
            if (this.accountsMode == Misc.AccountsMode.Single && this.CurrentAccount == null)
            {
                this.CurrentAccount = Core.Instance.Accounts.FirstOrDefault(a => a is CryptoAccount);
            }

            this.RepopulateTable();
            this.UpdateToolbar();
            this.RegroupTable();
        }

        /// <summary>
        /// After regrouping, the cache is rebuilt from every tracked account's balances, because
        /// the grouping key changes between asset ISO code and connection name.
        /// </summary>
        private void OnGroupingModeChanged()
        {
            this.UpdateToolbar();
            this.RegroupTable();

            this.balancesCache.Clear();

            foreach (var balance in this.currentAccounts.SelectMany(a => a.Balances))
            {
                this.CacheBalances(balance);
            }
        }

        private void CacheBalances(CryptoAssetBalances balance)
        {
            // The key follows the grouping mode at the time of the call, so cached lists go stale
            // if the mode changes, which is why OnGroupingModeChanged rebuilds them.
            var key = this.GroupingMode == AssetCombinedByName ? balance.Asset.IsoCode : balance.Connection.Name;

            if (!this.balancesCache.TryGetValue(key, out var balances))
            {
                this.balancesCache.Add(key, balances = new List<CryptoAssetBalances>());
            }

            balances.Add(balance);
        }

        #endregion

        #region ILinkable

        /// <summary>
        /// Both linking members forward to the LinkingPluginService registered in Initialize.
        /// </summary>
        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }

        #endregion
    }
}
