/*
 * Chart kinds an info window can be shown for. None is -1 and the others are numbered explicitly
 * from 0.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow
{
    public enum InfoWindowShowingType
    {
        None = -1,
        IntradayAbsoluteChart = 0,
        TicksAbsoluteChart = 1,
        OptionAnalyzer = 2,
        LastChart = 3
    }
}
