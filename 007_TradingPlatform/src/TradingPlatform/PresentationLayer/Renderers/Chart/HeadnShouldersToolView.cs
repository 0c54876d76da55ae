/*
 * Draws a polyline through the tool's screen points. Once every point is placed, it also builds
 * segments and triangles where the line through points 2 and 4 meets segments 0–1 and 5–6. Draw
 * copies the screen points into cachedPolylinePoints and stores both crossings in fields;
 * IsSelectCheck and DrawSelection read these cached values, so they reflect the latest Draw.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Interfaces;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// HeadnShoulders tool render instance
    /// </summary>
    public class HeadnShouldersToolView : ToolView
    {
        /// <inheritdoc />
        public override string Title => g.qf.낗낝();

        private Point[] cachedPolylinePoints;
        /// <summary>
        /// A crossing is null when its segment does not reach the line through points 2 and 4. Both
        /// fields are assigned only while every point is initialized, so otherwise they keep
        /// earlier values.
        /// </summary>
        private Point? firstCrossing;
        private Point? secondCrossing;

        /// <summary>
        /// Constructs a graphical representation of a HeadnShoulders object.
        /// </summary>
        /// <param name="dataCacheTool">DataCacheTool</param>
        public HeadnShouldersToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            // Sized from PointLevel; Draw resizes it to the screen point count whenever the two
            // differ.
            cachedPolylinePoints = new Point[dataCacheTool.PointLevel];
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Any exception, such as fewer points than the indices read below or a tool that is
            // not a FillableDataCacheTool, silently skips the rest, including base.Draw.
            try
            {
                if (cachedPolylinePoints.Length != screenPoints.Length)
                {
                    cachedPolylinePoints = new Point[screenPoints.Length];
                }

                for (int i = 0; i < screenPoints.Length; ++i)
                {
                    cachedPolylinePoints[i] = new Point(screenPoints[i][0], screenPoints[i][1]);
                }

                var dc = dataCacheTool as FillableDataCacheTool;

                // The crossing logic reads points up to index 6, and it runs only after
                // PointsInitialized reaches PointLevel.
                if (dataCacheTool.PointsInitialized == dataCacheTool.PointLevel)
                {
                    firstCrossing = FindFirstCrossing(cachedPolylinePoints[0], cachedPolylinePoints[1], cachedPolylinePoints[2], cachedPolylinePoints[4]);
                    if (firstCrossing.HasValue)
                    {
                        // When fill is set, the triangle of the first crossing and points 1 and 2
                        // is passed to 낒 with FillBrush.
                        if (dc.fill)
                        {
                            Point[] polygonA =
                            {
                            firstCrossing.Value,
                            cachedPolylinePoints[1],
                            cachedPolylinePoints[2],
                        };
                            난.난낦.낒(gr, dc.FillBrush, polygonA, ww.ClientRectangle);
                        }

                        // The stretch of the 2–4 line from the first crossing to point 4 is passed
                        // to 낿 with the tool's pen.
                        난.난낦.낿(gr, dc.Pen, firstCrossing.Value, cachedPolylinePoints[4], ww.ClientRectangle);
                    }

                    // Runs the same search against segment 5–6. Its triangle uses points 4 and 5,
                    // and its line stretch runs from point 2 to the second crossing.
                    secondCrossing = FindFirstCrossing(cachedPolylinePoints[5], cachedPolylinePoints[6], cachedPolylinePoints[2], cachedPolylinePoints[4]);
                    if (secondCrossing.HasValue)
                    {
                        if (dc.fill)
                        {
                            Point[] polygonA =
                            {
                            secondCrossing.Value,
                            cachedPolylinePoints[4],
                            cachedPolylinePoints[5],
                        };
                            난.난낦.낒(gr, dc.FillBrush, polygonA, ww.ClientRectangle);
                        }

                        난.난낦.낿(gr, dc.Pen, cachedPolylinePoints[2], secondCrossing.Value, ww.ClientRectangle);
                    }

                    // The triangle of points 2, 3 and 4 is passed with FillBrush whenever fill is
                    // set, even if no crossing was found.
                    if (dc.fill)
                    {
                        Point[] polygonA =
                        {
                        cachedPolylinePoints[2],
                        cachedPolylinePoints[3],
                        cachedPolylinePoints[4],
                    };
                        난.난낦.낒(gr, dc.FillBrush, polygonA, ww.ClientRectangle);
                    }
                }

                // Every consecutive pair of points is passed to 낿 with the tool's pen, whether or
                // not all points are placed.
                for (int i = 0; i < cachedPolylinePoints.Length - 1; i++)
                {
                    난.난낦.낿(gr, dataCacheTool.Pen, cachedPolylinePoints[i], cachedPolylinePoints[i + 1], ww.ClientRectangle);
                }

                base.Draw(gr, ww, param);
            }
            catch (Exception) { }
        }

        /// <inheritdoc />
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // Without a crossing, point 2 or point 4 serves as that end of the tested line; if the
            // line misses, the base check decides.
            var firstPoint = firstCrossing ?? new Point(screenPoints[2][0], screenPoints[2][1]);
            var secondPoint = secondCrossing ?? new Point(screenPoints[4][0], screenPoints[4][1]);
            if (IsSelectedLineWithRay(firstPoint, secondPoint, screenRect, x, y))
            {
                return true;
            }

            return base.IsSelectCheck(x, y, screenRect);
        }

        /// <inheritdoc />
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Halo lines are drawn only when no single point is being dragged and the tool is not
            // being moved as a whole; the points are drawn in every case.
            if (movement.ActivePointIndex == -1 && !movement.MoveWholeTool)
            {
                for (int i = 0; i < cachedPolylinePoints.Length - 1; i++)
                {
                    HighlightLineWithRay(gr, ww, cachedPolylinePoints[i].X, cachedPolylinePoints[i].Y, cachedPolylinePoints[i + 1].X, cachedPolylinePoints[i + 1].Y, dataCacheTool.RayType, dataCacheTool.PenHalo);
                }
            }

            DrawAllPoints(gr, ww);
        }

        /// <summary>
        /// Intersects the infinite lines A–B and C–D by Cramer's rule and accepts the result only
        /// if its x lies between A.X and B.X. Neither y nor C–D is range-checked, and parallel
        /// lines (det 0) give null. For A(0,0), B(10,10), C(0,10), D(10,0): det = -200 and x =
        /// -1000 / -200 = 5, so (5, 5) is returned, truncated to int.
        /// </summary>
        private Point? FindFirstCrossing(PointF pointA, PointF pointB, PointF pointC, PointF pointD)
        {
            float A1 = pointB.Y - pointA.Y;
            float B1 = pointA.X - pointB.X;
            float C1 = A1 * pointA.X + B1 * pointA.Y;
            float A2 = pointD.Y - pointC.Y;
            float B2 = pointC.X - pointD.X;
            float C2 = A2 * pointC.X + B2 * pointC.Y;

            float det = A1 * B2 - A2 * B1;
            if (det != 0)
            {
                var checX = (B2 * C1 - B1 * C2) / det;
                if ((pointA.X <= pointB.X && checX >= pointA.X && checX <= pointB.X) || (pointA.X >= pointB.X && checX <= pointA.X && checX >= pointB.X))
                {
                    var checkY = (A1 * C2 - A2 * C1) / det;
                    return new Point((int)checX, (int)checkY);
                }
            }

            return null;
        }
    }
}
