// Chart centre: the hidden holder of the price levels' label text the price level item reads
// (Custom.IsShownChartLabel); the text is absent, so it is a marker made from its name.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static class Custom
    {
        public const string IsShownChartLabel = "{Custom.IsShownChartLabel}";
    }
}
