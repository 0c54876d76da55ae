/*
 * Marks bars with vertical lines at the X of each stored point and ignores Y for drawing, hit
 * tests and handles. Draw spans the clip bounds, selection draws full-height highlighted lines,
 * and hit testing and handle search use a 9-pixel horizontal tolerance over the first PointLevel
 * points. FindExtremums scans a range of bar indexes for local highs and lows over a window of
 * factorialDimension bars and returns each one with its begin time. The mouse-up and mouse-down
 * overrides are empty, so the base handlers do not run.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer.Chart;
    using 난;
    using 낼;

    public class BarBasedToolView : ToolView
    {
        public BarBasedToolView(DataCacheTool tool) : base(tool)
        {
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                // Only points 0 and 1 are drawn, each as a vertical line in PenRay across the clip
                // bounds. Any exception is swallowed, so a failed frame just leaves the tool out.
                gr.DrawLine(dataCacheTool.PenRay, (float)screenPoints[0][0], gr.ClipBounds.Top, (float)screenPoints[0][0], gr.ClipBounds.Bottom);
                gr.DrawLine(dataCacheTool.PenRay, (float)screenPoints[1][0], gr.ClipBounds.Top, (float)screenPoints[1][0], gr.ClipBounds.Bottom);
                base.Draw(gr, ww, param);
            }
            catch
            {
            }
        }

        public override bool IsSelectCheck(int x, int y, System.Drawing.Rectangle screenRect)
        {
            int pointLevel = dataCacheTool.PointLevel;
            for (int i = 0; i < pointLevel; i++)
            {
                float num = (float)screenPoints[i][0] - 9f;
                float num2 = (float)screenPoints[i][0] + 9f;
                // Inclusive check, so a pointer exactly 9 pixels from a point's X still counts as
                // a hit.
                if (x >= (double)num && x <= (double)num2)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Grabbing a handle makes it the active point and returns true. A hit on the billet only
        /// records the pointer, marks the tool selected and returns false.
        /// </summary>
        public override bool ProcessActivate(int x, int y, System.Drawing.Rectangle windowRect)
        {
            int num = FindSelectedPoint(x, y);
            if (num > -1)
            {
                this.movement.ActivePointIndex = num;
                return true;
            }
            if (BilletIsSelectCheck(x, y))
            {
                this.movement.PrevX = x;
                this.movement.PrevY = y;
                this.movement.PrevScreenPoints = null;
                this.selection.CurrentState = SelectionState.Selected;
            }
            return false;
        }

        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (base.AllowSelection())
            {
                int pointLevel = dataCacheTool.PointLevel;
                for (int i = 0; i < pointLevel; i++)
                {
                    DrawPoint(gr, ww, screenPoints[i][0], screenPoints[i][1], false);
                }
            }
        }

        /// <summary>
        /// y is ignored, and each handle is a highlighted line over the full height of the client
        /// area.
        /// </summary>
        protected override void DrawPoint(Graphics gr, ChartWindow ww, int x, int y, bool highlight = false)
        {
            Rectangle clientRectangle = ww.ClientRectangle;
            base.DrawSelectedLine(gr, ww, x, clientRectangle.Top, x, clientRectangle.Bottom);
        }

        protected override int FindSelectedPoint(int x, int y)
        {
            int pointLevel = dataCacheTool.PointLevel;
            for (int i = 0; i < pointLevel; i++)
            {
                int[] array = screenPoints[i];
                // Strict bounds, so handle search accepts at most 8 pixels, one less than
                // IsSelectCheck.
                if (array[0] - x < 9 && array[0] - x > -9)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// For each bar index from indexBegin + half up to indexEnd - 1 that exists exactly in the
        /// series, walks outward one bar at a time on both sides, up to half =
        /// floor(factorialDimension / 2). flag stays true while each outward step is strictly lower
        /// on both sides, marking a peak, and flag2 while each is strictly higher, marking a
        /// trough. The first broken step clears both. Example: with half 2, prices 1,3,5,3,1
        /// centred on the bar give a peak. With half 0 the inner loop never runs, so every existing
        /// bar is returned.
        /// </summary>
        public List<Extremum> FindExtremums(int indexBegin, int indexEnd, int factorialDimension, ChartCashItemSeries mainCashItemSeries, int priceIndex, ChartRendererDrawingAdvancedParams param)
        {
            // The data type comes from the chart's settings, while the converters come from
            // mainCashItemSeries.
            ChartCashItemSeriesDataType dataType = param.EvnorixChart.cashItemSeriesSettings.DataType;
            List<Extremum> list = new List<Extremum>();
            int num = indexBegin + (int)Math.Floor(factorialDimension / 2.0);
            while (num < indexEnd)
            {
                if (mainCashItemSeries.GetIndex(num, ChartCashItemSeriesGetIndexType.Exactly) >= 0)
                {
                    bool flag = true;
                    bool flag2 = true;
                    int num2 = num - 1;
                    int num3 = num + 1;
                    double value = mainCashItemSeries.GetValue(num, priceIndex);
                    double value2 = mainCashItemSeries.GetValue(num, priceIndex);
                    while (num2 >= num - (int)Math.Floor(factorialDimension / 2.0) && num3 <= num + (int)Math.Floor(factorialDimension / 2.0) && (flag || flag2))
                    {
                        double value3 = mainCashItemSeries.GetValue(num2, priceIndex);//previous
                        double value4 = mainCashItemSeries.GetValue(num3, priceIndex);//Next

                        if (value3 < value && value4 < value2 && flag != false)
                        {
                            flag = true;
                            flag2 = false;
                        }
                        else if (value3 > value && value4 > value2 && flag2 != false)
                        {
                            flag2 = true;
                            flag = false;
                        }
                        else
                        {
                            flag = false;
                            flag2 = false;
                        }
                        value = value3;
                        value2 = value4;
                        num2--;
                        num3++;
                    }
                    if (flag || flag2)
                    {
                        double num4 = 0.0;
                        // num4 stays 0 for any data type other than the three listed.
                        switch (dataType)
                        {
                            case ChartCashItemSeriesDataType.Absolute:
                                num4 = mainCashItemSeries.GetValue(num, priceIndex);
                                break;
                            case ChartCashItemSeriesDataType.Relative:
                                num4 = mainCashItemSeries.settings.relativeDataConverter.Revert(mainCashItemSeries.GetValue(num, priceIndex));
                                break;
                            case ChartCashItemSeriesDataType.Log:
                                num4 = mainCashItemSeries.settings.logDataConverter.Revert(mainCashItemSeries.GetValue(num, priceIndex));
                                break;
                        }


                        long begin = 0L;
                        long end = 0L;
                        mainCashItemSeries.GetTime(num, ref begin, ref end);
                        // Only the bar's begin time is kept, and flag2 (trough) is passed as the
                        // last argument.
                        list.Add(new Extremum(num, num4, begin, flag2));
                    }
                }
                num++;
            }
            return list;
        }

        internal override void HandleMouseUp(ChartMouseNativeEventArgs args)
        {
        }

        internal override void HandleMouseDown(ChartMouseNativeEventArgs args)
        {
        }
    }
}
