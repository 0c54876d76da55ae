namespace TradingPlatform.BusinessLayer.Chart;

public partial interface IChartWindow
{
    /// <summary>True for the chart's main (price) window; sub-windows (indicator panes) return false.</summary>
    bool IsMainWindow => false;
}
