/*
 * Shows the POC level of the inspected TPO item as an instrument-formatted price, and returns the
 * base value when no TPO item is present.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOPocInfoItem : InfoWindowValueItem
    {
        public TPOPocInfoItem(Chart chart) : base(chart)
        {
        }
        /// <summary>
        /// The long and short names share one key, so both labels read the same.
        /// </summary>
        protected override string LongName => loc.key(g.qf.낷낮());
        protected override string ShortName => loc.key(g.qf.낷낮());

        protected override string GetValue(InfoWindowData data)
        {
            return data.TPOItem == null ? base.GetValue(data) : chart.Instrument.FormatPrice(data.TPOItem.POCLevel, chart.Model);
        }
    }
}
