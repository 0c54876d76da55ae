using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Font is IDisposable; these getters hand out fonts owned by the provider.
    /// </summary>
    public interface IChartTradingToolsFontsProvider
    {
        Font TextFont { get; }

        Font GlyphFont { get; }

        Font HoverGlyphFont { get; }
    }
}
