using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace OrderPlacingStrategiesPanel
{
    // The panel's set-up and tear-down, absent from its file and written from what its members use: the toolbar with
    // its three buttons, the strategies table (row 1) over a splitter (row 2) and the logs table (row 3), the context
    // menu items, and the core's strategy events that add and remove rows.
    public partial class OrderPlacingStrategiesPanel
    {
        public override void Initialize()
        {
            base.Initialize();

            this.stopAllToolBarRendererButtonItem = NewButton(this.StopAll);
            this.clearFinishedToolBarRendererButtonItem = NewButton(this.ClearFinished);
            this.showLogsToolBarRendererButtonItem = NewButton(this.ShowLogsToolBarRendererButtonItem_Click);
            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.AddItem(this.stopAllToolBarRendererButtonItem);
            this.toolBarRenderer.AddItem(this.clearFinishedToolBarRendererButtonItem);
            this.toolBarRenderer.AddItem(this.showLogsToolBarRendererButtonItem);

            this.table.Layout.Row = 1;
            this.table.SelectionChanged += this.Table_SelectionChanged;
            this.table.AfterButtonItem += this.Table_AfterButtonItem;
            this.stopSelectedTableMI = new NativeMenuItem { Action = this.StopSelectedTableMI_Click };
            this.removeSelectedTableMI = new NativeMenuItem { Action = this.RemoveSelectedTableMI_Click };
            this.stopAllTableMI = new NativeMenuItem { Action = this.StopAllTableMI_Click };
            this.clearFinishedTableMI = new NativeMenuItem { Action = this.ClearFinishedTableMI_Click };
            foreach (var item in new[] { this.stopSelectedTableMI, this.removeSelectedTableMI, this.stopAllTableMI, this.clearFinishedTableMI })
                this.table.ContextMenuItems.Add(item);

            this.horizontalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Horizontal);
            this.horizontalSplitter.Layout.Row = 2;
            this.logsTable = new Table(this.Window);
            this.logsTable.Initialize(new OrderPlacingStrategyLogsTableItem());
            this.logsTable.Layout.Row = 3;
            this.ReinitializeGridStructure();

            Core.Instance.OrderPlacingStrategies.StrategyCreated += this.OrderPlacingStrategies_StrategyCreated;
            Core.Instance.OrderPlacingStrategies.StrategyRemoved += this.OrderPlacingStrategies_StrategyRemoved;
        }

        public override void Dispose()
        {
            Core.Instance.OrderPlacingStrategies.StrategyCreated -= this.OrderPlacingStrategies_StrategyCreated;
            Core.Instance.OrderPlacingStrategies.StrategyRemoved -= this.OrderPlacingStrategies_StrategyRemoved;
            if (this.prevSelected != null)
                this.prevSelected.NewLog -= this.OrderPlacingStrategy_NewLog;
            base.Dispose();
        }

        private static ToolBarRendererButtonItem NewButton(Action<ToolBarRendererBaseItem> click)
        {
            var button = new ToolBarRendererButtonItem { ContentType = ToolBarRendererButtonItemContentType.Text, Font = Resources.Fonts.UbuntuBold10, Padding = 5, Height = 20 };
            button.OnMouseClick += click;
            return button;
        }
    }
}
