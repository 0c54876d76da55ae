/*
 * Kind of symbol in a strategy: put, call or underlier.
 */
namespace OptionAnalyticsPanel.AdditionalScreens.Strategies;

internal enum OptionSymbolType
{
    Put,
    Call,
    Underlier
}
