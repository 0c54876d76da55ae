/*
 * Colouring methods: classic, or based on historical volatility.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ColoringMethod
    {
        Classic,
        HistoricalVolatility
    }
}
