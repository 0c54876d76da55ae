/*
 * Carries what power-trades table rows share: the symbol and formatter for volume text and the
 * time zone their start and end times are shown in; setters are assembly-internal.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;

namespace ChartPanel.PowerTrades
{
    /// <summary>
    /// Common class to <see cref="PowerTradesArea"/> and <see cref="PowerTradesTableItem"/> data
    /// </summary>
    internal class CommonPTSetting
    {
        public Symbol Symbol { get; internal set; }

        public IFormattedValueProvider FormattedValueProvider { get; internal set; }

        public TradingPlatform.BusinessLayer.TimeZone TimeZone { get; internal set; }
    }
}
