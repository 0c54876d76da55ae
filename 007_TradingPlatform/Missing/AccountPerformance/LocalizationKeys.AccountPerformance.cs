// Account performance: stand-in for the hidden string holder LocalizationKeys the account performance
// chart reads (its texts are absent): each member returns a marker made from its own name; no text is guessed. It sits
// in the chart's namespace, so the chart's file finds it before the chart centre's global holder of the same name.
namespace TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart
{
    internal static class LocalizationKeys
    {
        public const string KEY_CHART_DETAILED_SPECIFICATION = "{LocalizationKeys.KEY_CHART_DETAILED_SPECIFICATION}";
        public const string KEY_CHART_LABEL_DATE = "{LocalizationKeys.KEY_CHART_LABEL_DATE}";
        public const string KEY_CHART_LABEL_DRAWDOWN = "{LocalizationKeys.KEY_CHART_LABEL_DRAWDOWN}";
        public const string KEY_CHART_LABEL_SERIES = "{LocalizationKeys.KEY_CHART_LABEL_SERIES}";
        public const string KEY_CHART_PERCENT_SYMBOL = "{LocalizationKeys.KEY_CHART_PERCENT_SYMBOL}";
        public const string TXT_COLON = "{LocalizationKeys.TXT_COLON}";
        public const string TXT_DECIMAL_FORMAT_0_0 = "{LocalizationKeys.TXT_DECIMAL_FORMAT_0_0}";
        public const string TXT_NEWLINE_PNL = "{LocalizationKeys.TXT_NEWLINE_PNL}";
        public const string TXT_NO_DATE = "{LocalizationKeys.TXT_NO_DATE}";
        public const string TXT_NO_VALUE = "{LocalizationKeys.TXT_NO_VALUE}";
        public const string TXT_PNL_FORMAT = "{LocalizationKeys.TXT_PNL_FORMAT}";
    }
}
