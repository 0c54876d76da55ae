/*
 * Abstract base for chart tools that adds nothing to DataCacheTool except a protected constructor.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class HorizontalMovingDataCacheTool : DataCacheTool
    {
        protected HorizontalMovingDataCacheTool() {}
    }
}
