/*
 * Whether loading history has finished or is partial.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum LoadingHistoryMode
    {
        Finish,
        Partial
    }
}
