// Account performance: the windows' container of the account performance chart, absent from the
// repository; written from its caller (AccountPerformanceChart: WindowContainerFactory, TimeRenderer).
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart
{
    /// <summary>
    /// Lays out the account performance chart: the scroller at the bottom (as the series chart's container does), the
    /// time scale above it across the whole width, and the balance, returns and drawdown windows stacked above the time
    /// scale by their HeightKoef shares (hidden windows get no height, headers are taken off first). Each window's
    /// docked renderers are laid out inside it. Until the chart hands over its time scale (TimeRenderer), the series
    /// chart's layout is used.
    /// </summary>
    public class AccountPerformanceWindowContainer : SeriesChartWindowContainer
    {
        /// <summary>The chart's time (X) scale, laid out along the bottom of the windows.</summary>
        public ChartNumberHorizontalScaleRenderer TimeRenderer { get; set; }

        public override void LayoutWindows()
        {
            // The series chart's layout places the scroller (and lays out the main window alone).
            base.LayoutWindows();
            if (TimeRenderer == null)
                return;

            // As the series chart's container: the windows keep all but 10 px of the height when a bar is shown.
            var layoutZone = Rectangle;
            if (scrollerRenderer.Visible || zoomRenderer.Visible)
                layoutZone.Height -= 10;

            // Each window carries its own left scale (the chart puts one in each), so the series chart's container-wide
            // vertical scale is not shown.
            foreach (var renderer in Renderers)
            {
                if (renderer is ChartNumberVerticalScaleRenderer verticalScale)
                    verticalScale.Visible = false;
            }

            int timeHeight = TimeRenderer.Size.Height;
            TimeRenderer.Rectangle = new Rectangle(layoutZone.X, layoutZone.Bottom - timeHeight, layoutZone.Width, timeHeight);
            var zone = new Rectangle(layoutZone.X, layoutZone.Y, layoutZone.Width, Math.Max(0, layoutZone.Height - timeHeight));

            int totalH = zone.Height;
            double summKoef = 0;
            foreach (var window in Windows)
            {
                if (!window.Visible)
                    continue;
                if (window.HeaderVisible)
                    totalH -= window.HeaderHeight;
                if (!window.Collapsed)
                    summKoef += window.HeightKoef;
            }

            int nextY = zone.Y;
            foreach (var window in Windows)
            {
                int height = 0;
                if (window.Visible)
                {
                    int body = window.Collapsed || summKoef <= 0 || totalH <= 0 ? 0 : (int)Math.Round(window.HeightKoef * totalH / summKoef);
                    height = body + (window.HeaderVisible ? window.HeaderHeight : 0);
                }

                window.Rectangle = new Rectangle(zone.X, nextY, zone.Width, height);
                nextY += height;
                LayoutRenderers(window.Rectangle, window.Renderers);
                window.OnLayout(null);
            }

            CallAfterResizeWindows();
        }
    }

    /// <summary>
    /// Points converter of the account performance chart's main (balance) window: as the returns and drawdown windows'
    /// converter (i1 is the bar at the right edge), so the three windows line up bar for bar.
    /// </summary>
    public class AccountPerformancePointsConverter : PointsCoverterI1IsRight
    {
        public AccountPerformancePointsConverter(ChartWindow ww, ISeries series)
            : base(ww, series)
        {
        }
    }
}
