/*
 * Whether data is shown as a price, a percent, both, or not at all.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DataDisplayVariants
    {
        None,
        Price,
        Percent,
        PricePercent
    }
}
