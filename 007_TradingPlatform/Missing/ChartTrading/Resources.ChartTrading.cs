// Chart trading overlay: the localization group the SL/TP tool names its texts under
// (Resources.BUCK), absent from the repository's Resources: a hidden name, so a marker.
namespace TradingPlatform.PresentationLayer.Plugins
{
    public static partial class Resources
    {
        public static string BUCK => "{Resources.BUCK}";
    }
}
