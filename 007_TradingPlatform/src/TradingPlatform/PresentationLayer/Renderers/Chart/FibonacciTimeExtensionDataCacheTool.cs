/*
 * Time extension variant of the time expansion tool that reserves three point slots and allows up
 * to three anchor points. It inherits its levels, settings and right-pinned labels, and
 * MinPointsCount stays at two.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class FibonacciTimeExtensionDataCacheTool : FibonacciTimeExpansionDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.FibonacciTimeExtension; } }

        public FibonacciTimeExtensionDataCacheTool() : base()
        {
            BilletPosition = DrawingBilletPosition.FixedRight;
            InitPoints(3);
        }

        public override int MaxPointsCount { get { return 3; } }        
    }
}
