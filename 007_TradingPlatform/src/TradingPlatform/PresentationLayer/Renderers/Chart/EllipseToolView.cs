/*
 * Draws an ellipse from four points. Points 0 and 1 span the major axis, and points 2 and 3 are
 * the minor-axis endpoints, which also set the minor radius. Sampled curve points are stored after
 * PointLevel in data coordinates. UpdateAdditionalPoints rebuilds the axis endpoints and curve
 * points from screen positions through CalculateEllipsePoints. Draw renders the stored curve, or a
 * plain segment when point 2 lies on the major-axis line. During a drag on a fillable tool, a live
 * preview from the current screen points is drawn as well. savedMinorRadius carries the minor
 * radius across updates that would otherwise produce none.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;

    public class EllipseToolView : BaseCurveToolView
    {
        /// <summary>
        /// Set by ProcessMoveStart when a major-axis point (0 or 1) is grabbed, and reset after the
        /// next UpdateAdditionalPoints.
        /// </summary>
        private bool isAxisPointMoving;
        /// <summary>
        /// Last non-zero minor radius in screen pixels, reused for the axis endpoints when the
        /// freshly computed radius is zero.
        /// </summary>
        private double savedMinorRadius;

        /// <summary>
        /// User friendly tool name
        /// </summary>
        public override string Title => g.qf.냴냧();

        public EllipseToolView(DataCacheTool tool)
            : base(tool)
        {
        }

        /// <summary>
        /// Drawe tools by drawing its curves
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="ww"></param>
        /// <param name="param"></param>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // If point 2 is within 1 px of the major-axis line, the ellipse is flat, so only the
            // segment between points 0 and 1 is drawn. The base drawing runs after the shape in
            // both cases.
            if (ChartMath.CalcDistanceFromPointToLine(screenPoints[0], screenPoints[1], screenPoints[2][0], screenPoints[2][1]) < 1)
            {
                gr.DrawLine(dataCacheTool.Pen, this.screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1]);
            }
            else
            {
                this.DrawEllipse(gr, ww);
            }

            base.Draw(gr, ww, param);
        }

        private void DrawEllipse(Graphics gr, ChartWindow ww)
        {
            try
            {
                PointF[] curve;
                // A preview is drawn only while a point is actively dragged on a fillable tool.
                if (movement.ActivePointIndex >= 0 && dataCacheTool is FillableDataCacheTool && movement.IsMoving)
                {
                    // Passing false for saveRadius and useSavedRadius keeps the preview from
                    // changing savedMinorRadius, and it uses the live minor radius.
                    var previewPoints = CalculateEllipsePoints(ww, out var firstAxisPoint, out var secondAxisPoint, movement.ActivePointIndex, false, false);
                    var firstAxisScreen = new Point((int)ww.PointsConverter.GetScreenX(firstAxisPoint[0]), (int)ww.PointsConverter.GetScreenY(firstAxisPoint[1]));
                    var secondAxisScreen = new Point((int)ww.PointsConverter.GetScreenX(secondAxisPoint[0]), (int)ww.PointsConverter.GetScreenY(secondAxisPoint[1]));

                    // The preview is drawn only when a computed axis endpoint is more than 2 px
                    // from screen point 2 on either axis, that is, when the stored curve no longer
                    // matches the drag.
                    if (Math.Abs(firstAxisScreen.X - screenPoints[2][0]) > 2 || Math.Abs(firstAxisScreen.Y - screenPoints[2][1]) > 2 || Math.Abs(secondAxisScreen.Y - screenPoints[2][1]) > 2 || Math.Abs(secondAxisScreen.X - screenPoints[2][0]) > 2)
                    {
                        var previewScreenPoints = new List<Point>();

                        for (int i = 0; i < previewPoints.Count; i++)
                        {
                            previewScreenPoints.Add(new Point((int)ww.PointsConverter.GetScreenX(previewPoints[i][0]), (int)ww.PointsConverter.GetScreenY(previewPoints[i][1])));
                        }

                        DrawPoint(gr, ww, firstAxisScreen.X, firstAxisScreen.Y, false);
                        DrawPoint(gr, ww, secondAxisScreen.X, secondAxisScreen.Y, false);
                        var pen = dataCacheTool.Pen;

                        if (previewScreenPoints.Count > 4)
                        {
                            // Drawing is skipped whenever the first stored curve point has a
                            // coordinate at or beyond ±999999999.9999999.
                            if (!(lastCurvePoints[0].X >= 999999999.9999999) && !(lastCurvePoints[0].Y >= 999999999.9999999) && !(lastCurvePoints[0].X <= -999999999.9999999) && !(lastCurvePoints[0].Y <= -999999999.9999999))
                            {
                                DrawingHelper.DrawLines(gr, pen, previewScreenPoints.ToArray(), ww.Rectangle);

                                if (dataCacheTool is FillableDataCacheTool fillableTool && fillableTool.fill)
                                {
                                    Brush fillBrush = fillableTool.FillBrush;
                                    DrawingHelper.FillPolygon(gr, fillBrush, previewScreenPoints.ToArray(), ww.Rectangle);
                                }
                            }
                        }
                    }
                }

                // The stored curve is drawn after any preview, so both appear during a drag.
                curve = lastCurvePoints.ToArray();

                if (curve.Length > 2)
                {
                    if (!(lastCurvePoints[0].X >= 999999999.9999999) && !(lastCurvePoints[0].Y >= 999999999.9999999) && !(lastCurvePoints[0].X <= -999999999.9999999) && !(lastCurvePoints[0].Y <= -999999999.9999999))
                    {
                        DrawingHelper.DrawCurve(gr, dataCacheTool.Pen, curve, ww.Rectangle);
                        FillableDataCacheTool fillable = (FillableDataCacheTool) dataCacheTool;
                        if (fillable.fill)
                        {
                            DrawingHelper.FillClosedCurve(gr, fillable.FillBrush, curve, ww.Rectangle);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged rather than thrown, so a failing frame leaves the ellipse
                // undrawn without stopping the render.
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Prepares data for move start (moving tool to another place) - starting point
        /// </summary>
        public override void ProcessMoveStart()
        {
            base.ProcessMoveStart();
            if (movement.ActivePointIndex == 0 || movement.ActivePointIndex == 1)
            {
                this.isAxisPointMoving = true;
            }
        }

        /// <summary>
        /// Recalculates the axis points and the curve points of the ellipse
        /// </summary>
        /// <param name="ww"></param>
        /// <param name="pointNo"></param>
        /// <param name="cashItemSeries"></param>
        internal override void UpdateAdditionalPoints(ChartWindow ww, int pointNo, ChartCashItemSeries cashItemSeries = null)
        {
            try
            {
                this.UpdateScreenPointsALL(ww, cashItemSeries, true);
                // The radius is saved when a minor-axis point (2 or 3), the whole tool (-1) or a
                // major-axis point moves. The saved radius is used except when a major-axis point
                // moves. For example, dragging point 2 onto the centre gives a zero radius, so the
                // saved one is kept and reused.
                var saveRadius = pointNo == 3 || pointNo == 2 || pointNo == -1 || this.isAxisPointMoving;
                var ellipsePoints = this.CalculateEllipsePoints(ww, out var firstAxisPoint, out var secondAxisPoint, pointNo, saveRadius, !this.isAxisPointMoving, cashItemSeries);
                var points = dataCacheTool.CopyPoints();
                // Points 2 and 3 are replaced by the computed endpoints, which keeps them
                // symmetric about the centre and perpendicular to the major axis.
                points[2] = firstAxisPoint;
                points[3] = secondAxisPoint;

                // Curve samples are written starting at index PointLevel.
                for (int i = 0; i < ellipsePoints.Count && points.Length > 3 + i; i++)
                {
                    points[dataCacheTool.PointLevel + i] = ellipsePoints[i];
                }

                dataCacheTool.Points = points;
                this.isAxisPointMoving = false;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private List<double[]> CalculateEllipsePoints(ChartWindow ww, out double[] firstAxisPoint, out double[] secondAxisPoint, int movingPoint, bool saveRadius, bool useSavedRadius, ChartCashItemSeries series = null)
        {
            firstAxisPoint = new double[2];
            secondAxisPoint = new double[2];

            var curvePoints = new List<double[]>();
            var leftPoint = new Point(screenPoints[0][0], screenPoints[0][1]);
            var rightPoint = new Point(screenPoints[1][0], screenPoints[1][1]);

            // The points are ordered by x, so deltaX is never negative.
            if (screenPoints[1][0] < screenPoints[0][0])
            {
                leftPoint.X = screenPoints[1][0];
                leftPoint.Y = screenPoints[1][1];
                rightPoint.X = screenPoints[0][0];
                rightPoint.Y = screenPoints[0][1];
            }

            double deltaY = rightPoint.Y - leftPoint.Y;
            double deltaX = rightPoint.X - leftPoint.X;

            // Coincident major-axis points give an empty curve and leave both axis points as zero
            // arrays.
            if (deltaY == 0 && deltaX == 0)
            {
                return curvePoints;
            }

            // The sums are ints, so integer division truncates the centre; for example, (3+6)/2
            // gives 4.
            double centerX = (rightPoint.X + leftPoint.X) / 2;
            double centerY = (rightPoint.Y + leftPoint.Y) / 2;
            // A vertical axis (deltaX 0) divides by zero, giving ±infinity and an angle of ±π/2.
            var angle = Math.Atan(deltaY / Math.Abs(deltaX));

            if (deltaX < 0)
            {
                angle += Math.PI / 2;
            }

            // Half the distance between points 0 and 1; for example, (0,0) and (200,0) give centre
            // (100,0), angle 0 and radius 100.
            var majorRadius = Math.Sqrt(deltaX * deltaX + deltaY * deltaY) / 2;
            var theta = 0d;
            var minorRadius = 0d;

            double dx;
            double dy;
            if (movingPoint != 3)
            {
                // Screen Y grows downward, so dy is flipped to make upward positive.
                dx = screenPoints[2][0] - centerX;
                dy = centerY - screenPoints[2][1];
            }
            else
            {
                dx = screenPoints[3][0] - centerX;
                dy = centerY - screenPoints[3][1];
            }

            if (dx != 0 || dy != 0)
            {
                theta = Math.Atan(dy / Math.Abs(dx));
                // Signed perpendicular distance of the guiding point from the major axis. For
                // example, with angle 0, a point at screen (100,-50) gives dx 0 and dy 50, so
                // theta is π/2 and the minor radius is 50.
                minorRadius = Math.Sqrt(dx * dx + dy * dy) * Math.Sin(dx > 0 ? theta + angle : theta - angle);
            }
            else
            {
                minorRadius = 0;
            }

            if (dataCacheTool.AdditionalPointsCount != 0)
            {
                // The step divides about 2π (6.28) by AdditionalPointsCount, giving roughly that
                // many samples.
                var step = 6.28 / dataCacheTool.AdditionalPointsCount;

                for (theta = 0; theta < 6.28; theta += step)
                {
                    // Rotated parametric ellipse: the major radius runs along angle and the minor
                    // radius perpendicular to it.
                    var offsetX = majorRadius * Math.Cos(theta) * Math.Cos(angle) - minorRadius * Math.Sin(theta) * Math.Sin(angle);
                    var offsetY = minorRadius * Math.Cos(angle) * Math.Sin(theta) + majorRadius * Math.Cos(theta) * Math.Sin(angle);
                    // For Relative and Log series, screen Y is converted to chart data and then
                    // reverted to the series' raw values.
                    if (series != null && series.settings.DataType == ChartCashItemSeriesDataType.Relative)
                    {
                        curvePoints.Add(new double[] { ww.PointsConverter.GetDataX(offsetX + centerX), series.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(centerY + offsetY)) });
                    }
                    else if (series != null && series.settings.DataType == ChartCashItemSeriesDataType.Log)
                    {
                        curvePoints.Add(new double[] { ww.PointsConverter.GetDataX(offsetX + centerX), series.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(centerY + offsetY)) });
                    }
                    else
                    {
                        curvePoints.Add(new double[] { ww.PointsConverter.GetDataX(offsetX + centerX), ww.PointsConverter.GetDataY(centerY + offsetY) });
                    }
                }
            }

            if (saveRadius && minorRadius != 0)
            {
                this.savedMinorRadius = minorRadius;
            }

            dy = useSavedRadius ? this.savedMinorRadius : minorRadius;
            // At theta −π/2 the endpoint is centre + r·(sin angle, −cos angle). With angle 0,
            // centre (100,0) and r 50, that gives (100,-50), and the mirror through the centre
            // gives (100,50).
            theta = -Math.PI / 2;
            var axisX = centerX + majorRadius * Math.Cos(theta) * Math.Cos(angle) - dy * Math.Sin(theta) * Math.Sin(angle);
            var axisY = centerY + dy * Math.Cos(angle) * Math.Sin(theta) + majorRadius * Math.Cos(theta) * Math.Sin(angle);
            firstAxisPoint[0] = ww.PointsConverter.GetDataX(axisX);
            secondAxisPoint[0] = ww.PointsConverter.GetDataX(axisX + (centerX - axisX) * 2);

            if (series != null && series.settings.DataType == ChartCashItemSeriesDataType.Relative)
            {
                firstAxisPoint[1] = series.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(axisY));
                secondAxisPoint[1] = series.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(axisY + (centerY - axisY) * 2));
            }
            else if (series != null && series.settings.DataType == ChartCashItemSeriesDataType.Log)
            {
                firstAxisPoint[1] = series.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(axisY));
                secondAxisPoint[1] = series.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(axisY + (centerY - axisY) * 2));
            }
            else
            {
                firstAxisPoint[1] = ww.PointsConverter.GetDataY(axisY);
                secondAxisPoint[1] = ww.PointsConverter.GetDataY(axisY + (centerY - axisY) * 2);
            }

            return curvePoints;
        }

        /// <summary>
        /// Prepares data for drawing in IsSelected mode - you don't need to override this function in most cases
        /// </summary>
        /// <param name="gr">Graphics for drawing</param>
        /// <param name="ww">ChartWindow where is tool rendered</param>
        /// <param name="param"></param>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // All points are drawn first; the halo pen then traces the stored curve only when
            // selection is allowed.
            DrawAllPoints(gr, ww);

            if (AllowSelection())
            {
                PointF[] p = lastCurvePoints.ToArray();
                DrawingHelper.DrawCurve(gr, dataCacheTool.PenHalo, p, ww.Rectangle);
            }
        }
    }
}
