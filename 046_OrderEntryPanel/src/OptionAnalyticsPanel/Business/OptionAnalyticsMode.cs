/*
 * Option analytics modes with fixed values 0–3, combining desk, analyzer and volatility smile.
 */
namespace OptionAnalyticsPanel.Business;

public enum OptionAnalyticsMode
{
    Desk = 0,

    Analyzer = 1,

    DeskAnalyzer = 2,

    DeskAnalyzerVolatilitySmile = 3
}
