/*
 * Reports the total delta of the inspected TPO item, computed from the chart series' historical
 * data and the chart's session container and formatted as a quantity.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPODeltaInfoItem : InfoWindowValueItem
    {
        public TPODeltaInfoItem(Chart chart) : base(chart)
        {
        }
        protected override string LongName => loc.key(g.qf.냎낾());
        protected override string ShortName => loc.key(g.qf.냕냡());

        protected override string GetValue(InfoWindowData data)
        {
            // The volume info is worked out again on every request. A null TPO item turns the
            // whole expression into null through the ?. operator.
            TPOChartItemVolumeInfo delta = data.TPOItem?.GetTPOChartItemVolumeInfo(Series.CashItem.historicalData, chart.CurrentSessionContainer);
            // If either step yields null, the base value is used. Otherwise the delta is shown in
            // lots when the application says this symbol type needs that.
            return delta == null ? base.GetValue(data) : chart.FormattedValueProvider.FormatQuantity(delta.TotalDelta, chart.Instrument, Application.Instance.NeedDisplayQuantityInLots(chart.Instrument.SymbolType));
        }
    }
}
