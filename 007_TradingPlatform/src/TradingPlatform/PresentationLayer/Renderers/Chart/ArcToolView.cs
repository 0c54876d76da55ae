/*
 * Draws a three-point arc in which points 0 and 1 are the chord ends and point 2 is a handle that
 * sets how far the arc bulges from the chord. UpdateAdditionalPoints calls CalculateArcPoints to
 * sample half of a rotated ellipse around the chord midpoint. It stores those samples after
 * PointLevel in the tool's points and rewrites point 2 to the computed apex. Draw uses
 * lastCurvePoints, the screen form of the samples kept by BaseCurveToolView, and adds a live
 * preview while a fillable tool is being moved. The bulge is kept in savedArcHeight, and
 * ProcessMoveStart raises isBasePointMoving before the update that reads it.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer;

    public class ArcToolView : BaseCurveToolView
    {
        /// <summary>
        /// Set by ProcessMoveStart when point 0 or 1 is grabbed. The next UpdateAdditionalPoints
        /// uses it and then clears it.
        /// </summary>
        private bool isBasePointMoving;
        /// <summary>
        /// Signed bulge in screen pixels from the last update that stored one. It is used instead
        /// of the live value when useStoredHeight is true.
        /// </summary>
        private double savedArcHeight;

        public override string Title
        {
            get
            {
                return DrawingType.Arc3P.GetDescription(); // was (DrawingType)66
            }
        }

        public ArcToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // When ChartMath reports handle 2 less than 1 from the line through points 0 and 1,
            // the arc is flat and a straight segment is drawn instead.
            if (ChartMath.CalcDistanceFromPointToLine(base.screenPoints[0], base.screenPoints[1], base.screenPoints[2][0], base.screenPoints[2][1]) < 1.0)
            {
                gr.DrawLine(base.dataCacheTool.Pen, base.screenPoints[0][0], base.screenPoints[0][1], base.screenPoints[1][0], base.screenPoints[1][1]);
            }
            else
            {
                this.DrawArcCurve(gr, ww);
            }
            base.Draw(gr, ww, param);
        }

        private void DrawArcCurve(Graphics gr, ChartWindow window)
        {
            try
            {
                // The live preview runs only for a fillable tool that has a selected item and is
                // currently moving.
                if (this.selection.CurrentIndex >= 0 && this.dataCacheTool is FillableDataCacheTool && base.movement.IsMoving)
                {
                    double[] points;
                    // Samples the arc from the current screen points, with storeHeight and
                    // useStoredHeight both false, so savedArcHeight is left untouched.
                    List<double[]> list = this.CalculateArcPoints(window, out points, false, false, null);
                    Point point = new Point((int)window.PointsConverter.GetScreenX(points[0], null), (int)window.PointsConverter.GetScreenY(points[1]));
                    // The preview is drawn only when the computed apex is more than 2 pixels from
                    // handle 2 on either axis.
                    if (Math.Abs((int)(point.X - base.screenPoints[2][0])) > 2 || Math.Abs((int)(point.Y - base.screenPoints[2][1])) > 2)
                    {
                        List<Point> list2 = new List<Point>();
                        for (int i = 0; i < list.Count; i++)
                        {
                            list2.Add(new Point((int)window.PointsConverter.GetScreenX(list[i][0], null), (int)window.PointsConverter.GetScreenY(list[i][1])));
                        }
                        base.DrawPoint(gr, window, point.X, point.Y, false);
                        Pen pen = base.dataCacheTool.Pen;
                        // More than 4 preview points are needed, and the first stored curve point
                        // must lie within ±1e9 screen units.
                        if (list2.Count > 4 && !(this.lastCurvePoints[0].X >= 9.999999999999999E+08) && !(this.lastCurvePoints[0].Y >= 9.999999999999999E+08) && !(this.lastCurvePoints[0].X <= -9.999999999999999E+08) && !(this.lastCurvePoints[0].Y <= -9.999999999999999E+08))
                        {
                            gr.DrawCurve(pen, list2.ToArray());
                            FillableDataCacheTool fillableDataCacheTool = this.dataCacheTool as FillableDataCacheTool;
                            if (fillableDataCacheTool != null && fillableDataCacheTool.fill)
                            {
                                Brush brush = fillableDataCacheTool.FillBrush;
                                난.난낦.낭(gr, brush, list2.ToArray(), window.Rectangle);
                            }
                        }
                    }
                }
                // The stored curve is drawn next, under the same range checks and with at least 3
                // points.
                PointF[] array = this.lastCurvePoints.ToArray();
                if (array.Length > 2 && !(this.lastCurvePoints[0].X >= 9.999999999999999E+08) && !(this.lastCurvePoints[0].Y >= 9.999999999999999E+08) && !(this.lastCurvePoints[0].X <= -9.999999999999999E+08) && !(this.lastCurvePoints[0].Y <= -9.999999999999999E+08))
                {
                    gr.DrawCurve(base.dataCacheTool.Pen, array);
                    FillableDataCacheTool fillableDataCacheTool2 = this.dataCacheTool as FillableDataCacheTool;
                    if (fillableDataCacheTool2.fill)
                    {
                        난.난낦.낿(gr, fillableDataCacheTool2.FillBrush, array, window.Rectangle);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged at Trace level, and the frame keeps whatever was already
                // drawn.
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Trace, null);
            }
        }

        public override void ProcessMoveStart()
        {
            base.ProcessMoveStart();
            if (base.movement.ActivePointIndex == 0 || base.movement.ActivePointIndex == 1)
            {
                this.isBasePointMoving = true;
            }
        }

        internal override void UpdateAdditionalPoints(ChartWindow window, int pointIndex, ChartCashItemSeries cashItemSeries = null)
        {
            try
            {
                // Screen points are refreshed first because CalculateArcPoints reads screenPoints.
                base.UpdateScreenPointsALL(window, cashItemSeries, true);
                double[] middlePoint;
                // The height is stored when handle 2 moves, on a forced rebuild (-1) or at the
                // start of an end-point drag. The stored height is reused unless an end-point drag
                // has just begun.
                bool flag = pointIndex == 2 || pointIndex == -1 || this.isBasePointMoving;
                bool flag2 = !this.isBasePointMoving;
                List<double[]> list = this.CalculateArcPoints(window, out middlePoint, flag, flag2, cashItemSeries);
                // The changes go into a copy, and the whole array is assigned back at the end.
                double[][] array = base.dataCacheTool.CopyPoints();
                array[2] = middlePoint;
                for (int i = 0; i < list.Count; i++)
                {
                    // Samples that would fall past the end of the array are dropped, so the array
                    // length caps how many are stored.
                    if (array.Length <= base.dataCacheTool.PointLevel + i)
                    {
                        break;
                    }
                    array[base.dataCacheTool.PointLevel + i] = list[i];
                }
                base.dataCacheTool.Points = array;
                this.isBasePointMoving = false;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Trace, null);
            }
        }

        /// <summary>
        /// Works in screen pixels. The chord ends are ordered left to right, giving the midpoint
        /// (num3,num4), the half-chord num6, the chord slope num5 and the signed height num8 from
        /// handle 2. The ellipse with semi-axes num6 and num8, rotated by num5, is sampled from pi
        /// to 2pi, and each sample is converted to data coordinates. middlePoint is the ellipse
        /// point at -pi/2, the same point as 3pi/2, which is the arc's apex.
        /// </summary>
        private List<double[]> CalculateArcPoints(ChartWindow window, out double[] middlePoint, bool storeHeight, bool useStoredHeight, ChartCashItemSeries cashItemSeries = null)
        {
            middlePoint = new double[2];
            List<double[]> list = new List<double[]>();
            System.Drawing.Point point = new System.Drawing.Point(base.screenPoints[0][0], base.screenPoints[0][1]);
            System.Drawing.Point point2 = new System.Drawing.Point(base.screenPoints[1][0], base.screenPoints[1][1]);
            if (base.screenPoints[1][0] < base.screenPoints[0][0])
            {
                point.X = base.screenPoints[1][0];
                point.Y = base.screenPoints[1][1];
                point2.X = base.screenPoints[0][0];
                point2.Y = base.screenPoints[0][1];
            }
            double num = point2.Y - point.Y;
            double num2 = point2.X - point.X;
            // When the ends coincide, the list is empty and middlePoint stays (0,0).
            if (num == 0.0 && num2 == 0.0)
            {
                return list;
            }
            // Integer division, so an odd sum loses its half pixel.
            double num3 = (point2.X + point.X) / 2;
            double num4 = (point2.Y + point.Y) / 2;
            double num5 = ChartMath.FindSlopeAngleOfLine(base.screenPoints[0], base.screenPoints[1]);
            double num6 = Math.Sqrt(num2 * num2 + num * num) / 2.0;
            double num7 = 0.0;
            double num8 = 0.0;
            // Offset of handle 2 from the midpoint, with Y flipped so that up is positive.
            double num9 = base.screenPoints[2][0] - num3;
            double num10 = num4 - base.screenPoints[2][1];
            if (num9 != 0.0 || num10 != 0.0)
            {
                // Example: with a slope angle of 0 and the handle 40 pixels straight above the
                // midpoint, num9 is 0, Atan of +infinity is pi/2 and num8 is 40.
                num7 = Math.Atan(num10 / Math.Abs(num9));
                num8 = Math.Sqrt((num9 * num9) + (num10 * num10)) * Math.Sin(num9 > 0.0 ? num7 + num5 : num7 - num5);
            }
            else
            {
                num8 = 0.0;
            }
            if (base.dataCacheTool.AdditionalPointsCount != 0)
            {
                // Step size so that AdditionalPointsCount samples span pi to 2pi. For example, 5
                // samples give a step of pi/4. The loop bound sits one step past 2pi, which keeps
                // the sample that lands near 2pi.
                double num11 = Math.PI / (base.dataCacheTool.AdditionalPointsCount - 1);
                num7 = Math.PI;
                while (num7 < 2.0 * Math.PI + num11)
                {
                    double num12 = ((((num6 * System.Math.Cos(num7)) * System.Math.Cos(num5)) - ((num8 * System.Math.Sin(num7)) * System.Math.Sin(num5))));
                    double num13 = ((((num8 * System.Math.Cos(num5)) * System.Math.Sin(num7)) + ((num6 * System.Math.Cos(num7)) * System.Math.Sin(num5))));
                    double num14 = num12 + num3;
                    double num15 = num13 + num4;
                    // For Relative and Log series, the data Y passes through that converter's
                    // Revert. X is converted directly.
                    if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Relative)
                    {
                        list.Add(new double[]
                        {
                            window.PointsConverter.GetDataX(num14),
                            cashItemSeries.settings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(num15))
                        });
                    }
                    else if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Log)
                    {
                        list.Add(new double[]
                        {
                            window.PointsConverter.GetDataX(num14),
                            cashItemSeries.settings.logDataConverter.Revert(window.PointsConverter.GetDataY(num15))
                        });
                    }
                    else
                    {
                        list.Add(new double[]
                        {
                            window.PointsConverter.GetDataX(num14),
                            window.PointsConverter.GetDataY(num15)
                        });
                    }
                    num7 += num11;
                }
            }
            // A zero height is never stored, so a flat arc leaves the previous saved height in
            // place.
            if (storeHeight && num8 != 0.0)
            {
                this.savedArcHeight = num8;
            }
            double num16 = useStoredHeight ? this.savedArcHeight : num8;
            num7 = -Math.PI/2;
            double num17 = num3 + ((((num6 * System.Math.Cos(num7)) * System.Math.Cos(num5)) - ((num16 * System.Math.Sin(num7)) * System.Math.Sin(num5))));
            double num18 = num4 + ((((num16 * System.Math.Cos(num5)) * System.Math.Sin(num7)) + ((num6 * System.Math.Cos(num7)) * System.Math.Sin(num5))));
            middlePoint[0] = window.PointsConverter.GetDataX(num17);
            if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Relative)
            {
                middlePoint[1] = cashItemSeries.settings.relativeDataConverter.Revert(window.PointsConverter.GetDataY(num18));
            }
            else if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Log)
            {
                middlePoint[1] = cashItemSeries.settings.logDataConverter.Revert(window.PointsConverter.GetDataY(num18));
            }
            else
            {
                middlePoint[1] = window.PointsConverter.GetDataY(num18);
            }
            return list;
        }

        /// <summary>
        /// Handles are always drawn. The halo along the stored curve is drawn only when selection
        /// is allowed.
        /// </summary>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            base.DrawAllPoints(gr, ww);
            if (base.AllowSelection())
            {
                PointF[] array = this.lastCurvePoints.ToArray();
                난.난낦.낒(gr, base.dataCacheTool.PenHalo, array, ww.Rectangle);
            }
        }
    }
}
