/*
 * Holds the fixed string names that identify the option analytics positions panel and its popup,
 * strategy and select-mode popup screens.
 */
namespace OptionAnalyticsPanel.Business
{
    internal class OptionAnalyticsConsts
    {
        public const string OPTION_ANALYTICS_POSITIONS_PANEL_NAME = "OptionAnalyticsPositionsPanel";
        public const string OPTION_ANALYTICS_POPUP_SCREEN_NAME = "OptionAnalyticsPopupScreen";
        public const string OPTION_ANALYTICS_STRATEGY_SCREEN_NAME = "OptionAnalyticsStrategyScreen";
        public const string OPTION_ANALYTICS_SELECT_MODE_POPUP_SCREEN_NAME = "OptionAnalyticsSelectModePopupScreen";
    }
}
