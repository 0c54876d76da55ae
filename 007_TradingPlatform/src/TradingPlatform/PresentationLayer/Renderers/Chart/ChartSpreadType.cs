/*
 * Styles for showing the spread on a chart, with None to hide it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartSpreadType
    { 
        Area,
        Lines,
        LinesWithPrices,
        Price,
        None
    }
}
