using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace 냣
{
    /// <summary>
    /// An info-window row whose value text comes from <see cref="GetValue"/> (the TPO rows): the info window's
    /// <see cref="InfoWindowCore.InfoWindowItem.GetFormattedValue"/> under the name the TPO rows override; a row with
    /// nothing of its own shows the default text.
    /// </summary>
    internal abstract class InfoWindowValueItem : InfoWindowCore.InfoWindowItem
    {
        protected InfoWindowValueItem(Chart chart) : base(chart)
        {
        }

        protected virtual string GetValue(InfoWindowData data) => base.GetFormattedValue(data);

        protected override string GetFormattedValue(InfoWindowData data) => this.GetValue(data);
    }
}
