/*
 * Periods at which date separators are drawn, by time unit or by session, or not at all.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DateSeparatorType
    {
        None,
        Day,
        Week,
        Month,
        Year,
        Hour,
        Minute,
        Session
    }
}
