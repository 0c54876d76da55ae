// Chart centre: the VWAP deviation band's setting names (prefixes joined with the band's id) and its
// localization context: a hidden holder whose texts are absent, so each returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    partial class STD
    {
        private string LocalizationContext => "{STD.LocalizationContext}";
        private string PrefixAlertPath => "{STD.PrefixAlertPath}";
        private string PrefixAreaColor => "{STD.PrefixAreaColor}";
        private string PrefixCoefficient => "{STD.PrefixCoefficient}";
        private string PrefixEnabled => "{STD.PrefixEnabled}";
        private string PrefixForwardExtensions => "{STD.PrefixForwardExtensions}";
        private string PrefixForwardExtensionsAreaColor => "{STD.PrefixForwardExtensionsAreaColor}";
        private string PrefixForwardExtensionsLineStyle => "{STD.PrefixForwardExtensionsLineStyle}";
        private string PrefixForwardExtensionsType => "{STD.PrefixForwardExtensionsType}";
        private string PrefixLabelColor => "{STD.PrefixLabelColor}";
        private string PrefixLabelContent => "{STD.PrefixLabelContent}";
        private string PrefixLabelFont => "{STD.PrefixLabelFont}";
        private string PrefixLineStyle => "{STD.PrefixLineStyle}";
        private string PrefixShowLabel => "{STD.PrefixShowLabel}";
        private string PrefixShowPriceMarker => "{STD.PrefixShowPriceMarker}";
        private string PrefixValueType => "{STD.PrefixValueType}";
    }
}
