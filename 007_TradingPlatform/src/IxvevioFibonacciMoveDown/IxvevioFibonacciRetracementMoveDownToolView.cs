/*
 * Reuses the move-up retracement view as it is and overrides only the title, so the move-down
 * drawing type gets the same extension zones, lines and context menu.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace IxvevioFibonacciMoveDown
{
    internal class IxvevioFibonacciRetracementMoveDownToolView : IxvevioFibonacciMoveUp.IxvevioFibonacciRetracementMoveUpToolView
    {
        public override string Title => DrawingType.IxvevioFibonacciRetracementMoveDown.GetDescription();

        public IxvevioFibonacciRetracementMoveDownToolView(DataCacheTool cacheTool)
          : base(cacheTool)
        {
        }
    }
}
