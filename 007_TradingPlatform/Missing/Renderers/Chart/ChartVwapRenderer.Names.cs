// Chart centre: the setting names the VWAP renderer reads from its base under these names: the visibility
// switch is the one VolumeAnalysisBaseRenderer.Settings reads back, the text category the one it localizes with, the
// general group and base period the settings' own item names; the switch's caption format is a hidden string (marker).
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartVwapRenderer
    {
        private static string DRAWING_SETTINGS_VISIBLE_ELEMENT_NAME => g.qf.낭냼();

        private static string RENDERERS_LOCALIZATION_CATEGORY => g.qf.낙냚();

        private const string PLUGIN_VISIBLE_NAME_SETTINGS = "{{PLUGIN_VISIBLE_NAME_SETTINGS}} {0}";

        private const string DRAWING_SETTINGS_GENERAL_SETTINGS_GROUP_NAME = VwapRendererSettings.SettingNames.DATA_TYPE_SI;

        private const string DRAWING_GENERAL_SETTINGS_BASE_PERIOD_SIP = VwapRendererSettings.SettingNames.BASE_PERIOD_SI;
    }
}
