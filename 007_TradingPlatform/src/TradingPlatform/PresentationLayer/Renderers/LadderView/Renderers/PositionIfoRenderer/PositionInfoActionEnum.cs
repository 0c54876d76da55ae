/*
 * Actions named for the position figure each changes to; values run from 0 in declaration order.
 */
namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    public enum PositionInfoActionEnum
    {
        ChangeToPLByCurrency,
        ChangeToAverageOpenPrice,
        ChangeToBreakEven,
        ChangeToPLByTicks,
        ChangeToNetQTY,
        ChangeLongShortQty
    }
}
