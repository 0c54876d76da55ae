using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace AlertsLogPanel
{
    public class AlertsLogPanel : TablePlugin, ILinkable
    {
        #region Static

        public static PluginInfo GetInfo()
        {
            var windowParameters = NativeWindowParameters.Panel;
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.Always;

            return new PluginInfo
            {
                Name = nameof(AlertsLogPanel),
                Title = loc.key("Alerts Log"),
                Group = PluginGroup.Panels,
                ShortName = "AlrL",
                SortIndex = 35,
                WindowParameters = windowParameters,
                CustomProperties = new()
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
        }

        #endregion Static

        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererButtonItem clearAllButton;
        private ToolBarRendererButtonItem ignoreAllButton;
        private NativeMenuItem clearAllContextMenuItem;
        private NativeMenuItem ignoreAllContextMenuItem;
        private TimeAdditionalColumnSettings timeAdditionalColumnSettings;
        private DateTimeAdditionalColumnSettings dataTimeAdditionalColumnSettings;

        protected override TableItem AssociatedTableItem => new AlertsLogTableItem();

        /// <summary>
        /// Shared by every panel instance and filled for the whole process lifetime, so a panel
        /// opened later can still show alerts raised before it existed.
        /// </summary>
        private static readonly ConcurrentQueue<Alert> alertsCache = new();

        static AlertsLogPanel()
        {
            // Subscribed once per process, before any panel exists; the handler is never removed,
            // so the queue only shrinks when a panel clears it.
            Core.Instance.OnAlert += alert => alertsCache.Enqueue(alert);
        }

        public override Size DefaultSize => new(this.UnitSize.Width * 2, this.UnitSize.Height);
        /// <summary>
        /// Follows the first selected row, so linked panels get the symbol of the highlighted
        /// alert; with no selection it falls back to the base value.
        /// </summary>
        public override TradingPlatform.BusinessLayer.Symbol CurrentSymbol
        {
            get
            {
                if (this.table != null && this.table.SelectedItems.Count > 0)
                    return this.table.SelectedItems[0].CurrentSymbol;

                return base.CurrentSymbol;
            }
            set => base.CurrentSymbol = value;
        }

        public override void Initialize()
        {
            base.Initialize();

            this.AlertsAllowed = true;

            this.timeAdditionalColumnSettings = new TimeAdditionalColumnSettings();
            this.timeAdditionalColumnSettings.TimeFormatChanged += this.DateTimeFormatChanged;

            this.dataTimeAdditionalColumnSettings = new DateTimeAdditionalColumnSettings();
            this.dataTimeAdditionalColumnSettings.DateTimeFormatChanged += this.DateTimeFormatChanged;

            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.AddItem(this.clearAllButton = Utils.CreateDefaultButton());
            this.toolBarRenderer.AddItem(this.ignoreAllButton = Utils.CreateDefaultButton());

            this.clearAllButton.OnMouseClick += this.ClearAllButton_OnMouseClick;
            this.ignoreAllButton.OnMouseClick += this.IgnoreAllButton_OnMouseClick;

            // Columns 5 and 6 hold the confirm and ignore action buttons, so they are excluded
            // from filtering and sorting and have blank headers; Table_AfterButtonItem depends on
            // these same indexes.
            this.table.columns[5].AllowFiltering = false;
            this.table.columns[5].UseSorting = false;
            this.table.columns[5].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

            this.table.columns[6].AllowFiltering = false;
            this.table.columns[6].UseSorting = false;
            this.table.columns[6].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

            // Column 0 uses the date/time settings and column 13 the time-only settings;
            // DateTimeFormatChanged pushes both formats to every row whenever either one changes.
            this.table.columns[0].AdditionalSettings = this.dataTimeAdditionalColumnSettings;
            this.table.columns[13].AdditionalSettings = this.timeAdditionalColumnSettings;

            this.table.ShowCreatePanelContextMenu = true;

            // Display order differs from column index: the action buttons (5, 6) go last and
            // column 3 moves near the end. Each display slot from 0 to 14 is used once.
            this.table.columns[0].DisplayIndex = 0;
            this.table.columns[12].DisplayIndex = 1;
            this.table.columns[13].DisplayIndex = 2;
            this.table.columns[4].DisplayIndex = 3;
            this.table.columns[1].DisplayIndex = 4;
            this.table.columns[2].DisplayIndex = 5;
            this.table.columns[7].DisplayIndex = 6;
            this.table.columns[8].DisplayIndex = 7;
            this.table.columns[9].DisplayIndex = 8;
            this.table.columns[10].DisplayIndex = 9;
            this.table.columns[11].DisplayIndex = 10;
            this.table.columns[3].DisplayIndex = 11;
            this.table.columns[14].DisplayIndex = 12;
            this.table.columns[5].DisplayIndex = 13;
            this.table.columns[6].DisplayIndex = 14;

            this.table.UpdateSortedColumns();
            this.table.AfterButtonItem += this.Table_AfterButtonItem;

            this.clearAllContextMenuItem = new NativeMenuItem
            {
                Action = _ => this.ClearAllButton_OnMouseClick(null),
                Enabled = this.clearAllButton.Enabled
            };
            // Its initial Enabled comes from the clear button, not the ignore button;
            // UpdateButtonState sets the right value on the next call.
            this.ignoreAllContextMenuItem = new NativeMenuItem
            {
                Action = _ => this.IgnoreAllButton_OnMouseClick(null),
                Enabled = this.clearAllButton.Enabled
            };
            this.table.ContextMenuItems.Add(this.clearAllContextMenuItem);
            this.table.ContextMenuItems.Add(this.ignoreAllContextMenuItem);
            this.table.ContextMenuItems.Add(new NativeMenuSeparator());

            // This subscription adds live alerts straight to this table. The static handler also
            // puts each alert in the shared cache, so the same alert is not replayed by this panel
            // because Populate has already run.
            Core.Instance.OnAlert += this.Core_OnAlert;
            this.RegisterService<LinkingPluginService>().UseTableAsSource();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // Takes a snapshot so alerts arriving while the loop runs do not break enumeration;
            // those alerts reach the table through Core_OnAlert.
            foreach (var alert in alertsCache.ToList())
                this.AddAlert(alert);

            this.UpdateButtonState();
        }

        public override void Localize()
        {
            base.Localize();

            string clearAll = loc._("Clear all");
            string ignoreAll = loc._("Ignore all");

            if (this.clearAllButton != null)
                this.clearAllButton.Text = clearAll.ToUpper();

            if (this.clearAllContextMenuItem != null)
                this.clearAllContextMenuItem.Text = clearAll;

            if (this.ignoreAllButton != null)
                this.ignoreAllButton.Text = ignoreAll.ToUpper();

            if (this.ignoreAllContextMenuItem != null)
                this.ignoreAllContextMenuItem.Text = ignoreAll;

            this.table.columns[5].HeaderText = string.Empty;
            this.table.columns[6].HeaderText = string.Empty;
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            this.table.columns[3].ForeColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            // The toolbar takes 30 units at the top when shown, and the table's top margin is
            // pushed down by the same amount so the two never overlap.
            int toolBarHeight = this.ShowToolBar ? 30 : 0;

            if (this.table != null)
                this.table.Layout.Margin = this.NonClientMargin.AddTop(toolBarHeight);

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.Height = toolBarHeight;
                this.toolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
            }
        }

        public override void Dispose()
        {
            // Unsubscribing is needed because Core outlives the panel; otherwise disposed panels
            // would keep receiving alerts.
            Core.Instance.OnAlert -= this.Core_OnAlert;

            if (this.clearAllButton != null)
                this.clearAllButton.OnMouseClick -= this.ClearAllButton_OnMouseClick;

            if (this.ignoreAllButton != null)
                this.ignoreAllButton.OnMouseClick -= this.IgnoreAllButton_OnMouseClick;

            this.toolBarRenderer?.Dispose();

            if (this.table != null)
                this.table.AfterButtonItem -= this.Table_AfterButtonItem;

            if (this.timeAdditionalColumnSettings != null)
                this.timeAdditionalColumnSettings.TimeFormatChanged -= this.DateTimeFormatChanged;

            if (this.dataTimeAdditionalColumnSettings != null)
                this.dataTimeAdditionalColumnSettings.DateTimeFormatChanged -= this.DateTimeFormatChanged;

            base.Dispose();
        }

        public override ConnectionDependency GetConnectionStateDependency()
        {
            return ConnectionDependency.NoDependency;
        }

        private void IgnoreAllButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            foreach (var item in this.table.GetTableItems<AlertsLogTableItem>())
                item.HideActionButtons();

            this.UpdateButtonState();

            this.table?.UpdateAllItems();
        }

        /// <summary>
        /// Also empties the shared cache, so the cleared alerts do not come back in other panels
        /// opened later.
        /// </summary>
        private void ClearAllButton_OnMouseClick(ToolBarRendererBaseItem _)
        {
            this.table?.ClearAll();
            alertsCache.Clear();

            this.UpdateButtonState();
        }

        /// <summary>
        /// Only this instance plays the sound, so each open panel with a sound alert plays it once.
        /// </summary>
        private void Core_OnAlert(Alert alert)
        {
            this.AddAlert(alert);

            if (alert.PlaySound)
            {
                TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(new ApplicationCommandPlaySound
                {
                    SoundName = Sound.DefaultAlert
                });
            }
        }

        private void Table_AfterButtonItem(TableItem item, int index)
        {
            if (item is not AlertsLogTableItem logItem)
                return;

            switch (index)
            {
                // Index 5 is the confirm button. The action runs on a thread-pool task so slow
                // work does not block the UI, and the buttons are hidden either way, so each alert
                // can be confirmed only once.
                case 5:
                    if (logItem.WaitToConfirm &&
                        logItem.DataObject is Alert alert &&
                        alert.ActionOnConfirm != null)
                    {
                        Task.Run(() => alert.ActionOnConfirm());
                    }

                    logItem.HideActionButtons();
                    break;
                // Index 6 is the ignore button. It only hides the buttons and never runs the
                // action.
                case 6:
                    logItem.HideActionButtons();
                    break;
            }

            this.UpdateButtonState();

            this.table?.UpdateAllItems();
        }

        private void DateTimeFormatChanged()
        {
            foreach (var row in this.table.RowsArray)
            {
                if (row.item is AlertsLogTableItem i)
                {
                    i.TimeFormat = this.timeAdditionalColumnSettings.CurrentTimeFormat;
                    i.DateTimeFormat = this.dataTimeAdditionalColumnSettings.CurrentDateTimeFormat;
                }
            }

            this.table?.UpdateAllItems();
        }

        private void AddAlert(Alert alert)
        {
            try
            {
                // Looks up regular symbols first, then synthetics, both matched by name and
                // connection name. If neither matches, the symbol is null and the item is still
                // added.
#if AREA_SYNTHETICS
                var symbol = Core.Instance.Symbols.FirstOrDefault(s => s.Name == alert.SymbolName && s.Connection?.Name == alert.ConnectionName) ??
                             (TradingPlatform.BusinessLayer.Symbol)Core.Instance.Synthetics.FirstOrDefault(s => s.Name == alert.SymbolName && s.Connection?.Name == alert.ConnectionName);
#else
                // the core's Synthetic is not a Symbol yet (its synthetic-symbol area is out), so only Core.Instance.Symbols is searched
                var symbol = Core.Instance.Symbols.FirstOrDefault(s => s.Name == alert.SymbolName && s.Connection?.Name == alert.ConnectionName);
#endif

                string timeFormat = this.timeAdditionalColumnSettings.CurrentTimeFormat;
                string dateTimeFormat = this.dataTimeAdditionalColumnSettings.CurrentDateTimeFormat;

                var item = new AlertsLogTableItem(alert, symbol, timeFormat, dateTimeFormat);

                this.table?.AddItem(item);
                // Initialize runs after AddItem, so the item is already in the table when it sets
                // itself up.
                item.Initialize();

                this.UpdateButtonState();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, "AlertPanel: OnAlert");
            }
        }

        private void UpdateButtonState()
        {
            // Treated as false when there is no table. Ignore all is enabled only while some row
            // is still waiting for confirmation.
            bool isAnyItemToConfirm = this.table?.GetTableItems<AlertsLogTableItem>().Any(i => i.WaitToConfirm) == true;

            this.ignoreAllButton.Enabled = isAnyItemToConfirm;
            this.ignoreAllContextMenuItem.Enabled = isAnyItemToConfirm;

            this.clearAllButton.Enabled = (this.table?.RealRowsCount > 0);
            this.clearAllContextMenuItem.Enabled = (this.table?.RealRowsCount > 0);
        }

        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;

        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
    }
}
