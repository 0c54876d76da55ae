using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>How an indicator colours one bar of the chart's main series (empty colours: the series' own).</summary>
public class IndicatorBarAppearance
{
    public Color BarColor { get; set; } = Color.Empty;
    public Color BorderColor { get; set; } = Color.Empty;
    public Color WickColor { get; set; } = Color.Empty;
}
