// Absent from the repository: the drawing helpers under obfuscated names (난.난낦 for the tools, 난.난낸 for plates), written from the
// views' calls: lines, polylines, polygons and curves drawn inside a rectangle (the window), with lines cut to it
// first so that far-away points never reach GDI+.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;

namespace 난
{
    internal static class 난낦
    {
        // GDI+ fails on coordinates far outside the surface; shapes with such points are not drawn.
        private const float Limit = 1e7f;

        /// <summary>A line from p1 to p2, the part inside the rectangle.</summary>
        public static void 낿(Graphics gr, Pen pen, PointF p1, PointF p2, Rectangle clip)
        {
            var area = RectangleF.Inflate(clip, pen.Width + 1, pen.Width + 1);
            if (Cut(ref p1, ref p2, area))
                gr.DrawLine(pen, p1, p2);
        }

        /// <summary>A polyline, each segment cut to the rectangle.</summary>
        public static void 낿(Graphics gr, Pen pen, PointF[] points, Rectangle clip)
        {
            for (int i = 0; i + 1 < points.Length; i++)
                낿(gr, pen, points[i], points[i + 1], clip);
        }

        public static void 낿(Graphics gr, Pen pen, Point[] points, Rectangle clip) => 낿(gr, pen, ToF(points), clip);

        /// <summary>Fills the closed curve through the points.</summary>
        public static void 낿(Graphics gr, Brush brush, PointF[] points, Rectangle clip) => Clipped(gr, clip, points, () => gr.FillClosedCurve(brush, points));

        public static void 낿(Graphics gr, Brush brush, Point[] points, Rectangle clip) => 낿(gr, brush, ToF(points), clip);

        /// <summary>Fills the closed curve through the points.</summary>
        public static void 낭(Graphics gr, Brush brush, Point[] points, Rectangle clip) => 낿(gr, brush, ToF(points), clip);

        public static void 낭(Graphics gr, Brush brush, PointF[] points, Rectangle clip) => 낿(gr, brush, points, clip);

        /// <summary>The outline of the polygon (closed), each side cut to the rectangle.</summary>
        public static void 낭(Graphics gr, Pen pen, PointF[] points, Rectangle clip)
        {
            if (points.Length < 2)
                return;
            낿(gr, pen, points, clip);
            낿(gr, pen, points[^1], points[0], clip);
        }

        public static void 낭(Graphics gr, Pen pen, Point[] points, Rectangle clip) => 낭(gr, pen, ToF(points), clip);

        /// <summary>Fills the polygon.</summary>
        public static void 낒(Graphics gr, Brush brush, PointF[] points, Rectangle clip) => Clipped(gr, clip, points, () => gr.FillPolygon(brush, points));

        public static void 낒(Graphics gr, Brush brush, Point[] points, Rectangle clip) => 낒(gr, brush, ToF(points), clip);

        /// <summary>The curve through the points (a selection halo).</summary>
        public static void 낒(Graphics gr, Pen pen, PointF[] points, Rectangle clip) => Clipped(gr, clip, points, () => gr.DrawCurve(pen, points));

        public static void 낒(Graphics gr, Pen pen, Point[] points, Rectangle clip) => 낒(gr, pen, ToF(points), clip);

        private static PointF[] ToF(Point[] points) => points.Select(p => (PointF)p).ToArray();

        private static void Clipped(Graphics gr, Rectangle clip, PointF[] points, Action draw)
        {
            if (points.Length < 2 || points.Any(p => float.IsNaN(p.X) || float.IsNaN(p.Y) || Math.Abs(p.X) > Limit || Math.Abs(p.Y) > Limit))
                return;
            var state = gr.Save();
            try
            {
                gr.SetClip(clip, CombineMode.Intersect);
                draw();
            }
            finally
            {
                gr.Restore(state);
            }
        }

        /// <summary>Cuts the segment to the rectangle (Liang–Barsky); false when no part of it is inside.</summary>
        private static bool Cut(ref PointF p1, ref PointF p2, RectangleF r)
        {
            if (float.IsNaN(p1.X) || float.IsNaN(p1.Y) || float.IsNaN(p2.X) || float.IsNaN(p2.Y))
                return false;
            double dx = p2.X - p1.X, dy = p2.Y - p1.Y, t0 = 0, t1 = 1;
            double[] p = { -dx, dx, -dy, dy };
            double[] q = { p1.X - r.Left, r.Right - p1.X, p1.Y - r.Top, r.Bottom - p1.Y };
            for (int i = 0; i < 4; i++)
            {
                if (p[i] == 0)
                {
                    if (q[i] < 0)
                        return false;
                    continue;
                }
                double t = q[i] / p[i];
                if (p[i] < 0)
                    t0 = Math.Max(t0, t);
                else
                    t1 = Math.Min(t1, t);
                if (t0 > t1)
                    return false;
            }
            var a = p1;
            p1 = new PointF((float)(a.X + t0 * dx), (float)(a.Y + t0 * dy));
            p2 = new PointF((float)(a.X + t1 * dx), (float)(a.Y + t1 * dy));
            return true;
        }
    }
}

