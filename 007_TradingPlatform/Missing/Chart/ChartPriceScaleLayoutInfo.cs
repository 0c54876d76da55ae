namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// The widths (pixels) the chart gives its right and left price scales, laid out once per paint for all windows,
/// and whether overlays (left scales) or a second indicator precision are shown.
/// </summary>
public class ChartPriceScaleLayoutInfo
{
    public int PreferredWidthScales { get; set; }
    public int PreferredWidthScalesLeft { get; set; }
    public bool HasOverlays { get; set; }
    public bool HasDoubledIndicator { get; set; }
}
