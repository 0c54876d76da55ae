/*
 * Carries the inputs for the TPO chart quick-settings screen: the target TPO chart, which kind of
 * quick-settings screen to show, and a delegate that takes a string and an ICustomizable.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace ChartPanel.AdditionalScreens.TPOChartQuickSettingsScreen
{
    internal class TPOChartQuickSettingsScreenParameters
    {
        public TPOChart Chart { get; set; }
        public TPOChartQuickSettingsScreenType Type { get; set; }
        public Action<string, ICustomizable> SettingsDelegate { get; set; }
    }
}
