using System.Drawing;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>A line's look: its colour, style and width in pixels.</summary>
public partial class ColorStyleWidth : ICloneable
{
    public Color Color { get; set; }
    public LineStyle Style { get; set; }
    public int Width { get; set; } = 1;

    public ColorStyleWidth()
    { }

    public ColorStyleWidth(Color color, LineStyle style, int width)
    {
        this.Color = color;
        this.Style = style;
        this.Width = width;
    }

    public object Clone() => new ColorStyleWidth(this.Color, this.Style, this.Width);
}
