using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>How a line is drawn: colour, width and style, whether it is on, and which parts its editor shows.</summary>
public class LineOptions : ICloneable
{
    /// <summary>The colour text the editor shows for a line without fill.</summary>
    public const string COLOR_NO_FILL = "transparent";

    public Color Color { get; set; } = Color.Black;
    public int Width { get; set; } = 1;
    public LineStyle LineStyle { get; set; } = LineStyle.Solid;
    public bool Enabled { get; set; } = true;
    public bool WithCheckBox { get; set; } = true;
    public bool WithColor { get; set; } = true;
    public bool WithNumeric { get; set; } = true;
    public int MaximumWidth { get; set; } = 20;

    public object Clone() => this.MemberwiseClone();

    public override bool Equals(object obj) => obj is LineOptions o && o.Color == this.Color && o.Width == this.Width
        && o.LineStyle == this.LineStyle && o.Enabled == this.Enabled;
    public override int GetHashCode() => HashCode.Combine(this.Color, this.Width, this.LineStyle, this.Enabled);
}
