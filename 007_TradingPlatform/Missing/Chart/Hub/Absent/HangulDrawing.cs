// Absent from the repository: the tools' drawing helper under its obfuscated name (난.난낦), written from the tool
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
