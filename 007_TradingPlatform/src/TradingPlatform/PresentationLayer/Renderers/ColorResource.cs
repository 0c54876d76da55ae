/*
 * Holds a color together with a matching pen and solid brush. Both are recreated whenever a
 * different color is assigned, and Dispose releases them.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers;

public class ColorResource : IDisposable
{
    private System.Drawing.Color __color;

    private System.Drawing.Pen _pen;

    private System.Drawing.Brush _brush;

    public System.Drawing.Pen Pen
    {
        get { return _pen;  }
        private set { _pen = value; }
    }
    public System.Drawing.Brush Brush
    {
        get { return _brush; }
        private set { _brush = value; }
    }


    public System.Drawing.Color Color
    {
        get
        {
            return __color;
        }
        set
        {
            // Rebuilding is skipped only when the color is the same and both objects already
            // exist. The first assignment therefore always creates them, even for the default
            // color.
            if (__color == value && Pen != null && Brush != null)
            {
                return;
            }
            __color = value;
            Pen = new Pen(__color);
            Brush = new SolidBrush(__color);
        }
    }

    /// <summary>
    /// Pen and Brush stay null until Color is assigned.
    /// </summary>
    public ColorResource()
    {
    }

    public ColorResource(Color c)
    {
        Color = c;
    }

    public void Dispose()
    {
        if (Pen != null)
        {
            Pen.Dispose();
        }
        if (Brush != null)
        {
            Brush.Dispose();
        }
    }
}
