namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

public partial class TPOChartStatisticRenderer
{
    /// <summary>Whether the column is shown (the chart's column menu).</summary>
    internal bool Visibility(TPOChartStatisticRendererItemType itemType) => ColumnsSettings[itemType].Visible;

    /// <summary>Shows or hides the column.</summary>
    internal void Visibility(TPOChartStatisticRendererItemType itemType, bool visible) => ColumnsSettings[itemType].Visible = visible;
}
