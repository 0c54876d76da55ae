/*
 * Preset date ranges such as today or last month, with Custom for any other range.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DateTimePeriodType
    {
        Today,
        Yesterday,
        CurrentWeek,
        LastWeek,
        CurrentMonth,
        LastMonth,
        Custom
    }
}
