using global::StrategyManagerPanel.Service;
using global::StrategyManagerPanel.TableItems;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace StrategyManagerPanel
{
    // The panel's set-up, absent from its file and written from what its members use: the strategy
    // service and its events, the toolbar with its five buttons (row 0), the strategies table (row 1, column 0) beside a
    // splitter (column 1) and the metrics table (column 2), a splitter (row 2) over the logs table (row 3), and the two
    // tables' context menu items. Its tear-down is the file's own Dispose.
    public sealed partial class StrategyManagerPanel
    {
        public override void Initialize()
        {
            base.Initialize();

            this.strategyService = new StrategyService();
            this.strategyService.OnNewLog += this.StrategyService_OnNewLog;
            this.strategyService.OnScriptUpdated += this.StrategyService_OnScriptUpdated;
            this.strategyService.OnStrategyAdded += this.StrategyService_OnStrategyAdded;
            this.strategyService.OnStrategyRemoved += this.StrategyService_OnStrategyRemoved;
            this.strategyService.OnStrategyStateChanged += this.StrategyService_OnStrategyStateChanged;
            this.strategyService.OnBeforeNewStrategyAdded += this.StrategyService_OnBeforeNewStrategyAdded;
            this.strategyService.OnSelectedStrategyChanged += this.StrategyService_OnSelectedStrategyChanged;
            this.strategyService.OnStrategySettingsChanged += this.StrategyService_OnStrategySettingsChanged;

            this.addStrategyToolbarItem = NewButton(this.AddStrategyToolbarItem_OnMouseClick);
            this.startAllToolbarItem = NewButton(this.StartAllToolbarItem_OnMouseClick);
            this.stopAllToolbarItem = NewButton(this.StopAllToolbarItem_OnMouseClick);
            this.updateAllToolbarItem = NewButton(this.UpdateAllToolbarItem_OnMouseClick);
            this.modeSelectorToolbarItem = NewButton(this.ModeSelectorToolbarItem_OnMouseClick);
            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            foreach (var item in new[] { this.addStrategyToolbarItem, this.startAllToolbarItem, this.stopAllToolbarItem, this.updateAllToolbarItem, this.modeSelectorToolbarItem })
                this.toolBarRenderer.AddItem(item);

            this.table.Layout.Row = 1;
            // the panel's own menu handler shows the menu once its items are set
            this.table.ContextMenuReady -= this.ShowContextMenu;
            this.table.ContextMenuReady += this.Table_ContextMenuReady;
            this.table.AfterButtonItem += this.Table_AfterButtonItem;
            this.table.SelectionChanged += this.Table_SelectionChanged;
            this.table.AfterEditItem += this.Table_AfterEditItem;
            this.table.CellClicked += this.ChangeFocusedTable;
            this.addStrategyMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_AddStrategy };
            this.removeSelectedStrategyMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_RemoveSelectedStrategies };
            this.runSelectedStrategyMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_RunSelectedStrategies };
            this.stopSelectedStrategyMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_StopSelectedStrategies };
            this.strategySeparatorMenuItem = new NativeMenuSeparator();
            this.strategySettingsMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_StrategySettings };
            this.copyStrategySettingsMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_CopyStrategySettings };
            this.pasteStrategySettigsMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_PasteStrategySettings };
            this.setAsDefaultStrategySettingsMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_SetStrategySettingsAsDefault };
            this.templatesMenuItem = new NativeMenuItem { Items = new List<NativeMenuItem>() };
            this.openBacktestOptimizePanellMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_OpenBacktestOptimizePanel };
            this.startAllMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_StartAll };
            this.stopAllMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_StopAll };
            this.updateAllMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_UpdateAll };
            foreach (var item in new[] { this.addStrategyMenuItem, this.removeSelectedStrategyMenuItem, this.runSelectedStrategyMenuItem, this.stopSelectedStrategyMenuItem,
                         this.strategySeparatorMenuItem, this.strategySettingsMenuItem, this.copyStrategySettingsMenuItem, this.pasteStrategySettigsMenuItem,
                         this.setAsDefaultStrategySettingsMenuItem, this.templatesMenuItem, this.openBacktestOptimizePanellMenuItem, new NativeMenuSeparator(),
                         this.startAllMenuItem, this.stopAllMenuItem, this.updateAllMenuItem })
                this.table.ContextMenuItems.Add(item);

            this.verticalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Vertical);
            this.verticalSplitter.Layout.Row = 1;
            this.verticalSplitter.Layout.Column = 1;
            this.metricsTable = new Table(this.Window);
            this.metricsTable.Initialize(new MetricsTableItem());
            this.metricsTable.Layout.Row = 1;
            this.metricsTable.Layout.Column = 2;

            this.horizontalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Horizontal);
            this.horizontalSplitter.Layout.Row = 2;
            this.horizontalSplitter.Layout.ColumnSpan = 3;
            this.logTable = new Table(this.Window);
            this.logTable.Initialize(new LogTableItem());
            this.logTable.Layout.Row = 3;
            this.logTable.ContextMenuReady += this.LogTable_ContextMenuReady;
            this.logTable.OnSettingsContextMenuClick += this.LogTable_OnSettingsContextMenuClick;
            this.logTable.CellClicked += this.ChangeFocusedTable;
            this.clearAllLogsMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_ClearAllLogs };
            this.copyLogMenuItem = new NativeMenuItem { Action = this.ContextMenuItem_CopyLog };
            this.logTable.ContextMenuItems.Add(this.copyLogMenuItem);
            this.logTable.ContextMenuItems.Add(this.clearAllLogsMenuItem);

            this.isMetricsTableVisible = true;
            this.isLogsTableVisible = true;
            this.focusedTable = this.table;
            this.ReinitializeGridStructure();
        }

        private static ToolBarRendererButtonItem NewButton(Action<ToolBarRendererBaseItem> click)
        {
            var button = new ToolBarRendererButtonItem { ContentType = ToolBarRendererButtonItemContentType.Text, Font = Resources.Fonts.UbuntuBold10, Padding = 5, Height = 20 };
            button.OnMouseClick += click;
            return button;
        }
    }
}
