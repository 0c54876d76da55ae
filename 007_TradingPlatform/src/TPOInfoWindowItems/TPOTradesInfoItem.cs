/*
 * Shows the total trade count of the inspected TPO item, taken from volume info computed against
 * the chart's historical data and session container.
 */
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOTradesInfoItem : InfoWindowValueItem
    {
        public TPOTradesInfoItem(Chart chart) : base(chart)
        {
        }
        protected override string LongName => loc.key(g.qf.넌낙());
        protected override string ShortName => loc.key(g.qf.냕냕());

        protected override string GetValue(InfoWindowData data)
        {
            // A null TPO item or a null volume-info result both lead to the base value.
            var delta = data.TPOItem?.GetTPOChartItemVolumeInfo(Series.CashItem.historicalData, chart.CurrentSessionContainer);
            // The invariant culture keeps the count free of culture-specific digit grouping.
            return delta == null ? base.GetValue(data) : delta.TotalTrades.ToString(CultureInfo.InvariantCulture);
        }
    }
}
