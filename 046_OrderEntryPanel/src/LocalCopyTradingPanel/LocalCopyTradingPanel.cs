/*
 * Runs the copy trading panel. The base table lists bots and a second table shows logs, and both
 * are driven by one view model through one view. Panel settings are the base table settings plus
 * the view model's, while the static GeneralSettings holds the manager's settings plus a hidden
 * agreement flag. Key presses go to whichever table was clicked last. Dispose unhooks the click
 * handlers before releasing the view model, view and base.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Newtonsoft.Json;
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.External;
using LocalCopyTradingPanel.External.Telemetry;
using LocalCopyTradingPanel.Misc;
using LocalCopyTradingPanel.Services;
using LocalCopyTradingPanel.ViewModels;
using LocalCopyTradingPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.EqualityComparers;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.DashboardFramework;
using TradingPlatform.PresentationLayer.Plugins.Dialogs;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.SettingsControls;
using TradingPlatform.PresentationLayer.Plugins.Signals;
using TradingPlatform.PresentationLayer.Plugins.Toolbars;
using TradingPlatform.PresentationLayer.Plugins.Toolbars.Enums;
using TradingPlatform.PresentationLayer.Renderers.Framework;
using TradingPlatform.PresentationLayer.Renderers.Table;
using Environment = System.Environment;


namespace LocalCopyTradingPanel
{
    public class LocalCopyTradingPanel : TablePlugin
    {
        private LocalCopyTradingViewModel viewModel;
        private LocalCopyTradingView view;

        private Table focusedTable;

        public static PluginInfo GetInfo()
        {
            // Registered in the Trading group with PreventReload browser usage and manual creation
            // allowed.
            return new PluginInfo
            {
                Name = nameof(LocalCopyTradingPanel),
                Group = PluginGroup.Trading,
                Title = loc.key("Copy trading (Beta)"),
                ShortName = "CTr",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.PreventReload,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterScreen,
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    {"ALLOW_MANUAL_CREATION", true}
                }
            };
        }

        /// <summary>
        /// Three layout units wide and two high.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 3, this.UnitSize.Height * 2);

        /// <summary>
        /// Returns a new table item on every read.
        /// </summary>
        protected override TableItem AssociatedTableItem => new LocalCopyTradingTableItem();

        public override IList<SettingItem> Settings
        {
            get
            {
                // Base table settings come first, then the view model's settings are appended to
                // the same list. Both accessors need Initialize to have created viewModel.
                var settings = base.Settings;
                settings.AddRange(this.viewModel.Settings);
                return settings;
            }
            set
            {
                base.Settings = value;
                this.viewModel.Settings = value;
            }
        }

        public static IList<SettingItem> GeneralSettings
        {
            get
            {
                // Adds the agreement flag to the list obtained from the manager, marked Hidden so
                // it is not shown among the visible settings.
                var settings = LocalCopyTradingManager.Instance.Settings;
                settings.Add(new SettingItemBoolean("isAgreementsApplied", LocalCopyTradingViewModel.IsAgreementsApplied)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                return settings;
            }
            set
            {
                // When value has no such flag, IsAgreementsApplied keeps its current value. The
                // full list, flag included, then goes to the manager.
                if (value.TryGetValue("isAgreementsApplied", out bool isAgreementsApplied))
                    LocalCopyTradingViewModel.IsAgreementsApplied = isAgreementsApplied;

                LocalCopyTradingManager.Instance.Settings = value;
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // Nothing made the panel's view model and view (Dispose and the settings use them): the base table shows the
            // bots, a second table the selected bot's log; keys go to the table last clicked.
            this.viewModel = new LocalCopyTradingViewModel();
            this.view = new LocalCopyTradingView(this.Window, this.table, new Table(this.Window)) { BindingContext = this.viewModel };
            // Both tables report clicks to ChangeFocusedTable, and OnKeyDown uses the result to
            // route keys.
            this.table.CellClicked += ChangeFocusedTable;
            this.view.LogsTable.CellClicked += ChangeFocusedTable;
        }

        public override void Localize()
        {
            base.Localize();
            this.view.Localize();
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            this.view.OnThemeChanged();
        }

        public override void Dispose()
        {
            // The click handlers are removed before the view model and view are disposed, so a
            // late click cannot reset focusedTable.
            this.table.CellClicked -= ChangeFocusedTable;
            view.LogsTable.CellClicked -= ChangeFocusedTable;

            viewModel.Dispose();
            this.view.Dispose();
            base.Dispose();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            // Passes the non-client margin on so the view can lay out its own content.
            this.view.OnLayoutUpdated(this.NonClientMargin);
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Hides the create-panel item, lets the view update its own items, then the base shows
            // the menu.
            if (this.CreatePanelItem != null)
                this.CreatePanelItem.Visible = false;

            this.view.UpdateContextMenuItems();

            base.ShowContextMenu(contextMenu);
        }

        private void ChangeFocusedTable(Table table, int columnIndex, int rowIndex)
        {
            focusedTable = table;
        }

        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            // After a click on the bots table, keys take the base table path. After a click on the
            // logs table, they go to that table's ProcessKeyDown. Before any click, focusedTable
            // is null and key presses are dropped.
            if (focusedTable == table)
            {
                base.OnKeyDown(ev);
                return;
            }
            focusedTable?.ProcessKeyDown(ev);
        }

        /// <summary>
        /// Compares lists of bots, with each item compared by UniqueIdEqualityComparer, so bots are
        /// matched by unique id.
        /// </summary>
        internal static readonly ListEqualityComparer<LocalCopyTradingBot> ItemsEqualityComparer = new ListEqualityComparer<LocalCopyTradingBot>(new UniqueIdEqualityComparer());
    }
}
