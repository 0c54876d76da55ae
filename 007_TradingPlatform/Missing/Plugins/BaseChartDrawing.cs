using System.Drawing.Drawing2D;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>Which corners of a rectangle are rounded.</summary>
[Flags]
public enum RoundedCorners
{
    None = 0,
    TopLeft = 1,
    TopRight = 2,
    BottomLeft = 4,
    BottomRight = 8,
    All = TopLeft | TopRight | BottomLeft | BottomRight,
}

/// <summary>Drawing helpers of the renderers.</summary>
public static class BaseChartDrawing
{
    /// <summary>
    /// Fills a rectangle (with a vertical gradient from the first to the second colour) with the chosen corners rounded,
    /// and draws its border with the pen (or the border colour where no pen is given).
    /// </summary>
    public static void DrawRectangle(Graphics gr, Rectangle rect, int cornerRadius, RoundedCorners corners, Color fillColor1, Color fillColor2, Color borderColor, Pen borderPen = null)
    {
        if (gr == null || rect.Width <= 0 || rect.Height <= 0)
            return;

        using var path = CreatePath(rect, Math.Max(0, Math.Min(cornerRadius, Math.Min(rect.Width, rect.Height) / 2)), corners);
        if (fillColor1.A > 0 || fillColor2.A > 0)
        {
            using Brush brush = fillColor1 == fillColor2
                ? new SolidBrush(fillColor1)
                : new LinearGradientBrush(rect, fillColor1, fillColor2, LinearGradientMode.Vertical);
            gr.FillPath(brush, path);
        }

        if (borderPen != null)
            gr.DrawPath(borderPen, path);
        else if (borderColor.A > 0)
        {
            using var pen = new Pen(borderColor);
            gr.DrawPath(pen, path);
        }
    }

    private static GraphicsPath CreatePath(Rectangle r, int radius, RoundedCorners corners)
    {
        var path = new GraphicsPath();
        int d = radius * 2;
        if (d == 0 || corners == RoundedCorners.None)
        {
            path.AddRectangle(r);
            return path;
        }

        if (corners.HasFlag(RoundedCorners.TopLeft)) path.AddArc(r.Left, r.Top, d, d, 180, 90); else path.AddLine(r.Left, r.Top, r.Left, r.Top);
        if (corners.HasFlag(RoundedCorners.TopRight)) path.AddArc(r.Right - d, r.Top, d, d, 270, 90); else path.AddLine(r.Right, r.Top, r.Right, r.Top);
        if (corners.HasFlag(RoundedCorners.BottomRight)) path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90); else path.AddLine(r.Right, r.Bottom, r.Right, r.Bottom);
        if (corners.HasFlag(RoundedCorners.BottomLeft)) path.AddArc(r.Left, r.Bottom - d, d, d, 90, 90); else path.AddLine(r.Left, r.Bottom, r.Left, r.Bottom);
        path.CloseFigure();
        return path;
    }
}
