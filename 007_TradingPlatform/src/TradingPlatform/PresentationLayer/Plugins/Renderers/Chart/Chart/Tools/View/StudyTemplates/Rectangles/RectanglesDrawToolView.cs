using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;


namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.StudyTemplates.Rectangles
{
    class RectanglesDrawToolView : ToolView
    {
        /// <summary>
        /// Matches the out code 1 that PointEquals reports when the lines cross at a single point.
        /// </summary>
        private const int IntersectionFound = 1;

        private readonly Point[] points;
        private readonly Point[] textPoints;
        private readonly Point[] triangle;
        private Point verticalPoint;
        private RectanglesDataCacheTool rectanglesTool;

        public override string Title => LabelsRegistry.Rectangles;
        internal RectanglesDrawToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            // Draw reads indices 0 to 3 of these buffers, so PointLevel must be at least four.
            points = new Point[dataCacheTool.PointLevel];
            textPoints = new Point[dataCacheTool.PointLevel];
            triangle = new Point[3];

            rectanglesTool = dataCacheTool as RectanglesDataCacheTool;
            BilletsCount = dataCacheTool.PointLevel;
        }


        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            int maxX = 0;
            int minX = 0;

            for (int i = 0; i < dataCacheTool.PointLevel; i++)
            {
                points[i].X = screenPoints[i][0];
                points[i].Y = screenPoints[i][1];

                // After the loop, maxX holds the index of the leftmost point and minX the index of
                // the rightmost one.
                if (points[maxX].X > points[i].X)
                {
                    maxX = i;
                }

                if (points[minX].X < points[i].X)
                {
                    minX = i;
                }

                // Draw Text
                string text = rectanglesTool.GetPointText(i);
                SizeF size = gr.MeasureString(text, dataCacheTool.Font);

                // Point 0 compares point 1 with itself, and every other point compares the
                // previous point with itself. For example, with Y values 100 and then 50, point 1
                // gets its label placed above it, at the text height plus 10.
                int index1 = i == 0 ? 1 : i - 1;
                int index2 = i == 0 ? 0 : i;

                int add = 8;

                if (points[index1].Y > points[index2].Y && dataCacheTool.PointsInitialized != 0)
                {
                    add = -(int)size.Height - 10;
                }

                // Centres the label using the billet width from the previous Draw. On the first
                // pass that width is 0, so the text width divided by 1.3 is used instead.
                textPoints[i].X = points[i].X - (billetRects[i].Width != 0 ? billetRects[i].Width / 2 : (int)(size.Width / 1.3));
                textPoints[i].Y = points[i].Y + add;

                // Only points up to PointsInitialized get a billet, so labels appear as the user
                // places points.
                if (dataCacheTool.PointsInitialized >= i)
                {
                    billetRects[i] = DrawBilletWithText(gr, text, dataCacheTool.Font, textPoints[i], dataCacheTool.FontColor);
                }
            }
            
            var point = PointEquals((PointF)points[0], (PointF)points[2], (PointF)points[1], (PointF)points[3], out var result);

            if (result == IntersectionFound)
            {
                // Picks whichever extreme point lies farther horizontally from the crossing.
                // index2 and index3 then name the diagonal that does not contain it: 1-3 for
                // points 0 or 2, and 0-2 otherwise.
                int index1 = Math.Abs(point.X - points[maxX].X) > Math.Abs(point.X - points[minX].X) ? maxX : minX;
                int index2 = index1 == 0 || index1 == 2 ? 1 : 0;
                int index3 = index1 == 0 || index1 == 2 ? 3 : 2;

                // A second point at Y 0 defines a vertical line through the chosen extreme point.
                verticalPoint.X = points[index1].X;
                verticalPoint.Y = 0;

                var point2 = PointEquals(points[index1], verticalPoint, points[index2], points[index3], out int v);

                if (v == IntersectionFound)
                {
                    triangle[0].X = (int)point.X;
                    triangle[0].Y = (int)point.Y;

                    triangle[1].X = points[index1].X;
                    triangle[1].Y = points[index1].Y;

                    triangle[2].X = (int)point2.X;
                    triangle[2].Y = (int)point2.Y;

                    if (rectanglesTool.fill)
                    {
                        gr.FillPolygonEnh(rectanglesTool.FillBrush, triangle, ww.ClientRectangle);
                    }
                    gr.DrawPolygonEnh(rectanglesTool.Pen, triangle, ww.ClientRectangle);
                }
            }

            gr.DrawLinesEnh(dataCacheTool.Pen, points, ww.ClientRectangle);

            base.Draw(gr, ww, param);
        }


        /// <summary>
        /// For draw select figure in chart
        /// </summary>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Hit-tests the three triangle sides and both diagonals, using the coordinates stored
            // by the last Draw.
            return base.IsSelectCheck(x, y, screenRect) ||
                IsSelectedLineWithRay(triangle[0], triangle[1], screenRect, x, y) ||
                IsSelectedLineWithRay(triangle[1], triangle[2], screenRect, x, y) ||
                IsSelectedLineWithRay(triangle[2], triangle[0], screenRect, x, y) ||
                IsSelectedLineWithRay(points[0], points[2], screenRect, x, y) ||
                IsSelectedLineWithRay(points[1], points[3], screenRect, x, y);
        }

        /// <summary>
        /// Intersects the infinite lines a-b and c-d parametrically. The out value is -1 for
        /// parallel lines, 0 for coincident lines, 1 for a crossing, and -2 otherwise.
        /// </summary>
        public static PointF PointEquals(PointF a, PointF b, PointF c, PointF d, out int haveIntersectionPoint)
        {
            haveIntersectionPoint = -2;
            PointF resolution = new PointF();

            float ua = (d.X - c.X) * (a.Y - c.Y) - (d.Y - c.Y) * (a.X - c.X);
            float denominator = (d.Y - c.Y) * (b.X - a.X) - (d.X - c.X) * (b.Y - a.Y);

            // This is float division, so a zero denominator yields infinity or NaN rather than an
            // exception. The branches below then handle that case.
            float uA = ua / denominator;

            // прямые параллельны
            if (denominator == 0 && ua != 0)
            {
                haveIntersectionPoint = -1;
            }
            // прямые совпадают
            else if (ua == 0 && denominator == 0)
            {
                haveIntersectionPoint = 0;
            }
            else
            {
                // Worked example: with a(0,0), b(2,2), c(0,2) and d(2,0), ua is -4 and the
                // denominator is -8. That gives uA 0.5 and the point (1,1).
                resolution.X = a.X + uA * (b.X - a.X);
                resolution.Y = a.Y + uA * (b.Y - a.Y);

                bool h1 = resolution.X >= a.X || resolution.X <= a.X;
                bool h2 = resolution.X >= c.X || resolution.X <= c.X;
                bool v1 = resolution.Y >= a.Y || resolution.Y <= a.Y;
                bool v2 = resolution.Y >= c.Y || resolution.Y <= c.Y;

                if (h1 && h2 && v1 && v2)
                    haveIntersectionPoint = 1;
            }

            return resolution;
        }
    }
}
