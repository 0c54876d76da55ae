/*
 * Draws two series as lines in a separate XY diagram window that shares a vertical scale renderer
 * with its owner. The constructor binds that scale renderer to the overlay window and adds two
 * line renderers. UpdateSeries later gives both lines their series and colors, plus one scaler
 * built from the whole list. The other methods pass layout, zoom, reset and pan requests straight
 * to the window, so the caller sets the order: update series, compute min and max, lay out, then
 * zoom or move.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers.ScaleRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers.StyledRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class EvnorixChartAnalyzerOverlay
    {
        public ChartWindow OverlayWindow;
        ChartNumberVerticalScaleRenderer yScaleRenderer;
        EvnorixStyledLineRenderer lineRenderer;
        EvnorixStyledLineRenderer normalRenderer;

        public EvnorixChartAnalyzerOverlay(ChartNumberVerticalScaleRenderer yScale)
        {
            yScaleRenderer = yScale;

            OverlayWindow = new EvnorixChartDiagramWindow(null, null);

            OverlayWindow.PointsConverter = new PointsCoverterXY(((EvnorixChartDiagramWindow)OverlayWindow));

            // From here the shared scale renderer draws against the overlay window, not the window
            // it was created for.
            yScaleRenderer.Window = OverlayWindow;

            lineRenderer = new EvnorixStyledLineRenderer(new EvnorixChartXYSeries());
            lineRenderer.ColorStyleWidth = new ColorStyleWidth(Color.Blue, LineStyle.Solid, 1);

            normalRenderer = new EvnorixStyledLineRenderer(new EvnorixChartXYSeries());

            normalRenderer.ColorStyleWidth = new ColorStyleWidth(Color.Red, LineStyle.Solid, 2);


            OverlayWindow.Renderers.Add(lineRenderer);
            OverlayWindow.Renderers.Add(normalRenderer);
        }


        public void UpdateSeries(List<ChartBaseSeries> series)
        {
            // Needs at least three series: index 1 and 2 are drawn, index 0 is used only by the
            // scaler. Shorter or null lists are ignored. Items 1 and 2 must be
            // EvnorixChartXYSeries or the casts throw.
            if (series == null || series.Count < 3)
                return;

            // One scaler is built from the whole list and given to the scale and to both lines, so
            // the two lines share one Y range.
            yScaleRenderer.ChartScaler = new ChartMultilineScaler(series);

            lineRenderer.Series = series[1];
            lineRenderer.ChartScaler = yScaleRenderer.ChartScaler;
            // The series' own color at width 2 replaces the blue, width 1 style set in the
            // constructor.
            lineRenderer.ColorStyleWidth = new ColorStyleWidth(((EvnorixChartXYSeries)series[1]).color, LineStyle.Solid, 2);

            normalRenderer.Series = series[2];
            normalRenderer.ChartScaler = yScaleRenderer.ChartScaler;
            normalRenderer.ColorStyleWidth = new ColorStyleWidth(((EvnorixChartXYSeries)series[2]).color, LineStyle.Solid, 2);

        }


        public void CalculateMinMax()
        {
            OverlayWindow.CalculateMinMax();
        }

        public void LayoutWindow(Rectangle rect)
        {
            OverlayWindow.Rectangle = rect;
            // The rectangle must be set before OnLayout so that the window lays out with the new
            // size.
            OverlayWindow.OnLayout(null);
        }

        public void ResetScales()
        {
            // Before UpdateSeries the scaler is null. The window then resets X but skips fitting Y
            // through a scaler.
            OverlayWindow.ResetScales(yScaleRenderer?.ChartScaler);
        }

        public void ZoomIn()
        {
            OverlayWindow.ZoomIn(true);
        }

        public void ZoomOut()
        {
            OverlayWindow.ZoomOut(true);
        }

        public void ZoomToCursor(double delta, System.Drawing.Point cursor)
        {
            OverlayWindow.ZoomToCursor(delta, cursor);
        }

        public void ZoomToRectangle(Rectangle rect)
        {
            OverlayWindow.ZoomToRectangle(rect);
        }

        public void Move(double dx, double dy)
        {
            // dx and dy are in pixels; the window divides them by its scales, refuses an X shift
            // that would leave the full range, and switches Y to manual scaling.
            OverlayWindow.MoveX(dx);
            OverlayWindow.MoveY(dy);
        }

        public void ThemeChanged(bool applyToTable)
        {
            // Theme colors replace the colors taken from the series; the next UpdateSeries puts
            // the series colors back.
            if (lineRenderer != null)
                lineRenderer.ColorStyleWidth = new ColorStyleWidth(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.InfoColor, LineStyle.Solid, 1);
            if (normalRenderer != null)
                normalRenderer.ColorStyleWidth = new ColorStyleWidth(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.DangerColor, LineStyle.Solid, 2);

        }
    }
}
