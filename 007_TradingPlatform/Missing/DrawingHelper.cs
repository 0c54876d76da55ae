// Chart centre: the drawing tools' shape helper, absent from the repository, written from its callers: lines,
// polylines, polygons and curves inside the window's rectangle (lines cut to it first, shapes clipped to it: the
// geometry of 난.난낦), and the rounded billets (filled, outlined, with their text).
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer
{
    internal static class DrawingHelper
    {
        public static void DrawLine(Graphics gr, Pen pen, PointF p1, PointF p2, Rectangle clip) => 난.난낦.낿(gr, pen, p1, p2, clip);

        public static void DrawLines(Graphics gr, Pen pen, PointF[] points, Rectangle clip) => 난.난낦.낿(gr, pen, points, clip);

        public static void DrawLines(Graphics gr, Pen pen, Point[] points, Rectangle clip) => 난.난낦.낿(gr, pen, points, clip);

        /// <summary>The closed outline of the polygon.</summary>
        public static void DrawPolygon(Graphics gr, Pen pen, PointF[] points, Rectangle clip) => 난.난낦.낭(gr, pen, points, clip);

        public static void DrawPolygon(Graphics gr, Pen pen, Point[] points, Rectangle clip) => 난.난낦.낭(gr, pen, points, clip);

        /// <summary>With a brush the polygon is filled.</summary>
        public static void DrawPolygon(Graphics gr, Brush brush, PointF[] points, Rectangle clip) => 난.난낦.낒(gr, brush, points, clip);

        public static void DrawPolygon(Graphics gr, Brush brush, Point[] points, Rectangle clip) => 난.난낦.낒(gr, brush, points, clip);

        public static void FillPolygon(Graphics gr, Brush brush, PointF[] points, Rectangle clip) => 난.난낦.낒(gr, brush, points, clip);

        public static void FillPolygon(Graphics gr, Brush brush, Point[] points, Rectangle clip) => 난.난낦.낒(gr, brush, points, clip);



        public static void DrawCurve(Graphics gr, Pen pen, PointF[] points, Rectangle clip) => 난.난낦.낒(gr, pen, points, clip);

        public static void DrawCurve(Graphics gr, Pen pen, Point[] points, Rectangle clip) => 난.난낦.낒(gr, pen, points, clip);

        public static void FillClosedCurve(Graphics gr, Brush brush, PointF[] points, Rectangle clip) => 난.난낦.낿(gr, brush, points, clip);

        public static void FillClosedCurve(Graphics gr, Brush brush, Point[] points, Rectangle clip) => 난.난낦.낿(gr, brush, points, clip);

        /// <summary>A rounded rectangle on all corners: filled with the brush, outlined with the pen, the text (if any) centred in the text colour.</summary>
        public static void DrawRectangle(Graphics gr, Rectangle rect, int radius, string text, Brush brush, Color textColor, Pen pen) =>
            DrawRoundedRectangle(gr, rect, radius, text, brush, textColor, pen, false, null, null, RectangleEdgeFilter.All, Point.Empty, 0, 0);

        /// <summary>A rectangle rounded at the corners named in <paramref name="edges"/>. The text is drawn at
        /// <paramref name="textLocation"/> when one is given, else in the rectangle with the format; with
        /// <paramref name="shadow"/> it is drawn once more one pixel lower, darkened.</summary>
        public static void DrawRoundedRectangle(Graphics gr, Rectangle rect, int radius, string text, Brush brush, Color textColor, Pen pen, bool shadow,
            StringFormat format, Font font, RectangleEdgeFilter edges, Point textLocation, int textOffsetX = 0, int textOffsetY = 0)
        {
            using (var path = RoundedPath(rect, radius, edges))
            {
                var smoothing = gr.SmoothingMode;
                gr.SmoothingMode = SmoothingMode.AntiAlias;
                if (brush != null)
                    gr.FillPath(brush, path);
                if (pen != null)
                    gr.DrawPath(pen, path);
                gr.SmoothingMode = smoothing;
            }

            if (string.IsNullOrEmpty(text) || font == null || textColor.IsEmpty)
                return;

            using var textBrush = new SolidBrush(textColor);
            if (shadow)
            {
                using var shadowBrush = new SolidBrush(Color.FromArgb(textColor.A / 2, 0, 0, 0));
                DrawText(gr, text, font, shadowBrush, rect, format, textLocation, textOffsetX, textOffsetY + 1);
            }
            DrawText(gr, text, font, textBrush, rect, format, textLocation, textOffsetX, textOffsetY);
        }

        /// <summary>The form with the two flags: <paramref name="squareLeft"/>/<paramref name="squareRight"/> make that side's corners square.</summary>
        public static void DrawRoundedRectangle(Graphics gr, Rectangle rect, int radius, string text, Brush brush, Color textColor, Pen pen, bool shadow,
            StringFormat format, Font font, bool squareLeft, bool squareRight, int textOffsetX)
        {
            var edges = RectangleEdgeFilter.All;
            if (squareLeft)
                edges &= ~(RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.BottomLeft);
            if (squareRight)
                edges &= ~(RectangleEdgeFilter.TopRight | RectangleEdgeFilter.BottomRight);
            DrawRoundedRectangle(gr, rect, radius, text, brush, textColor, pen, shadow, format, font, edges, Point.Empty, textOffsetX, 0);
        }

        /// <summary>The billet: a rounded rectangle filled with the brush and outlined with the pen, its text in the colour.</summary>
        public static void FillRoundRectangle(Graphics gr, Rectangle rect, int radius, string text, Brush brush, Color textColor, Pen pen, bool shadow,
            StringFormat format, Font font, RectangleEdgeFilter edges, Point textLocation) =>
            DrawRoundedRectangle(gr, rect, radius, text, brush, textColor, pen, shadow, format, font, edges, textLocation);

        private static void DrawText(Graphics gr, string text, Font font, Brush brush, Rectangle rect, StringFormat format, Point location, int dx, int dy)
        {
            if (location != Point.Empty)
                gr.DrawString(text, font, brush, location.X + dx, location.Y + dy);
            else
            {
                rect.Offset(dx, dy);
                gr.DrawString(text, font, brush, rect, format);
            }
        }

        /// <summary>The outline with corners of the radius where the filter names them, square elsewhere.</summary>
        private static GraphicsPath RoundedPath(Rectangle r, int radius, RectangleEdgeFilter roundCorners)
        {
            var path = new GraphicsPath();
            int d = System.Math.Min(radius * 2, System.Math.Min(r.Width, r.Height));
            if (d <= 0)
            {
                path.AddRectangle(r);
                return path;
            }

            bool Round(RectangleEdgeFilter corner) => (roundCorners & corner) != 0;

            if (Round(RectangleEdgeFilter.TopLeft)) path.AddArc(r.Left, r.Top, d, d, 180, 90); else path.AddLine(r.Left, r.Top, r.Left, r.Top);
            if (Round(RectangleEdgeFilter.TopRight)) path.AddArc(r.Right - d, r.Top, d, d, 270, 90); else path.AddLine(r.Right, r.Top, r.Right, r.Top);
            if (Round(RectangleEdgeFilter.BottomRight)) path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90); else path.AddLine(r.Right, r.Bottom, r.Right, r.Bottom);
            if (Round(RectangleEdgeFilter.BottomLeft)) path.AddArc(r.Left, r.Bottom - d, d, d, 90, 90); else path.AddLine(r.Left, r.Bottom, r.Left, r.Bottom);
            path.CloseFigure();
            return path;
        }
    }
}
