using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// What a chart hands each renderer for one paint: the symbol and account shown, the main price renderer, the font,
/// the cursor and its value in the hovered window, the chart itself, the price/time pointers the renderers add for the
/// scales to draw, the price-scale layout, the value formatter, and free tags (e.g. the current drawing pass).
/// </summary>
public class ChartRendererDrawingAdvancedParams
{
    public Symbol Symbol { get; set; }
    public Account Account { get; set; }
    public ChartMainPriceRenderer MainPriceRenderer { get; set; }
    public Font Font { get; set; }
    public Point CursorPosition { get; set; }
    public double HoverWindowXValue { get; set; }
    public double HoverWindowYValue { get; set; }

    /// <summary>The price chart being painted (null for the other chart kinds: series and diagram charts).</summary>
    public Chart EvnorixChart { get; set; }

    /// <summary>The pointers (price or time markers) that renderers add while painting; the scales draw them last.</summary>
    public List<DrawPointer> DrawPointers { get; set; } = new();

    public ChartPriceScaleLayoutInfo LayoutInfo { get; set; }

    public IFormattedValueProvider formattedValueProvider;

    public Dictionary<ChartRendererDrawingAdvancedParamsEnum, object> Tag { get; } = new();
}
