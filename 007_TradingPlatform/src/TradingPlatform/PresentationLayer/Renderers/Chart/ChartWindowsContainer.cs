/*
 * Lays out the chart's window area above a bottom strip that holds a scroller, a time scale above
 * it and a zoom renderer in the bottom-right corner. The constructor puts the scroller and time
 * scale in this container's Renderers but the zoom renderer in the main window's
 * MainThreadRenderers. LayoutWindows places all three and passes the leftover height to
 * ResizeWindows.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Panels;
using TradingPlatform.PresentationLayer.Renderers.Zoom;
using TradingPlatform.PresentationLayer.Serialization;
using TradingPlatform.PresentationLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// This class defines a windows' container for standard chart windows: chart windows by its bottom side
    /// and a scroller and timescale renderers by the bottom.
    /// </summary>
    public class ChartWindowsContainer : ChartWindowsContainerBase
    {
        private const int ROW_TOUCH_RECT_SIZE = 10;

        /// <summary>
        /// The scroller renderer.
        /// </summary>
        public ChartScrollerRenderer scrollerRenderer;
        /// <summary>
        /// The time scale renderer.
        /// </summary>
        public ChartTimeScaleRenderer timeScaleRenderer;
        /// <summary>
        /// The zoom renderer.
        /// </summary>
        public ChartZoomRenderer zoomRenderer;
        /// <summary>
        /// Creates a new instance of ChartWindowsContainer class.
        /// </summary>
        /// <param name="Chart">The chart.</param>
        public ChartWindowsContainer(Chart Chart, ChartTimeScaleRenderer timeScaleRenderer)
        {
            mainWindow = Chart.MainWindow;

            // The scroller, time scale and zoom renderer share timeScaleRenderer.settings, so the
            // time scale must be built before this constructor runs.
            scrollerRenderer = new ChartScrollerRenderer(Chart, Chart.ModifierKeys, timeScaleRenderer.settings);
            Renderers.Add(scrollerRenderer);
            this.timeScaleRenderer = timeScaleRenderer;
            Renderers.Add(timeScaleRenderer);

            zoomRenderer = new ChartZoomRenderer(Chart, Chart.CommandProcessor, Chart.ModifierKeys, timeScaleRenderer.settings);
            mainWindow.MainThreadRenderers.Add(zoomRenderer);
        }
        
        /// <summary>
        /// Layouts all windows according to their size and docking.
        /// </summary>
        public override void LayoutWindows()
        {
            var scrollerHorizontalWindowsScrollbar = 39;
            scrollerRenderer.Rectangle.X = 0;
            // The scroller is a 20-pixel strip on the bottom edge, 38 pixels narrower than the
            // container, so a width of 800 gives 762.
            scrollerRenderer.Rectangle.Width = Rectangle.Width - scrollerHorizontalWindowsScrollbar + 1;
            scrollerRenderer.Rectangle.Y = Rectangle.Height - 20;
            scrollerRenderer.Rectangle.Height = 20;

            zoomRenderer.Rectangle.X = Rectangle.Width - mainWindow.PaddingRight;
            // This uses the time scale height left by the previous layout pass, because that
            // height is only set further down.
            zoomRenderer.Rectangle.Y = Rectangle.Height - (4 + timeScaleRenderer.Rectangle.Height + ROW_TOUCH_RECT_SIZE / 2);
            zoomRenderer.Rectangle.Width = mainWindow.PaddingRight;
            zoomRenderer.Rectangle.Height = 4 + timeScaleRenderer.Rectangle.Height + ROW_TOUCH_RECT_SIZE / 2;

            timeScaleRenderer.Rectangle.X = 0;
            // With the scroller shown, the time scale moves up by half the scroller height plus 2.
            // For a height of 500 and a preferred height of 18, Y is 470 with the scroller and 482
            // without it.
            if (scrollerRenderer.Visible && scrollerRenderer.AdditionalVisability)
            {
                timeScaleRenderer.Rectangle.Y = Rectangle.Height - scrollerRenderer.Rectangle.Height / 2 - timeScaleRenderer.GetPreferredHeight() - 2;
            }
            else
            {
                timeScaleRenderer.Rectangle.Y = Rectangle.Height - timeScaleRenderer.GetPreferredHeight();
            }

            timeScaleRenderer.Rectangle.Height = timeScaleRenderer.GetPreferredHeight() + 2;

            // The windows get what is left: in that example 500 - 12 - 20 = 468 with the scroller
            // shown and 480 without it.
            var height = Rectangle.Height - ((scrollerRenderer.Visible && scrollerRenderer.AdditionalVisability) ? 12 : 0) - timeScaleRenderer.Rectangle.Height;

            ResizeWindows(height);
        }

        public override void Dispose()
        {
            scrollerRenderer = null;

            // The zoom renderer is disposed and cleared before base cleanup, and the null check
            // makes a second Dispose skip it.
            if(zoomRenderer != null)
            {
                zoomRenderer.Dispose();
                zoomRenderer = null;
            }

            base.Dispose();
        }
    }
}
