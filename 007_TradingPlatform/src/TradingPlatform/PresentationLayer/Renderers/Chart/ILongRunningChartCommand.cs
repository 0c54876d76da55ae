/*
 * A chart command with a key that can be cancelled with a reason while it runs; the cancel call
 * returns a bool.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ILongRunningChartCommand : IChartCommand
    {
        object Key { get; }

        bool CancelExecuting(CancelReason reason);
    }
}