namespace 난
{
    /// <summary>
    /// The chart's plates and buttons: a rectangle with rounded corners, filled (with a brush, or a vertical gradient
    /// between two colours), outlined and with its text centred in it.
    /// </summary>
    internal static partial class 난낸
    {
        public static void 낿(Graphics gr, Rectangle rect, int radius, string text, Brush back, Color textColor, Pen border = null,
            bool rounding = true, StringFormat stringFormat = null, Font font = null, bool rectContainsAdjustment = false,
            bool shouldDrawText = true, int textOffsetY = 0)
            => Draw(gr, rect, radius, text, back, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText, textOffsetY, TradingPlatform.PresentationLayer.Renderers.Chart.RoundedStyle.All);

        public static void 낿(Graphics gr, Rectangle rect, int radius, string text, Brush back, Color textColor, Pen border,
            bool rounding, StringFormat stringFormat, Font font, bool rectContainsAdjustment, bool shouldDrawText,
            TradingPlatform.PresentationLayer.Renderers.Chart.RoundedStyle style)
            => Draw(gr, rect, radius, text, back, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText, 0, style);

        /// <summary>The same, filled with a vertical gradient from the first colour to the second.</summary>
        public static void 낿(Graphics gr, Rectangle rect, int radius, string text, Color gradientStart, Color gradientEnd, Color textColor, Pen border,
            bool rounding, StringFormat stringFormat, Font font, bool rectContainsAdjustment, bool shouldDrawText)
        {
            if (rect.Width <= 0 || rect.Height <= 0)
                return;
            using var brush = new LinearGradientBrush(rect, gradientStart, gradientEnd, LinearGradientMode.Vertical);
            Draw(gr, rect, radius, text, brush, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText, 0, TradingPlatform.PresentationLayer.Renderers.Chart.RoundedStyle.All);
        }

        /// <param name="rounding">Draw with anti-aliasing (smooth corners).</param>
        /// <param name="rectContainsAdjustment">The rectangle includes its right and bottom pixel lines (outline drawn one pixel inside).</param>
        private static void Draw(Graphics gr, Rectangle rect, int radius, string text, Brush back, Color textColor, Pen border, bool rounding,
            StringFormat stringFormat, Font font, bool rectContainsAdjustment, bool shouldDrawText, int textOffsetY,
            TradingPlatform.PresentationLayer.Renderers.Chart.RoundedStyle style)
        {
            if (rect.Width <= 0 || rect.Height <= 0)
                return;
            if (rectContainsAdjustment)
            {
                rect.Width -= 1;
                rect.Height -= 1;
            }

            var smoothing = gr.SmoothingMode;
            if (rounding)
                gr.SmoothingMode = SmoothingMode.AntiAlias;
            try
            {
                using var path = RoundedPath(rect, Math.Min(radius, Math.Min(rect.Width, rect.Height) / 2), style);
                if (back != null)
                    gr.FillPath(back, path);
                if (border != null)
                    gr.DrawPath(border, path);
            }
            finally
            {
                gr.SmoothingMode = smoothing;
            }

            if (!shouldDrawText || string.IsNullOrEmpty(text) || textColor.IsEmpty)
                return;
            using var textBrush = new SolidBrush(textColor);
            using var format = stringFormat == null ? new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center } : null;
            var textRect = new RectangleF(rect.X, rect.Y + textOffsetY, rect.Width, rect.Height);
            gr.DrawString(text, font ?? SystemFonts.DefaultFont, textBrush, textRect, stringFormat ?? format);
        }

        private static GraphicsPath RoundedPath(Rectangle r, int radius, TradingPlatform.PresentationLayer.Renderers.Chart.RoundedStyle style)
        {
            var path = new GraphicsPath();
            if (radius <= 0)
            {
                path.AddRectangle(r);
                return path;
            }
            int d = radius * 2;
            path.AddArc(r.Left, r.Top, d, d, 180, 90);
            path.AddArc(r.Right - d, r.Top, d, d, 270, 90);
            path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90);
            path.AddArc(r.Left, r.Bottom - d, d, d, 90, 90);
            path.CloseFigure();
            return path;
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>Which corners of a plate are rounded.</summary>
    public enum RoundedStyle
    {
        All,
    }
}
