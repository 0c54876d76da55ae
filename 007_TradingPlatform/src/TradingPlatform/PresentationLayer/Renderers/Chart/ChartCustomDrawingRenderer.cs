/*
 * Paints the custom drawings of a window's indicators by calling PaintChart on each eligible
 * indicator with one shared PaintChartEventArgs. Draw first picks a pass. In the main window the
 * pass comes from the CurrentDrawingType tag in advParams and defaults to Background. Every other
 * window always uses Foreground. The visible bar range is computed once and clamped to the main
 * series' history before the indicator loop. The loop filters indicators by pass, Allowed, Visible
 * and time-frame visibility, and the graphics state saved beforehand is restored in finally.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Implements drawing of indicators' custom drawings on chart graphics
    /// </summary>
    public class ChartCustomDrawingRenderer : ChartBaseRenderer
    {
        /// <summary>
        /// Chart.
        /// </summary>
        Chart _chart;
        /// <summary>
        /// Creates Renderer instance.
        /// </summary>
        /// <param name="chart">chart to draw on</param>
        public ChartCustomDrawingRenderer(Chart chart)
        {
            _chart = chart;

        }

        /// <summary>
        /// Draw custom drawings on passed graphics
        /// </summary>
        /// <param name="gr">Graphics context to use for drawing</param>
        /// <param name="window">window graphics container</param>
        /// <param name="windowsContainer">container for all graphics containers</param>
        /// <param name="advParams">additional draw parameters</param>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // With no indicators the method returns before the advParams cast and before any
            // graphics state is saved.
            if (window.IndicatorStorageRenderer.Indicators.Count == 0)
            {
                return;
            }
            List<ChartIndicatorRenderer> indicatorsRendererList = window.IndicatorStorageRenderer.Indicators;

            // Background is the default for the main window when advParams carries no
            // CurrentDrawingType tag.
            ChartToolRendererDrawingType chartToolDrawingType = ChartToolRendererDrawingType.Background;
            if (window.IsMainWindow)
            {
                // In the main window advParams must be a non-null
                // ChartRendererDrawingAdvancedParams, because its Tag is read without a check.
                ChartRendererDrawingAdvancedParams args = (ChartRendererDrawingAdvancedParams)advParams;
                if (args.Tag.ContainsKey(ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType))
                    chartToolDrawingType = (ChartToolRendererDrawingType)args.Tag[ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType];
            }
            else
                chartToolDrawingType = (ChartToolRendererDrawingType)ChartToolRendererDrawingType.Foreground;

            // The saved state lets Restore in finally undo any transform, clip or other setting an
            // indicator changes on the shared Graphics.
            var gs = gr.Save();

            try
            {
                    var clipBounds = window.ClientRectangle;
                    // The mouse location is taken from the last recorded mouse move, or
                    // Point.Empty when none exists.
                    BusinessLayer.PaintChartEventArgs args = new BusinessLayer.PaintChartEventArgs(gr, clipBounds, _chart.lastMouseMoveArgs?.Location ?? Point.Empty, window.WindowNumber);
                    // DrawBackground is true only for the main window's Background pass, and
                    // sub-windows always get false.
                    if ((int)chartToolDrawingType == (int)ChartToolRendererDrawingType.Background && window.IsMainWindow)
                        args.DrawBackground = true;
                    else
                        args.DrawBackground = false;

                    // Pixel x = 0 and x = client width are converted to time and then to bar
                    // indexes, giving the leftmost and rightmost visible bars.
                    int start = (int)window.CoordinatesConverter.GetBarIndex(window.CoordinatesConverter.GetTime(0));
                    int end = (int)window.CoordinatesConverter.GetBarIndex(window.CoordinatesConverter.GetTime(clipBounds.Width));
                    if (start < 0)
                        start = 0;
                    // A range past the data is pulled back to the last bar. With 100 bars, an end
                    // index of 120 or -3 becomes 99.
                    if (end < 0 || end >=_chart.MainCashItemSeries.CashItem.historicalData.Count)
                        end = _chart.MainCashItemSeries.CashItem.historicalData.Count - 1;

                    args.LeftVisibleBarIndex = start;
                    args.RightVisibleBarIndex = end;

                    for (int i = 0; i < indicatorsRendererList.Count; i++)
                    {
                        ChartIndicatorRenderer indicatorRenderer = indicatorsRendererList[i];

                        // Background indicators are skipped in the main window during the
                        // foreground pass, and foreground indicators are skipped during the
                        // background pass.
                        if (window.IsMainWindow && ((indicatorRenderer.IsBackGround && (int)chartToolDrawingType == (int)ChartToolRendererDrawingType.Foreground) || (!indicatorRenderer.IsBackGround && (int)chartToolDrawingType == (int)ChartToolRendererDrawingType.Background)))
                            continue;
                        else if (!indicatorRenderer.Allowed)
                            continue;
                        // Renderers whose Indicator is not an Indicator instance are skipped,
                        // because PaintChart is only available on that type.
                        Indicator indicator = indicatorRenderer.Indicator as Indicator;
                        if (indicator == null)
                            continue;
                        if (indicatorRenderer.Visible && indicatorRenderer.IsVisibleOnCurrentTimeFrame)
                            indicator.PaintChart(args);
                    }
            }
            catch (Exception)
            {
            }
            finally
            {
                gr.Restore(gs);
            }
        }
        /// <summary>
        /// Released unmanaged and - optionally - managed resources
        /// </summary>
        public override void Dispose()
        {
            // Only the chart reference is released, and the renderer owns no graphics resources.
            _chart = null;
        }
    }
}
