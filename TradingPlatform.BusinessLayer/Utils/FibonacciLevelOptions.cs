using System.Drawing;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// One level of a Fibonacci tool (e.g. 0.618): whether it is drawn, and, where UseCustom is set, its own line and
/// caption font instead of the tool's.
/// </summary>
public partial class FibonacciLevelOptions
{
    public double Level { get; set; }
    public bool IsEnabled { get; set; } = true;
    public bool UseCustom { get; set; }
    public ColorStyleWidth Line { get; set; } = new ColorStyleWidth(Color.Gray, LineStyle.Solid, 1);
    public Font CaptionFont { get; set; }
    public Color CaptionFontColor { get; set; }

    /// <summary>Whether the level's line is extended to the left and right of the tool.</summary>
    public bool WithLeftRightRays { get; set; }

    public FibonacciLevelOptions()
    { }

    public FibonacciLevelOptions(double level) => this.Level = level;

    public virtual FibonacciLevelOptions Clone() => new(this.Level)
    {
        IsEnabled = this.IsEnabled,
        UseCustom = this.UseCustom,
        Line = (ColorStyleWidth)this.Line?.Clone(),
        CaptionFont = (Font)this.CaptionFont?.Clone(),
        CaptionFontColor = this.CaptionFontColor,
        WithLeftRightRays = this.WithLeftRightRays,
    };
}
