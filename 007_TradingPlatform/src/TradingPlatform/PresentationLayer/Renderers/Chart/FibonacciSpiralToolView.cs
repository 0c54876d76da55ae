/*
 * Draws a Fibonacci spiral defined by two anchors. CalculateSpiralPoints builds it from
 * quarter-circle arcs whose radii grow by Fibonacci multiples, and CalculateArcPoints turns each
 * arc into data-space points. DrawSpiral converts those points back to screen space and curves
 * through them, then also curves through the base class's lastCurvePoints. UpdateAdditionalPoints
 * writes the computed points into the tool's point array after index 1. Draw caches the main price
 * series before drawing, and the selection pass reuses that cached series.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.ToolsView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Class that contains the logic for drawing FibonacciSpiralTool in different states.
    /// </summary>
    public class FibonacciSpiralToolView : BaseCurveToolView
    {
        /// <summary>
        /// Set on every Draw from the main price renderer. The selection pass reads the value from
        /// the latest Draw, which is null before any Draw.
        /// </summary>
        private ChartCashItemSeries mainSeries;

        /// <summary>
        /// Human-readable name for the draw component.
        /// </summary>
        public override string Title => g.qf.냴냟();

        /// <summary>
        /// Constructs an instance
        /// </summary>
        /// <param name="dcTool"></param>
        public FibonacciSpiralToolView(DataCacheTool dcTool)
            : base(dcTool)
        {
        }

        /// <summary>
        /// The anchor-to-anchor line uses the tool's own ray type. It is hidden when the spiral
        /// tool's TrendLineShowed is false.
        /// </summary>
        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            var tool = dataCacheTool as FibonacciSpiralDataCacheTool;
            if (tool != null && !tool.TrendLineShowed)
                return;

            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], dataCacheTool.RayType);
        }

        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // The spiral is repainted with the highlight pen only when selection is allowed.
            // Handles are always drawn.
            if (AllowSelection())
                DrawSpiral(gr, ww, true);
            DrawAllPoints(gr, ww);
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // The series must be stored before DrawSpiral, since arc points are converted through
            // its data type.
            mainSeries = param.MainPriceRenderer.Series as ChartCashItemSeries;
            DrawSpiral(gr, ww, false);
            base.Draw(gr, ww, param);
        }

        private void DrawSpiral(Graphics g, ChartWindow ww, bool isSelection)
        {
            // The highlight pen is used for selection and the normal pen otherwise.
            Pen drawPen = isSelection ? dataCacheTool.PenHighlight : dataCacheTool.Pen;

            // Without base curve points, neither curve is drawn.
            if (lastCurvePoints == null)
                return;

            if (currentScreenRect.X >= 0 && currentScreenRect.Y >= 0)
            {
                // The spiral is rebuilt from the current anchors only when the screen rectangle's
                // origin is non-negative. Its data-space points are mapped back to screen pixels.
                List<double[]> list = CalculateSpiralPoints(ww, mainSeries);
                List<Point> points = new List<Point>();
                for (int j = 0; j < list.Count; j++)
                {
                    points.Add(new Point((int)ww.PointsConverter.GetScreenX(list[j][0]), (int)ww.PointsConverter.GetScreenY(list[j][1])));
                }
                // Both curves need enough points: more than 4 for the rebuilt spiral and more than
                // 2 for the stored curve. In selection the halo pen is drawn first, underneath.
                if (points.Count > 4)
                {
                    if (isSelection)
                    {
                        g.DrawCurve(dataCacheTool.PenHalo, points.ToArray());
                    }
                    g.DrawCurve(drawPen, points.ToArray());
                }
            }

            var curvePoints = lastCurvePoints.ToArray();

            // The stored curve is skipped when its first point's X or Y has a magnitude of about
            // 1e9 or more.
            if (curvePoints != null &&
                !(lastCurvePoints[0].X >= 999999999.9999999 ||
                  lastCurvePoints[0].Y >= 999999999.9999999 ||
                  lastCurvePoints[0].X <= -999999999.9999999 ||
                  lastCurvePoints[0].Y <= -999999999.9999999))
            {
                if (curvePoints.Length > 2)
                {
                    if (isSelection)
                    {
                        g.DrawCurve(dataCacheTool.PenHalo, curvePoints);
                    }
                    g.DrawCurve(drawPen, curvePoints);
                }
            }
        }

        /// <summary>
        /// Screen points are refreshed first because the spiral is computed from screenPoints[0]
        /// and [1]. They are refreshed again once Points has changed.
        /// </summary>
        internal override void UpdateAdditionalPoints(ChartWindow ww, int idx, ChartCashItemSeries series = null)
        {
            // Find global screenPoints coordinates
            UpdateScreenPointsALL(ww, series, true);

            List<double[]> points = CalculateSpiralPoints(ww, series);
            var arr = dataCacheTool.CopyPoints();
            // Spiral points fill the array from index 2 and stop at its end. Example: an array of
            // 10 takes only the first 8 points, and the rest are dropped.
            for (int i = 0; i < points.Count && arr.Length > (2 + i); i++)
                arr[(2 + i)] = points[i];
            dataCacheTool.Points = arr;

            UpdateScreenPointsALL(ww, series, false);
        }

        /// <summary>
        /// Builds 11 quarter-turn arcs with radii of 1, 2, 3, 5, 8, 13, 21, 34, 55, 89 and 144
        /// times a unit. Between arcs the centre moves by Fibonacci multiples of the unit offset,
        /// so each arc grows out of the previous one.
        /// </summary>
        private List<double[]> CalculateSpiralPoints(ChartWindow ww, ChartCashItemSeries series)
        {
            var points = new List<double[]>();
            double diffY = screenPoints[1][1] - screenPoints[0][1];
            double diffX = screenPoints[1][0] - screenPoints[0][0];


            // Coincident anchors give an empty list.
            if (diffY == 0 && diffX == 0)
                return points;

            var distance = Math.Sqrt(diffX * diffX + diffY * diffY);

            // The unit radius is the anchor distance divided by 8.412. Example: anchors 84.12 px
            // apart give a unit of 10 px, so the largest arc has radius 1440 px.
            distance = distance / 8.412;
            if (distance == 0)
                return points;

            double drawLeft = screenPoints[0][0];
            double drawTop = screenPoints[0][1];

            // The direction depends on whether anchor 1 lies right of anchor 0. With equal X,
            // diffY / 0 is ±Infinity and Atan returns ±π/2.
            var toRight = screenPoints[0][0] < screenPoints[1][0];

            double a = Math.Atan(diffY / Math.Abs(diffX));
            if (!toRight)
                a = a + Math.PI / 2;

            double d1x = distance * Math.Sin(a);
            double d1y = distance * Math.Cos(a);

            var cpx = -2 * a;
            var cta = 0.0;
            // The angle step is -990° in radians split over AdditionalPointsCount, minus 1e-07.
            // Example: a count of 110 gives -9° per step, so each 90° arc holds about 10 points.
            var delta = ((-990 * (double)Math.PI / 180) / dataCacheTool.AdditionalPointsCount) - 1e-07;

            var second = -Math.PI / 2;

            // For a rightward spiral the offsets, step and quarter turn are mirrored, and the
            // rotation angle is taken from diffX / diffY, plus π when anchor 1 is above anchor 0.
            if (toRight)
            {
                d1x *= -1;
                d1y *= -1;
                delta *= -1;
                second *= -1;
                cpx *= -1;
                cpx += 2 * second;
                a = Math.Atan(diffX / diffY);
                if (diffY < 0)
                    a += Math.PI;
            }

            // Each arc covers one quarter turn, from cpx to cpx + second.
            cta = cpx + second;

            // The first arc's centre is offset from anchor 0 by the unit vector, with its sign and
            // axis order depending on direction.
            if (!toRight)
            {
                drawLeft = screenPoints[0][0] - d1y;
                drawTop = screenPoints[0][1] + d1x;
            }
            else
            {
                drawLeft = screenPoints[0][0] + d1x;
                drawTop = screenPoints[0][1] - d1y;
            }

            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, distance, cpx, cta, delta, ww, series));
            if (!toRight)
            {
                drawLeft += d1x;
                drawTop += d1y;
            }
            else
            {
                drawLeft += d1y;
                drawTop += d1x;
            }

            // Each arc begins at the angle where the previous one ended, which keeps the spiral
            // continuous.
            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 2 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft += d1y;
                drawTop -= d1x;
            }
            else
            {
                drawLeft -= d1x;
                drawTop += d1y;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 3 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft -= 2 * d1x;
                drawTop -= 2 * d1y;
            }
            else
            {
                drawLeft -= 2 * d1y;
                drawTop -= 2 * d1x;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 5 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft -= 3 * d1y;
                drawTop += 3 * d1x;
            }
            else
            {
                drawLeft += 3 * d1x;
                drawTop -= 3 * d1y;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 8 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft += 5 * d1x;
                drawTop += 5 * d1y;
            }
            else
            {
                drawLeft += 5 * d1y;
                drawTop += 5 * d1x;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 13 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft += 8 * d1y;
                drawTop -= 8 * d1x;
            }
            else
            {
                drawLeft -= 8 * d1x;
                drawTop += 8 * d1y;
            }


            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 21 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft -= 13 * d1x;
                drawTop -= 13 * d1y;
            }
            else
            {
                drawLeft -= 13 * d1y;
                drawTop -= 13 * d1x;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 34 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft -= 21 * d1y;
                drawTop += 21 * d1x;
            }
            else
            {
                drawLeft += 21 * d1x;
                drawTop -= 21 * d1y;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 55 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft += 34 * d1x;
                drawTop += 34 * d1y;
            }
            else
            {
                drawLeft += 34 * d1y;
                drawTop += 34 * d1x;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 89 * distance, cpx, cta, delta, ww, series));

            if (!toRight)
            {
                drawLeft += 55 * d1y;
                drawTop -= 55 * d1x;
            }
            else
            {
                drawLeft -= 55 * d1x;
                drawTop += 55 * d1y;
            }

            cpx = cta;
            cta = cpx + second;
            points.AddRange(CalculateArcPoints(drawLeft, drawTop, a, 144 * distance, cpx, cta, delta, ww, series));

            return points;
        }

        /// <summary>
        /// Samples a circle of the given radius from startAngle up to, but not including, endAngle.
        /// Each point is rotated by a, shifted by (dx, dy) in screen space and converted to data
        /// coordinates. A zero step returns an empty list.
        /// </summary>
        private List<double[]> CalculateArcPoints(double dx, double dy, double a, double radius, double startAngle, double endAngle, double angleDelta, ChartWindow ww, ChartCashItemSeries series)
        {
            var points = new List<double[]>();
            double x = radius, y = radius, x1, y1;
            if (angleDelta == 0)
                return points;
            for (var i = startAngle;
                (angleDelta < 0 && i > endAngle) || (angleDelta > 0 && i < endAngle);
                i += angleDelta)
            {
                // Standard rotation of (r·cos i, r·sin i) by angle a, since x and y both equal the
                // radius.
                x1 = x * Math.Cos(i) * Math.Cos(a) -
                     y * Math.Sin(i) * Math.Sin(a);
                y1 = y * Math.Cos(a) * Math.Sin(i) +
                     x * Math.Cos(i) * Math.Sin(a);

                // Relative and Log series revert the Y value through their converter. With a null
                // series, or any other type, plain data coordinates are kept.
                if (series != null && series.settings.DataType == ChartCashItemSeriesDataType.Relative)
                {
                    points.Add(new[] { ww.PointsConverter.GetDataX(x1 + dx), series.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(dy + y1)) });
                }
                else if (series != null && series.settings.DataType == ChartCashItemSeriesDataType.Log)
                {
                    points.Add(new[] { ww.PointsConverter.GetDataX(x1 + dx), series.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(dy + y1)) });
                }
                else
                {
                    points.Add(new[] { ww.PointsConverter.GetDataX(dx + x1), ww.PointsConverter.GetDataY(dy + y1) });
                }
            }
            return points;
        }
    }
}
