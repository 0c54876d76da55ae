/*
 * The Fibonacci retracement view reused unchanged for the price-expansion drawing type; only the
 * title differs, taken from that type's description.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;


namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class FibonacciPriceExpansionToolView : FibonacciRetracementToolView
{
    public override string Title => DrawingType.FibonacciPriceExpansion.GetDescription();

    public FibonacciPriceExpansionToolView(DataCacheTool dataCacheTool)
        : base(dataCacheTool)
    {
    }
}
