/*
 * Names the three pages of the TPO chart quick settings screen: aggregation, style and volume
 * analysis.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.PluginSystem;

namespace ChartPanel.AdditionalScreens.TPOChartQuickSettingsScreen
{
    public enum TPOChartQuickSettingsScreenType
    {
        Aggregation,
        Style,
        VolumeAnalysis
    }
}
