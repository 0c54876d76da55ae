/*
 * Shows the start date of the inspected TPO item. The date is converted from UTC into the chart's
 * current time zone and then formatted, and the base value is used when there is no TPO item.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
using 난;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPODateInfoItem : InfoWindowValueItem, RangesWithHeaderItem
    {
        public TPODateInfoItem(Chart chart) : base(chart)
        {
        }
        protected override string LongName => loc.key(g.qf.냕냤());
        protected override string ShortName => loc.key(g.qf.냭낢());

        /// <summary>
        /// This value is 0 and the time item's is 10, which sets their order among header items.
        /// </summary>
        public int HeaderSortIndex => 0;

        public bool DrawLabel => false;

        protected override string GetValue(InfoWindowData data)
        {
            // LeftTime is treated as UTC. Converting it before formatting means a profile that
            // starts near a UTC day boundary can show a different calendar date in the chart's
            // zone.
            return data.TPOItem == null ? base.GetValue(data) : Core.Instance.TimeUtils.GetFormatedDate(Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(data.TPOItem.LeftTime, chart.CurrentTimeZone));
        }
    }
}
