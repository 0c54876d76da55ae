namespace TradingPlatform.BusinessLayer
{
    public partial class HistoricalData
    {
        /// <summary>Raised each time an item's volume analysis is calculated (the chart's histogram and
        /// cluster renderers redraw).</summary>
        public event System.Action HistoryItemVolumeAnalysisUpdated;
    }
}
