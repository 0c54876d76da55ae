/*
 * Zooms a scrollable chart's main window in by one step and then repositions it. For a Chart, it
 * either offsets i1 by the cursor drift, calls ToBegin when the window sticks to the end, or
 * passes the new i1 to CheckAndSeti1. Any other chart must implement ISeriesZoomableChart; it is
 * handed with an anchor bar to SeriesChart.낿 and then redrawn. Charts of neither kind are ignored.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General
{
    public class ZoomInChartCommand : IChartCommand, IDisposable
    {
        private IScrollableChart scrollableChart;
        private readonly bool isMainStep;
        private readonly bool stickToCursor;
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
                return scrollableChart.MainWindow.CanZoomIn;
            }
        }
        public string VisualName
        {
            get
            {
                return g.qf.낤냁();
            }
        }
        public ZoomInChartCommand(IScrollableChart scrollableChart, bool isMainStep, bool stickToCursor = false)
        {
            this.scrollableChart = scrollableChart;
            this.isMainStep = isMainStep;
            this.stickToCursor = stickToCursor;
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
                chart.MainWindow.ZoomIn(isMainStep);
                int num = chart.MainWindow.i1;
                // Cursor sticking applies when the chart's stick type is Cursor or the caller
                // forced it, and only when a last mouse position exists and the hovered bar index
                // is not -1.
                if ((chart.ZoomStickType == ChartZoomStickType.Cursor || stickToCursor) && chart.lastMouseMoveArgs != null && chart.HoverBarIndexValue != -1.0)
                {
                    double barIndexByScreenX = chart.MainWindow.PointsConverter.GetBarIndexByScreenX(chart.lastMouseMoveArgs.X);
                    // Both bar indexes are truncated to int first. For example, if the cursor's X
                    // now maps to bar 120 while the hovered bar was 115, num drops by 5 before
                    // CheckAndSeti1.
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
            // The old i1 and im are saved before zooming, because SeriesChart.낿 receives both the
            // old and the new im.
            int oldI = scrollableChart.MainWindow.i1;
            double oldIm = scrollableChart.MainWindow.im;
            // By default the anchor is i1 minus half of im; for example, i1 200 and im 50 give
            // 175.
            double num2 = scrollableChart.MainWindow.i1 - scrollableChart.MainWindow.im * 0.5;
            // Only fine steps (isMainStep false) under SaveHoveredBar with a known mouse position
            // anchor on the bar under the mouse instead.
            if (!isMainStep && iSeriesZoomableChart.ZoomingType == SeriesChartZoomingType.SaveHoveredBar && iSeriesZoomableChart.LastMousePosition.HasValue)
            {
                num2 = scrollableChart.MainWindow.PointsConverter.GetBarIndex(scrollableChart.MainWindow.PointsConverter.GetDataX(iSeriesZoomableChart.LastMousePosition.Value.X));
            }
            scrollableChart.MainWindow.ZoomIn(isMainStep);
            SeriesChartZoomingType zoomingType = iSeriesZoomableChart.ZoomingType;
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
