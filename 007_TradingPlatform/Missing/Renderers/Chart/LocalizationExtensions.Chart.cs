// Chart centre: the chart tools translate their setting texts with `.Localized()` and `.localizeTool()`;
// the core's string extension is `Localize()` (loc._ of the key), joined here.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class ChartLocalizationExtensions
    {
        public static string Localized(this string key) => TradingPlatform.BusinessLayer.LocalizationExtensions.Localize(key);

        // the chart's settings texts name their localization context
        public static string Localized(this string key, string context) => TradingPlatform.BusinessLayer.loc._(key, null, context);

        public static string localizeTool(this string key) => TradingPlatform.BusinessLayer.LocalizationExtensions.Localize(key);
    }
}
