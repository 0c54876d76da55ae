// DOM surface: the power trades table panel's set-up, absent from the repository (the panel file uses and
// disposes the pieces it makes, but nothing makes them). Written from the panel's own members: the power trades table
// (the base's), the market depth table on its book provider, the splitter between them in the three-row grid, the cell
// settings the rows share, and the chart's events the panel takes (which its Dispose unsubscribes).
namespace ChartPanel.PowerTrades
{
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    public partial class PowerTradesTablePanel
    {
        public override void Initialize()
        {
            base.Initialize();

            this.commonCellSettings = new CommonMDSetting { Symbol = this.symbol, FormattedValueProvider = this.formattedValueProvider };
            this.commonPTSettings = new CommonPTSetting { Symbol = this.symbol, FormattedValueProvider = this.formattedValueProvider, TimeZone = this.timeZone };
            this.table.SelectionChanged += this.Table_SelectionChanged;

            this.marketDeptDataProvider = new MarketDepthDataProvider();
            this.marketDeptDataProvider.Initialize();
            this.marketDeptDataProvider.CurrentSymbol = this.symbol;
            this.marketDeptDataProvider.OnLevel2CountChanged += this.MarketDeptDataProvider_OnLevel2CountChanged;
            this.marketDeptDataProvider.OnCalculate += this.MarketDeptDataProvider_OnCalculate;

            this.marketDepthTable = new Table(this.Window);
            this.marketDepthTable.Initialize(new MarketDepthTableItem());
            this.marketDepthTable.OnSettingsContextMenuClick += this.MarketDepthTable_OnSettingsContextMenuClick;

            this.horizontalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Horizontal);
            this.ReinitializeGridStructure();

            base.SubscribeEvent("VolumeAreaAdded", this.OnVolumeAreaAdded);
            base.SubscribeEvent("VolumeAreaSelected", this.OnVolumeAreaSelected);
            base.SubscribeEvent(nameof(this.OnClear), this.OnClear);
            base.SubscribeEvent(nameof(this.OnVisibilityChanged), this.OnVisibilityChanged);

            this.UpdatePanelState();
        }
    }
}
