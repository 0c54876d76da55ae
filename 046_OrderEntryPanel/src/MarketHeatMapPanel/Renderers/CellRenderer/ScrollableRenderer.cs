/*
 * Adds vertical scrolling to the heat-map renderer. The subclass subtracts scroolPosition from
 * each cell's Y and stores the content height in maxClientRetangleHeight before calling DrawBitmap
 * here. DrawBitmap then computes the overflow scroolHeight, clamps the position to it and paints a
 * thin thumb. Mouse-wheel events and dragging the thumb change the position through
 * MoveScrollPosition, which marks the background dirty so the next frame redraws. The thumb
 * appears only in Horizontal placement, only while the pointer is over the panel, and only when
 * the content overflows.
 */
namespace MarketHeatMapPanel.Renderers.CellRenderer
{
    using System;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using MarketHeatMapPanel.Renderers.Common;

    class ScrollableRenderer : BaseHeatMapViewRenderer
    {
        private Color scrollColor;

        public Color ScrollColor
        {
            get => scrollColor;
            set
            {
                scrollColor = value;
                // The resting thumb is drawn at alpha 76 of 255, and the full color is used while
                // it is hovered or dragged.
                scrollBrush = new SolidBrush(Color.FromArgb(76, value));
                highlightScrollBrush = new SolidBrush(value);
            }
        }

        protected Brush scrollBrush;
        protected Brush highlightScrollBrush;
        private Rectangle scrollRect;
        protected int scroolPosition;
        protected int scroolHeight;
        protected bool drawScroll;
        protected int maxClientRetangleHeight;
        private bool isStartScroll;
        private bool isHovered;
        private Point prevMouseLocalion;

        public ScrollableRenderer(INativeWindow window) : base(window)
        {
        }

        protected override void ProcessMouseWheel(NativeMouseEventArgs e)
        {
            base.ProcessMouseWheel(e);
            // A wheel delta of 120 becomes 12, and a negative delta scrolls down.
            MoveScrollPosition(e.Delta / 10);
        }

        /// <summary>
        /// Scales the pixel delta by the ratio of content height to visible height, so the thumb
        /// moves by about the delta. Example: Bounds.Height 200 and scroolHeight 300 give a step of
        /// 500*12/200 = 30 for a delta of 12. With no overflow nothing changes.
        /// </summary>
        private void MoveScrollPosition(int delta)
        {
            if (scroolHeight != 0)
            {
                var step = (scroolHeight + Bounds.Height) * Math.Abs(delta) / Bounds.Height;

                // The position moves only while it is below the limit in that direction, and an
                // overshoot past scroolHeight is clamped in DrawBitmap.
                if (delta < 0 && scroolPosition < scroolHeight)
                {
                    scroolPosition += step;
                }
                else if (delta > 0 && scroolPosition > 0)
                {
                    scroolPosition -= step;
                }

                if (scroolPosition < 0)
                    scroolPosition = 0;

                BGisDirty();
            }
        }

        protected override void ProcessMouseMove(NativeMouseEventArgs e)
        {
            drawScroll = true;
            isHovered = scrollRect.Contains(e.Location);
            if (isStartScroll)
            {
                // Dragging down gives a negative difference, which scrolls down the same way a
                // negative wheel delta does.
                var temp = prevMouseLocalion.Y - e.Y;
                MoveScrollPosition(temp);
                prevMouseLocalion.Y = e.Y;
            }

            base.ProcessMouseMove(e);
        }

        protected override void ProcessMouseLeave(NativeMouseEventArgs obj)
        {
            base.ProcessMouseLeave(obj);
            drawScroll = false;
            isStartScroll = false;
        }

        protected override void ProcessMouseDown(NativeMouseEventArgs e)
        {
            // isHovered comes from the last mouse move, so a press on the thumb starts a drag and
            // captures the mouse, so moves outside the panel still arrive. Other presses go to the
            // base handler.
            if (isHovered)
            {
                isStartScroll = true;
                NativeControl.CaptureMouse();
                prevMouseLocalion = e.Location;
            }
            else
            {
                base.ProcessMouseDown(e);
            }
        }

        protected override void ProcessMouseUp(NativeMouseEventArgs e)
        {
            // Every release ends any drag and releases the capture.
            base.ProcessMouseUp(e);
            NativeControl.ReleaseMouseCapture();
            isStartScroll = false;
        }

        protected override void DrawBitmap(Graphics gr)
        {
            if (PlacingType == TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererPlacingType.Horizontal && Items.Any())
            {
                // The overflow is the content height beyond the visible height, never negative.
                scroolHeight = maxClientRetangleHeight - Bounds.Height;

                if (scroolHeight < 0)
                    scroolHeight = 0;

                if (scroolPosition >= scroolHeight)
                    scroolPosition = scroolHeight;

                if (scroolHeight > 0 && drawScroll)
                {
                    scrollRect.X = Bounds.Right - 8;
                    scrollRect.Width = 4;
                    // The thumb's height is the visible fraction of the content: 200*200/500 = 80
                    // px for the example above. At position 300 its Y is 300*200/500 = 120, so its
                    // bottom reaches 200. It is 4 px wide and sits 4 px in from the right edge.
                    scrollRect.Height = Bounds.Height * Bounds.Height / (scroolHeight + Bounds.Height);
                    scrollRect.Y = scroolPosition * Bounds.Height / (scroolHeight + Bounds.Height);
                    var brush = isHovered || isStartScroll ? highlightScrollBrush : scrollBrush;
                    gr.FillRectangle(brush, scrollRect);
                }
            }
            base.DrawBitmap(gr);
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            ScrollColor = Color.Gray;
        }
    }
}
