/*
 * Start points for a relative calculation: the start of the screen, data or day, or a custom value
 * or date.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum RelativeCalculationType
    {
        BeginOfTheScreen,
        BeginOfTheData,
        BeginOfTheDay,
        CustomValue,
        CustomDate
    }
}
