/*
 * Draws a circle tool defined by a centre point and a point on the circle. UpdateAdditionalPoints
 * samples the circle in screen space, converts each sample to chart data coordinates and stores
 * the samples after the two defining points. The drawing path renders the cached lastCurvePoints
 * as a curve. While the tool is being placed or is selected, the circle is also drawn directly as
 * an ellipse from the screen centre and radius. Exceptions in drawing and in point updates are
 * logged rather than propagated.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using Strings = TradingPlatform.PresentationLayer.Plugins.Strings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CircleToolView : BaseCurveToolView
    {
        /// <summary>
        /// Curves whose first point reaches about 1e9 pixels in either direction on either axis are
        /// not drawn.
        /// </summary>
        private const double MAX_COORDINATE = 9.999999999999999e+08;

        public override string Title => Strings.Circle;

        public CircleToolView(DataCacheTool tool)
            : base(tool)
        {
        }

        //index 0 - Center point, 1 - VertexPointOnCircle 
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                // The circle is drawn before base.Draw, so whatever the base draws lies on top of
                // it.
                DrawVertexCircleAndTriangle(gr, ww, false);
                base.Draw(gr, ww, param);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void DrawVertexCircleAndTriangle(Graphics gr, ChartWindow ww, bool highlight)
        {
            // Nothing is drawn until curve points have been computed.
            if (lastCurvePoints == null)
                return;
            // In the FirstReady and SecondReady states the ellipse comes straight from the screen
            // coordinates, so it does not depend on the stored sample points.
            if ((calculationState == CalculationState.FirstReady || calculationState == CalculationState.SecondReady) && selectionState != SelectionState.None)
            {
                GetBaseCircleVariables(out int centerX, out int centerY, out int vertexX, out int vertexY, out int radius);
                FillableDataCacheTool fDCt = dataCacheTool as FillableDataCacheTool;
                if (fDCt.fill)
                {
                    gr.FillEllipse(fDCt.FillBrush, centerX - radius, centerY - radius, radius * 2, radius * 2);
                }
                gr.DrawEllipse(dataCacheTool.Pen, centerX - radius, centerY - radius, radius * 2, radius * 2);
            }

            PointF[] points = lastCurvePoints.ToArray();

            // The curve needs more than two points, and only its first point is range-checked.
            if (points.Length > 2 && !(lastCurvePoints[0].X >= MAX_COORDINATE || lastCurvePoints[0].Y >= MAX_COORDINATE || lastCurvePoints[0].X <= -MAX_COORDINATE || lastCurvePoints[0].Y <= -MAX_COORDINATE))
            {
                DrawingHelper.DrawCurve(gr, dataCacheTool.Pen, points, ww.ClientRectangle);
                FillableDataCacheTool fDCt = dataCacheTool as FillableDataCacheTool;
                if (fDCt.fill)
                    DrawingHelper.FillPolygon(gr, fDCt.FillBrush, points, ww.ClientRectangle);
            }

            // Highlight adds a halo stroke over the same curve; DrawSelection passes true.
            if (highlight)
                DrawingHelper.DrawCurve(gr, dataCacheTool.PenHalo, points, ww.ClientRectangle);
        }

        internal override void UpdateAdditionalPoints(ChartWindow window, int x, ChartCashItemSeries cashItemSeries = null)
        {
            try
            {
                // Screen points are refreshed first because the circle is computed from
                // screenPoints[0] and screenPoints[1].
                UpdateScreenPointsALL(window, cashItemSeries, true);
                List<double[]> tempPoints = CalculateCirclePointsBase(window, cashItemSeries);
                double[][] points = dataCacheTool.CopyPoints();
                for (int i = 0; i < tempPoints.Count; i++)
                {
                    // Indices 0 and 1 keep the centre and the point on the circle, and samples
                    // fill from index 2. The copied array must therefore hold at least 2 +
                    // tempPoints.Count entries.
                    points[2 + i] = tempPoints[i];
                }
                dataCacheTool.Points = points;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private List<double[]> CalculateCirclePointsBase(ChartWindow window, ChartCashItemSeries cashItemSeries)
        {
            List<double[]> toAdd = new List<double[]>();
            GetBaseCircleVariables(out int centerX, out int centerY, out int vertexX, out int vertexY, out int radius);
            // A zero radius returns no samples, so the stored points after index 1 keep their
            // copied values.
            if (radius == 0)
                return toAdd;
            // With phi fixed at 0 the rotation terms vanish, and each sample is (r cos x, r sin x)
            // around the centre.
            double phi = 0;
            double r = radius;
            double x = 0;
            double y = radius;
            // The step is 6.28 divided by AdditionalPointsCount. With 4, the angles start at 0,
            // 1.57, 3.14 and 4.71, giving offsets near (r, 0), (0, r), (-r, 0) and (0, -r).
            double delta = 6.28 / dataCacheTool.AdditionalPointsCount;
            x = 0;
            while (x < 6.28)
            {
                double rx = r * Math.Cos(x) * Math.Cos(phi) - y * Math.Sin(x) * Math.Sin(phi);
                double ry = y * Math.Cos(phi) * Math.Sin(x) + r * Math.Cos(x) * Math.Sin(phi);
                // For relative and log series, the data Y read from the screen is reverted through
                // the series converter before storage; X is converted the same way for every data
                // type.
                if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Relative)
                    toAdd.Add(new double[] { window.PointsConverter.GetDataX(rx + centerX), cashItemSeries.settings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(centerY + ry)) });
                else if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Log)
                    toAdd.Add(new double[] { window.PointsConverter.GetDataX(rx + centerX), cashItemSeries.settings.logDataConverter.Revert(window.PointsConverter.GetDataY(centerY + ry)) });
                else
                    toAdd.Add(new double[] { window.PointsConverter.GetDataX(rx + centerX), window.PointsConverter.GetDataY(centerY + ry) });
                x = x + delta;
            }

            return toAdd;
        }

        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (AllowSelection())
                DrawVertexCircleAndTriangle(gr, ww, true);
            DrawAllPoints(gr, ww);
        }

        void GetBaseCircleVariables(out int centerX, out int centerY, out int vertexX, out int vertexY, out int radius)
        {
            // The radius is the distance truncated to int: centre (100, 100) and vertex (103, 104)
            // give 5.
            centerX = screenPoints[0][0];
            centerY = screenPoints[0][1];
            vertexX = screenPoints[1][0];
            vertexY = screenPoints[1][1];
            radius = (int)ChartMath.CalcDistanceFromPointToPoint(new Point(centerX, centerY), new Point(vertexX, vertexY));
        }
    }
}
