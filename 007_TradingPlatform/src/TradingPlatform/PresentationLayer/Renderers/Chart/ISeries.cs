/*
 * A series with a count and a length, whose values are read by index and level.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ISeries
    {
        int Count { get; }
        int Length { get; }

        double GetValue(int index, int level);
    }
}
