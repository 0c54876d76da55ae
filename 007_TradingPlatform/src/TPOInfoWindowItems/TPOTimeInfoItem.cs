/*
 * Shows the time of day at which the inspected TPO item starts. The time is converted from UTC
 * into the chart's time zone and formatted as a long time, and the base value is used without a
 * TPO item.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 난;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPOTimeInfoItem : InfoWindowValueItem, RangesWithHeaderItem
    {
        public TPOTimeInfoItem(Chart chart) : base(chart)
        {
        }
        protected override string LongName => loc.key(g.qf.낒넆());
        protected override string ShortName => loc.key(g.qf.낧());

        /// <summary>
        /// This value is 10 and the date item's is 0, which fixes the order of the two header
        /// items.
        /// </summary>
        public int HeaderSortIndex => 10;

        public bool DrawLabel => false;

        protected override string GetValue(InfoWindowData data)
        {
            // It reads the same LeftTime as the date item, so the two items together give the full
            // local start moment.
            return data.TPOItem == null ? base.GetValue(data) : Core.Instance.TimeUtils.GetFormatedLongTime(Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(data.TPOItem.LeftTime, chart.CurrentTimeZone));
        }
    }
}
