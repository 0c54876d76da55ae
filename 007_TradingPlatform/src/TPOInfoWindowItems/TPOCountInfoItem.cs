/*
 * Gives the chart's info window a TPO count for the inspected TPO item and falls back to the base
 * item's value when the data holds no TPO item.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOCountInfoItem : InfoWindowValueItem
    {
        public TPOCountInfoItem(Chart chart) : base(chart)
        {
        }
        /// <summary>
        /// Both names use the same key, so the long and short labels match.
        /// </summary>
        protected override string LongName => loc.key(g.qf.냣넄());
        protected override string ShortName => loc.key(g.qf.냣넄());

        protected override string GetValue(InfoWindowData data)
        {
            // TPO is formatted with a plain ToString(), with no culture argument.
            return data.TPOItem == null ? base.GetValue(data) : data.TPOItem.TPO.ToString();
        }
    }
}
