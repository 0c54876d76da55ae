/*
 * Shows the midpoint level of the inspected TPO item as a price formatted by the chart's
 * instrument, and defers to the base value when no TPO item is present.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOMidPointInfoItem : InfoWindowValueItem
    {
        public TPOMidPointInfoItem(Chart chart) : base(chart)
        {
        }
        protected override string LongName => TradingPlatform.BusinessLayer.loc.key(g.qf.낰냫());
        protected override string ShortName => TradingPlatform.BusinessLayer.loc.key(g.qf.냕낙());

        protected override string GetValue(InfoWindowData data)
        {
            // FormatPrice gets the chart model, so the rounding and format follow the instrument
            // and chart settings rather than a raw double.
            return data.TPOItem == null ? base.GetValue(data) : chart.Instrument.FormatPrice(data.TPOItem.MidPointLevel, chart.Model);
        }
    }
}
