/*
 * An item that can switch candle snapping on or off.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ISnapToCandle
    {
        void ApplyNewSnapMode(bool useSnap);
    }
}
