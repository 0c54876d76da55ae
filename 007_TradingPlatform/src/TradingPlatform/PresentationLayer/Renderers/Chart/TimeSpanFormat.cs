/*
 * Formats for showing a time span, from all units down to minute-second, plus a millisecond form
 * and an advanced form.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum TimeSpanFormat
    {
        All, 
        YearDay, 
        DayHour, 
        HourMinute, 
        MinuteSecond, 
        MilisecondSecondMinute,
        AdvancedAllTime
    }
}
