/*
 * Shows the RF value of the inspected TPO item as text, and uses the base item's value when the
 * data has no TPO item.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using 냣;

namespace TPOInfoWindowItems
{
    internal class TPORotationFactorInfoItem : InfoWindowValueItem
    {
        public TPORotationFactorInfoItem(Chart chart) : base(chart)
        {
        }
        /// <summary>
        /// The same key is used for both names, so the short label is no shorter.
        /// </summary>
        protected override string LongName => loc.key(g.qf.냕낗());
        protected override string ShortName => loc.key(g.qf.냕낗());

        protected override string GetValue(InfoWindowData data)
        {
            return data.TPOItem == null ? base.GetValue(data) : data.TPOItem.RF.ToString();
        }
    }
}
