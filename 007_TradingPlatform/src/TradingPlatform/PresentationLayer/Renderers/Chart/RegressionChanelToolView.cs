/*
 * Draws a linear regression channel between the two anchor points of a chart tool. It shows a
 * middle fitted line, upper and lower lines offset by Sigma times the tool's deviations, and
 * filled bands between them. Draw refits only when the cache tool's needRecalculate flag is set,
 * and ProcessMoveFinish and OnFinishCreationTool raise that flag after the user moves or places
 * the tool. CalculateCoefficients collects the bars lying between the anchors and fits a line
 * through their prices. It then moves the anchors onto the fitted line's end values and the first
 * and last bar times before screen points are refreshed.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class RegressionChanelToolView : ToolView
    {
        public override string Title => g.qf.낗냏();

        public RegressionChanelToolView(DataCacheTool tool) : base(tool)
        {
        }

        protected void CalculateCoefficients(ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            var rcDCT = this.dataCacheTool as RegressionChanelDataCacheTool;
            if (rcDCT == null)
                return;
            // The flag is cleared before anything can fail, so an empty or failed fit is not
            // retried on every frame until the tool is moved again. coef is reset so that Draw
            // skips the channel if the regression returns null.
            rcDCT.needRecalculate = false;
            rcDCT.coef = null;

            // Anchors can be placed in either order, so min/max gives the covered time range
            // whichever point ends up on the left.
            var leftX = Math.Min(rcDCT.Points[0][0], rcDCT.Points[1][0]);
            var rigthX = Math.Max(rcDCT.Points[0][0], rcDCT.Points[1][0]);

            // Ceiling on the left and Floor on the right keep only whole bars inside the range.
            // For example, fractional indices 3.4 and 7.8 give bars 4 through 7.
            var leftNo = (int)Math.Ceiling(ww.PointsConverter.GetBarIndex(leftX));
            var rightNo = (int)Math.Floor(ww.PointsConverter.GetBarIndex(rigthX));

            var no = 0;
            var vals = new List<double[]>();

            var series = (ChartCashItemSeries)param.MainPriceRenderer.Series;
            var type = param.EvnorixChart.cashItemSeriesSettings.DataType;

            for (var i = leftNo; i <= rightNo; i++)
            {
                // Indices with no exact entry in the series are skipped. The sample number
                // therefore counts only real bars and stays consecutive (1, 2, 3, ...) across
                // gaps.
                if (series.GetIndex(i, ChartCashItemSeriesGetIndexType.Exactly) >= 0)
                {
                    // Each sample is [position starting at 1, price, bar time]. The fit uses only
                    // position and price; the time is kept to snap the anchors onto real bars
                    // afterwards.
                    var val = new double[3];
                    val[0] = no + 1;
                    // Relative and log prices are reverted to raw values so the fit happens in
                    // price space, and Draw converts them back with Calculate. For any other data
                    // type val[1] stays 0.
                    switch (type)
                    {
                        case ChartCashItemSeriesDataType.Absolute:
                            val[1] = series.GetValue(i, (int)rcDCT.PriceType);
                            break;

                        case ChartCashItemSeriesDataType.Relative:
                            val[1] = series.settings.relativeDataConverter.Revert(series.GetValue(i, (int)rcDCT.PriceType));
                            break;

                        case ChartCashItemSeriesDataType.Log:
                            val[1] = series.settings.logDataConverter.Revert(series.GetValue(i, (int)rcDCT.PriceType));
                            break;
                    }
                    long value1 = 0;
                    long value2 = 0;
                    // Only the first time component returned by GetTime is stored; value2 is
                    // discarded.
                    series.GetTime(i, ref value1, ref value2);
                    val[2] = value1;
                    vals.Add(val);
                    no++;
                }
            }

            rcDCT.coef = ChartUtils.CalculateLinearRegression(vals.ToArray());
            if (rcDCT.coef != null)
            {
                // update points
                var curXLeft = rcDCT.Points[0][0] < rcDCT.Points[1][0] ? vals[0][0] : vals[vals.Count - 1][0];
                var curXRight = rcDCT.Points[0][0] < rcDCT.Points[1][0] ? vals[vals.Count - 1][0] : vals[0][0];
                // Each anchor's Y becomes the fitted value at the first or last sample, depending
                // on which anchor was leftmost. For example, with A = 0.5, B = 10 and five
                // samples, the left anchor gets 10.5 and the right gets 12.5.
                rcDCT.Points[0][1] = rcDCT.coef.A * curXLeft + rcDCT.coef.B;
                rcDCT.Points[1][1] = rcDCT.coef.A * curXRight + rcDCT.coef.B;
                // Anchor X values are moved to the times of the first and last collected bars, so
                // the channel spans exactly the bars that were fitted.
                rcDCT.Points[0][0] = rcDCT.Points[0][0] < rcDCT.Points[1][0] ? vals[0][2] : vals[vals.Count - 1][2];
                rcDCT.Points[1][0] = rcDCT.Points[0][0] < rcDCT.Points[1][0] ? vals[vals.Count - 1][2] : vals[0][2];

                // Screen points are refreshed from the new anchor data so that Draw, which called
                // this method, uses the snapped positions in the same frame.
                this.UpdateScreenPoints(ww, series);
            }
        }

        /// <summary>
        /// Six points are built. 0/1 are the upper line, 2/3 the middle line and 4/5 the lower
        /// line. Each pair uses the two anchors' screen X, and Y is the anchor price plus Sigma
        /// times a deviation. LowerDeviation is added, so its sign decides which side of the middle
        /// line the lower line falls on.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            var rcDCT = this.dataCacheTool as RegressionChanelDataCacheTool;
            if (rcDCT != null)
            {
                if (rcDCT.needRecalculate)
                {
                    this.CalculateCoefficients(ww, param);
                    // Listeners are notified because the recalculation has just rewritten the
                    // anchor points.
                    this.FireUpdate();
                }
                if (rcDCT.coef != null)
                {
                    var p = new Point[6];
                    var series = (ChartCashItemSeries)param.MainPriceRenderer.Series;
                    var type = param.EvnorixChart.cashItemSeriesSettings.DataType;

                    switch (type)
                    {
                        case ChartCashItemSeriesDataType.Absolute:
                            p[0] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(rcDCT.Points[0][1] + (rcDCT.coef.Sigma * rcDCT.UpperDeviation)));
                            p[1] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(rcDCT.Points[1][1] + (rcDCT.coef.Sigma * rcDCT.UpperDeviation)));
                            p[2] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(rcDCT.Points[0][1]));
                            p[3] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(rcDCT.Points[1][1]));
                            p[4] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(rcDCT.Points[0][1] + (rcDCT.coef.Sigma * rcDCT.LowerDeviation)));
                            p[5] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(rcDCT.Points[1][1] + (rcDCT.coef.Sigma * rcDCT.LowerDeviation)));
                            break;

                        case ChartCashItemSeriesDataType.Relative:
                            // Relative: the price-space value is converted back into the series'
                            // display scale before mapping to a screen Y, mirroring the Revert
                            // done during fitting.
                            p[0] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(rcDCT.Points[0][1] + (rcDCT.coef.Sigma * rcDCT.UpperDeviation))));
                            p[1] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(rcDCT.Points[1][1] + (rcDCT.coef.Sigma * rcDCT.UpperDeviation))));
                            p[2] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(rcDCT.Points[0][1])));
                            p[3] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(rcDCT.Points[1][1])));
                            p[4] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(rcDCT.Points[0][1] + (rcDCT.coef.Sigma * rcDCT.LowerDeviation))));
                            p[5] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(series.settings.relativeDataConverter.Calculate(rcDCT.Points[1][1] + (rcDCT.coef.Sigma * rcDCT.LowerDeviation))));
                            break;

                        case ChartCashItemSeriesDataType.Log:
                            p[0] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(rcDCT.Points[0][1] + (rcDCT.coef.Sigma * rcDCT.UpperDeviation))));
                            p[1] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(rcDCT.Points[1][1] + (rcDCT.coef.Sigma * rcDCT.UpperDeviation))));
                            p[2] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(rcDCT.Points[0][1])));
                            p[3] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(rcDCT.Points[1][1])));
                            p[4] = new Point(screenPoints[0][0], (int)ww.PointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(rcDCT.Points[0][1] + (rcDCT.coef.Sigma * rcDCT.LowerDeviation))));
                            p[5] = new Point(screenPoints[1][0], (int)ww.PointsConverter.GetScreenY(series.settings.logDataConverter.Calculate(rcDCT.Points[1][1] + (rcDCT.coef.Sigma * rcDCT.LowerDeviation))));
                            break;
                    }

                    // The middle line uses the tool's own pen, while the upper and lower lines
                    // have their own pens.
                    gr.DrawLine(this.dataCacheTool.Pen, p[2], p[3]);

                    gr.DrawLine(rcDCT.UpLinePen, p[0], p[1]);
                    gr.DrawLine(rcDCT.DownLinePen, p[4], p[5]);

                    // Vertices are listed as p0, p1, p3, p2 so the polygon runs around the band
                    // without its edges crossing.
                    gr.FillPolygon(rcDCT.UpBrush, new Point[] { p[0], p[1], p[3], p[2] });
                    gr.FillPolygon(rcDCT.DownBrush, new Point[] { p[2], p[3], p[5], p[4] });

                }
            }
            // The straight line between the two anchor screen points is drawn even when no fit
            // exists. The tool therefore stays visible while being placed or when its range
            // contains no bars.
            gr.DrawLine(this.dataCacheTool.Pen, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1]);

            base.Draw(gr, ww, param);
        }

        public override void ProcessMoveFinish()
        {
            base.ProcessMoveFinish();
            var rcDCT = this.dataCacheTool as RegressionChanelDataCacheTool;
            // The next Draw refits the channel using the moved anchors.
            rcDCT.needRecalculate = true;
        }

        public override void OnFinishCreationTool()
        {
            base.OnFinishCreationTool();
            var rcDCT = this.dataCacheTool as RegressionChanelDataCacheTool;
            // The first Draw after placement computes the channel.
            rcDCT.needRecalculate = true;
        }
    }
}
