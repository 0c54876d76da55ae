/*
 * Contract for a power trades plugin that holds its renderer settings, its market depth settings
 * and a formatted value provider.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;

namespace ChartPanel.PowerTrades
{
    interface IPowerTradesPlugin
    {
        IPowerTradesRendererSettingsSet PowerTradesSettings { get; set; }
        IMarketDepthPanelSettingsSet MarketDepthSettings { get; set; }

        /// <summary>
        /// The setter is internal, so only code in the same assembly can assign the provider.
        /// </summary>
        IFormattedValueProvider FormattedValueProvider { get; internal set; }
    }
}
