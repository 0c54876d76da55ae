// Chart centre: stand-in for the hidden string holder DrawingPanelChart (the legend font's family name the Ixvevio extension view labels with); its texts are absent,
// so each member returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class DrawingPanelChart
    {
        public const string LegendFontName = "{DrawingPanelChart.LegendFontName}";
    }
}
