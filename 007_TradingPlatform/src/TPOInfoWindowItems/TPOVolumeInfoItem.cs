/*
 * Reports the total volume of the inspected TPO item as a formatted quantity, computed from the
 * chart's historical data and session container.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOVolumeInfoItem : InfoWindowValueItem
    {
        public TPOVolumeInfoItem(Chart chart) : base(chart)
        {
        }
        protected override string LongName => loc.key(g.qf.낒냺());
        protected override string ShortName => loc.key(g.qf.냭낡());

        protected override string GetValue(InfoWindowData data)
        {
            // This result is computed again on each call. The ?. operator yields null when there
            // is no TPO item.
            var volume = data.TPOItem?.GetTPOChartItemVolumeInfo(Series.CashItem.historicalData, chart.CurrentSessionContainer);
            if (volume == null)
                return base.GetValue(data);

            // The quantity is shown in lots when the application requires that for this symbol
            // type.
            return chart.FormattedValueProvider
                .FormatQuantity(volume.TotalVolume, chart.Instrument, Application.Instance.NeedDisplayQuantityInLots(chart.Instrument.SymbolType));
        }
    }
}
