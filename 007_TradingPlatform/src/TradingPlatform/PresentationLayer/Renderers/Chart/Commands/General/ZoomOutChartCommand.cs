/*
 * Zooms a scrollable chart's main window out by one step, with the same repositioning rules as
 * zooming in. A Chart is repositioned by the cursor drift, by ToBegin when sticking to the end, or
 * by passing the new i1 to CheckAndSeti1. An ISeriesZoomableChart goes to SeriesChart.낿 with its
 * middle or hovered-bar anchor and is then redrawn, and other charts are ignored.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class ZoomOutChartCommand : IChartCommand, IDisposable
    {
        private IScrollableChart scrollableChart;
        private readonly bool isMainStep;
        /// <summary>
        /// Forces cursor sticking whatever the chart's ZoomStickType is.
        /// </summary>
        private readonly bool sticktoCurstor;
        public bool Visible
        {
            get
            {
                return scrollableChart != null;
            }
        }
        public bool Enabled
        {
            get
            {
                // A main window that cannot zoom out any further disables the item.
                return scrollableChart.MainWindow.CanZoomOut;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤냱();
            }
        }
        public ZoomOutChartCommand(IScrollableChart scrollableChart, bool isMainStep, bool sticktoCurstor = false)
        {
            this.scrollableChart = scrollableChart;
            this.isMainStep = isMainStep;
            this.sticktoCurstor = sticktoCurstor;
        }
        public void Execute()
        {
            Chart chart = scrollableChart as Chart;
            ISeriesZoomableChart iSeriesZoomableChart;
            if (chart == null)
            {
                iSeriesZoomableChart = (scrollableChart as ISeriesZoomableChart);
                if (iSeriesZoomableChart == null)
                {
                    return;
                }
            }
            else
            {
                chart.MainWindow.ZoomOut(isMainStep);
                int num = chart.MainWindow.i1;
                // Sticking needs either Cursor mode or the caller's flag, plus a recorded mouse
                // move and a hovered bar index other than -1.
                if ((chart.ZoomStickType == ChartZoomStickType.Cursor || sticktoCurstor) && chart.lastMouseMoveArgs != null && chart.HoverBarIndexValue != -1.0)
                {
                    double barIndexByScreenX = chart.MainWindow.PointsConverter.GetBarIndexByScreenX(chart.lastMouseMoveArgs.X);
                    // For example, if after zooming out the cursor's X maps to bar 90 while the
                    // hovered bar was 100, the truncated difference is -10, so num rises by 10.
                    num -= (int)barIndexByScreenX - (int)chart.HoverBarIndexValue;
                    chart.CheckAndSeti1(num);
                    return;
                }
                if (chart.MainWindow.StickToEnd)
                {
                    chart.ToBegin();
                    return;
                }
                chart.CheckAndSeti1(num);
                return;
            }
            int oldI = scrollableChart.MainWindow.i1;
            double oldIm = scrollableChart.MainWindow.im;
            // Default anchor, computed before zooming: i1 minus half of im; for example, i1 300
            // and im 80 give 260.
            double num2 = scrollableChart.MainWindow.i1 - scrollableChart.MainWindow.im * 0.5;
            // Coarse steps always keep the default anchor; only fine steps can anchor on the
            // hovered bar.
            if (!isMainStep && iSeriesZoomableChart.ZoomingType == SeriesChartZoomingType.SaveHoveredBar && iSeriesZoomableChart.LastMousePosition.HasValue)
            {
                num2 = scrollableChart.MainWindow.PointsConverter.GetBarIndex(scrollableChart.MainWindow.PointsConverter.GetDataX(iSeriesZoomableChart.LastMousePosition.Value.X));
            }
            scrollableChart.MainWindow.ZoomOut(isMainStep);
            SeriesChartZoomingType zoomingType = iSeriesZoomableChart.ZoomingType;
            // Under any other zooming type the window is left where ZoomOut put it and is only
            // redrawn.
            if (zoomingType == SeriesChartZoomingType.SaveMiddle || zoomingType == SeriesChartZoomingType.SaveHoveredBar)
            {
                SeriesChart.낿(scrollableChart, num2, oldI, oldIm, scrollableChart.MainWindow.im);
            }
            (scrollableChart as ChartBase)?.RedrawBuffer();
        }
        public void Dispose()
        {
            scrollableChart = null;
        }
    }
}
