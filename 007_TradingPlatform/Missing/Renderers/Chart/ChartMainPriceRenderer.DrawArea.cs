// Chart centre: the line-type painter the main price renderer's line chart calls for each unbroken run of
// closes (DrawArea) and no file defines; written from its call: the run drawn as a line (Line, DotLine), filled down
// to the window's bottom under the line (Area: with the solid-price brush, or a gradient from the run's top), its dots
// (Dot, DotLine: down-bar dots in the down colour), and the hovered point marked.
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartMainPriceRenderer
    {
        private void DrawArea(Graphics gr, ChartWindow window, List<Point> points, List<Point> pointsOnlyClosePrice, Period aggregation,
            List<Rectangle> rects, List<bool> rectsDots, int dotSize, int selectedIndex)
        {
            if (gr == null || window == null)
                return;
            var type = this.ChartDrawingType;
            Pen linePen = this.barsLineColorPen ?? this.barsUpBorderColorPen ?? Pens.Gray;
            SmoothingMode mode = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.AntiAlias;

            if (type == ChartDrawingType.Area && points.Count > 1)
            {
                int bottom = window.ClientRectangle.Bottom;
                var polygon = new List<Point>(points.Count + 2) { new Point(points[0].X, bottom) };
                polygon.AddRange(points);
                polygon.Add(new Point(points[points.Count - 1].X, bottom));
                Brush fill = this.solidPriceColorBrush;
                LinearGradientBrush own = null;
                if (fill == null)
                {
                    int top = pointsOnlyClosePrice.Count > 0 ? pointsOnlyClosePrice[0].Y : window.ClientRectangle.Top;
                    if (bottom > top)
                        fill = own = new LinearGradientBrush(new Point(0, top - 1), new Point(0, bottom), Color.FromArgb(120, linePen.Color), Color.FromArgb(0, linePen.Color));
                }
                if (fill != null)
                    gr.FillPolygon(fill, polygon.ToArray());
                own?.Dispose();
            }

            if ((type == ChartDrawingType.Line || type == ChartDrawingType.Area || type == ChartDrawingType.DotLine) && points.Count > 1)
                gr.DrawLines(linePen, points.ToArray());

            if (type == ChartDrawingType.Dot || type == ChartDrawingType.DotLine)
            {
                for (int i = 0; i < rects.Count; i++)
                {
                    bool down = i < rectsDots.Count && rectsDots[i];
                    Brush brush = down ? (Brush)this.barsDownColorBrush ?? Brushes.Red : (Brush)this.barsUpColorBrush ?? Brushes.Green;
                    gr.FillEllipse(brush, rects[i]);
                }
            }

            if (selectedIndex >= 0 && selectedIndex < points.Count)
            {
                Point p = points[selectedIndex];
                int size = dotSize + 2;
                gr.FillEllipse(linePen.Brush, p.X - size / 2, p.Y - size / 2, size, size);
            }
            gr.SmoothingMode = mode;
        }
    }
}
