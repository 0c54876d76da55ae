// Forward curve: the panel's set-up, absent from the repository (the panel file lays out, fills, localizes
// and disposes its pieces, but nothing makes them). Written from the panel's own members: the toolbar (add curve, curve
// type, input data, historical curves, view type, processing text), the roots' tab bar, 007's forward curve chart and its
// events, the splitter in the four-row grid, and the table's rows (index, label, group, then a column per expiration)
// in the four groups the panel formats, with the custom-forward menu and cell editing the panel handles.
namespace ForwardCurvePanel
{
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using global::ForwardCurvePanel.Presentation;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    public sealed partial class ForwardCurvePanel
    {
        public override void Initialize()
        {
            base.Initialize();
            this.ReinitializeGridStructure(HKOEF_SPLITTER_DEFAULT);

            this.ForwardCurveSettings.OnLimitExpDatesAmountChanged += this.ForwardCurveSettings_OnLimitExpDatesAmountChanged;
            this.ForwardCurveSettings.OnHistoricalParametersChanged += this.ForwardCurveSettings_OnHisotricalParametersChanged;
            this.forwardCurveData.OnRootReinitialize += this.ForwardCurveData_OnRootReinitialize;

            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 0);
            this.toolBarRenderer.AddItem(this.addCurveButton = new ToolBarRendererButtonItem { ContentType = ToolBarRendererButtonItemContentType.Text, Height = 20, TextCorrectionY = -2, Padding = 5 });
            this.addCurveButton.OnMouseClick += this.AddCurveButton_OnMouseClick;
            this.curveTypeComboBox = this.AddComboBox(this.GetCurveTypesItems(), (int)this.ForwardCurveSettings.CurveType, this.CurveTypeComboBox_ValueChanged);
            this.inputDataComboBox = this.AddComboBox(this.GetInputDataItems(), (int)this.ForwardCurveSettings.InputData, this.InputDataComboBox_ValueChanged);
            this.toolBarRenderer.AddItem(this.historicalCurvesButton = new ToolBarRendererButtonItem
            {
                ContentType = ToolBarRendererButtonItemContentType.ImageWithText, Mode = ToolBarRendererImageButtonItemMode.Glyph,
                Glyph = DOT_GLYPH_CODE, Height = 20, TextCorrectionY = -2, Padding = 5, Enabled = false
            });
            this.historicalCurvesButton.OnMouseClick += this.HistoricalCurvesButton_OnMouseClick;
            this.panelViewTypeComboBox = this.AddComboBox(this.GetPanelViewItems(), (int)this.PanelViewType, this.PanelViewTypeComboBox_ValueChanged);
            this.toolBarRenderer.AddItem(this.processingTextToolbarItem = new ToolBarRendererLabelItem
            {
                Height = 16, HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, ForeColor = Color.FromArgb(50, 219, 135), Padding = 5
            });

            this.tabsToolBarRenderer = new GroupPanelTabsRenderer(this.Window);
            this.tabsToolBarRenderer.Initialize();
            this.tabsToolBarRenderer.AllowMovingTabs = false;

            this.forwardCurveChart = new ForwardCurveChart(this.Window, new List<ChartBaseSeries>());
            this.forwardCurveChart.OnContextMenuRequested += this.OptionChart_OnContextMenuRequested;
            this.forwardCurveChart.OnPointModified += this.OptionChart_OnPointModified;
            this.forwardCurveChart.OnRemoveRoot += this.OptionChart_OnRemoveRoot;
            this.forwardCurveChart.OnSettingsRoot += this.ForwardCurveChart_OnSettingsRoot;

            this.horizontalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Horizontal);
            this.horizontalSplitter.Layout.Row = 2;
            this.horizontalSplitter.Layout.Margin = new NativeThickness(3, 0, 3, 0);

            this.table.SortIndex = INDEX_COLUMN_INDEX;
            this.table.GroupIndex = GROUP_COLUMN_INDEX;
            this.table.AllowSorting = false;
            this.table.AllowFilter = false;
            this.table.AllowColumnsReordering = false;
            this.table.DefaultExpandGroupRow = true;
            this.table.FormatGroup += this.Table_FormatGroup;
            this.table.ProcessCellValueBeforeEdit += this.Table_ProcessCellValueBeforeEdit;
            this.table.AfterEditItem += this.Table_AfterEditItem;

            // Rows in their groups' order: the index column keeps that order, so the historical group's header is row 16
            // once grouped (three group headers and 13 rows before it).
            int index = 0;
            TableRow AddRow(string group)
            {
                var item = new ForwardCurveTableItem(index++);
                item.BufferValue[GROUP_COLUMN_INDEX] = group;
                return this.table.AddItem(item);
            }

            this.tablePriceRow = AddRow(TABLE_GENERAL_GROUP);
            this.tableExpDateRow = AddRow(TABLE_GENERAL_GROUP);
            this.tableSpotPriceRow = AddRow(TABLE_GENERAL_GROUP);
            this.tableDaysToExpireRow = AddRow(TABLE_GENERAL_GROUP);
            this.tableTRow = AddRow(TABLE_GENERAL_GROUP);
            this.tableFairRow = AddRow(TABLE_GENERAL_GROUP);
            this.tableThetaRow = AddRow(TABLE_GENERAL_GROUP);
            this.tablePremRow = AddRow(TABLE_PREMIUM_GROUP);
            this.tablePremPercentRow = AddRow(TABLE_PREMIUM_GROUP);
            this.tablePremPercentPARow = AddRow(TABLE_PREMIUM_GROUP);
            this.tableBasisRow = AddRow(TABLE_BASIS_GROUP);
            this.tableBasisPercentRow = AddRow(TABLE_BASIS_GROUP);
            this.tableBasisPercentPARow = AddRow(TABLE_BASIS_GROUP);
            this.tableHistory1PriceRow = AddRow(TABLE_HISTORICALDATA_GROUP);
            this.tableHistory2PriceRow = AddRow(TABLE_HISTORICALDATA_GROUP);
            this.tableHistory3PriceRow = AddRow(TABLE_HISTORICALDATA_GROUP);
            this.tableHistoryBasisPercentPA1PriceRow = AddRow(TABLE_HISTORICALDATA_GROUP);
            this.tableHistoryBasisPercentPA2PriceRow = AddRow(TABLE_HISTORICALDATA_GROUP);
            this.tableHistoryBasisPercentPA3PriceRow = AddRow(TABLE_HISTORICALDATA_GROUP);

            this.table.ContextMenuItems.Add(this.addCustomForwardMenuItem = new NativeMenuItem { Text = loc._("Add custom forward"), Action = this.AddCustomForwardMenuItemClick });
            this.table.ContextMenuItems.Add(this.removeCustomForwardMenuItem = new NativeMenuItem { Text = loc._("Remove custom forward"), Action = this.RemoveCustomForwardMenuItemClick });

            this.needFullUpdate = true;
        }

        private ToolbarRendererComboBoxItem AddComboBox(List<ComboItem> items, int value, System.Action valueChanged)
        {
            var comboBox = new ToolbarRendererComboBoxItem { Width = 120, Height = 20, TextCorrectionY = -2, Padding = 5, Items = items };
            comboBox.SelectedItem = items.FirstOrDefault(c => c.Value.Equals(value));
            comboBox.ValueChanged += valueChanged;
            this.toolBarRenderer.AddItem(comboBox);
            return comboBox;
        }
    }
}
