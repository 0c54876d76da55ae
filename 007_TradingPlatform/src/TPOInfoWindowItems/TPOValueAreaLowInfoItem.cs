/*
 * Shows the lower price of the inspected TPO item's value area, formatted by the chart's
 * instrument, and defers to the base value without a TPO item.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOValueAreaLowInfoItem : InfoWindowValueItem
    {
        public TPOValueAreaLowInfoItem(Chart chart) : base(chart)
        {
        }
        /// <summary>
        /// The long and short names share one key, so both labels are identical.
        /// </summary>
        protected override string LongName => loc.key(g.qf.냕냞());
        protected override string ShortName => loc.key(g.qf.냕냞());

        protected override string GetValue(InfoWindowData data)
        {
            return data.TPOItem == null ? base.GetValue(data) : chart.Instrument.FormatPrice(data.TPOItem.VolumeAreaDownPrice, chart.Model);
        }
    }
}
