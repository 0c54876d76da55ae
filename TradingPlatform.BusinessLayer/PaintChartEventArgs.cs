using System.Drawing;

namespace TradingPlatform.BusinessLayer;

/// <summary>What a chart hands an indicator to paint on: the graphics, the area and the window's index.</summary>
public partial class PaintChartEventArgs : EventArgs
{
    public Graphics Graphics { get; }
    public Rectangle Rectangle { get; }
    public int WindowIndex { get; }

    public PaintChartEventArgs(Graphics graphics, Rectangle rectangle, int windowIndex = 0)
    {
        this.Graphics = graphics;
        this.Rectangle = rectangle;
        this.WindowIndex = windowIndex;
    }
}
