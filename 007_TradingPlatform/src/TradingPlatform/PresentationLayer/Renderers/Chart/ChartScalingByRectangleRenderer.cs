/*
 * Implements a zoom-by-rectangle mode. While Active is set, a left-button drag inside a chart
 * window draws a red rectangle from the press point to the cursor. Releasing over the window
 * passes that rectangle and the press point to the chart's ZoomToRectangle and then turns the mode
 * off. startPoint and endPoint hold the drag; Point.Empty in either one means there is no
 * rectangle, and both are cleared on release and on mouse leave.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Drawing;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;

    public class ChartScalingByRectangleRenderer : ChartBaseRenderer
    {
        private IScrollableChart scrollableChart;

        private Point startPoint;

        private Point endPoint;

        /// <summary>
        /// Set from outside to enter the mode and cleared after a successful zoom, so each
        /// activation zooms once.
        /// </summary>
        public bool Active;

        public ChartScalingByRectangleRenderer(IScrollableChart chart)
        {
            this.scrollableChart = chart;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (this.Active && !this.startPoint.IsEmpty)
            {
                gr.DrawRectangle(Pens.Red, this.CurrentRect);
            }
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (e.Button != NativeMouseButtons.Left)
            {
                return base.ProcessMouseDown(e);
            }
            // The press point is recorded even when the mode is inactive or the press falls
            // outside a window.
            this.startPoint = e.Location;
            if (this.Active && e.Window != null && e.Window.ClientRectangle.Contains(e.Location))
            {
                return true;
            }
            return base.ProcessMouseDown(e);
        }

        private Rectangle CurrentRect
        {
            get
            {
                // Point.Empty is (0, 0), so a press exactly at the origin counts as no point.
                if (this.startPoint.IsEmpty || this.endPoint.IsEmpty)
                {
                    return Rectangle.Empty;
                }
                // Width and height are negative when the drag goes left or up and are passed to
                // ChartUtils.AbsRectangle as they are. For example, start (100, 80) and end (60,
                // 120) give width -40 and height 40.
                return ChartUtils.AbsRectangle(
                    new Rectangle(
                        this.startPoint.X, this.startPoint.Y,
                        this.endPoint.X - this.startPoint.X, this.endPoint.Y - this.startPoint.Y));
            }
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            if (this.Active && e.Window != null && e.Window.ClientRectangle.Contains(e.Location))
            {
                this.endPoint = e.Location;
                if (!this.startPoint.IsEmpty)
                {
                    // A redraw is requested only once a drag has started; plain hovering just
                    // tracks the cursor.
                    e.NeedRedraw = true;
                }
                return true;
            }
            if (this.startPoint == Point.Empty)
            {
                this.endPoint = Point.Empty;
            }
            return base.ProcessMouseMove(e);
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            // The rectangle and the press point are read before the fields are cleared, because
            // CurrentRect depends on them.
            Rectangle currentRect = this.CurrentRect;
            Point oldLocation = this.startPoint;
            this.startPoint = Point.Empty;
            this.endPoint = Point.Empty;
            if (this.Active && e.Window != null && e.Window.ClientRectangle.Contains(e.Location))
            {
                // A rectangle of 1 px or less in either direction is treated as a click: there is
                // no zoom, and the mode stays active.
                if (!currentRect.IsEmpty && currentRect.Width > 1 && currentRect.Height > 1)
                {
                    this.scrollableChart.ZoomToRectangle(currentRect, oldLocation);
                    this.Active = false;
                }
                return true;
            }
            return base.ProcessMouseUp(e);
        }

        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            this.startPoint = Point.Empty;
            this.endPoint = Point.Empty;
        }

        internal override NativeCursors GetCursor(ChartMouseNativeEventArgs a)
        {
            if (this.Active && a.Window != null && a.Window.ClientRectangle.Contains(a.Location))
            {
                // The cross cursor shows only over one of the container's windows.
                foreach (ChartWindow window in this.scrollableChart.WindowsContainer.Windows)
                {
                    if (window.ClientRectangle.Contains(a.Location))
                    {
                        return NativeCursors.Cross;
                    }
                }
            }
            return NativeCursors.None;
        }
    }
}
