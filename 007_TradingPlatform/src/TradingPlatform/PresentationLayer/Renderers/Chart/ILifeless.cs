/*
 * An item that reports whether it is still alive.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ILifeless
    {
        bool IsAlive { get; }
    }
}
