/*
 * Draws a vertical scroll thumb over the ladder model and lets the user drag it. Draw sizes the
 * thumb in proportion to model.TickOnScalperCount out of model.ItemsCount and positions it from
 * model.LevelTop. While a drag is active, mouse movement is converted into whole levels and passed
 * to model.낿 or model.낒, and the drag anchor is re-based on the thumb's new position. The show and
 * hide animations control the transparency used when drawing.
 */
using TradingPlatform.PresentationLayer.Renderers.ScrollBar;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Plugins;
using System.Drawing;

namespace 냣
{
    class LadderScrollBarRenderer: ScalperRendererBase
    {
        private readonly ScrollAnimationRenderer scrollAnimation;
        public const int ScrollIndent = 4;
        private Rectangle scrollRect;
        protected MDDataModel model;
        private bool isDragging;
        private int dragStartY;

        public LadderScrollBarRenderer(System.Action action, MDDataModel model) {
            this.model = model;
            scrollAnimation = new ScrollAnimationRenderer(action);
        }

        public override void Draw(Graphics gr) {
            base.Draw(gr);
            if (Visible) {
                int num = model.LevelTop;
                int num2 = model.TickOnScalperCount;
                int itemsCount = model.ItemsCount;
                scrollRect.X = Rectangle.X;
                scrollRect.Width = 5;
                double num3 = Rectangle.Height;
                if (itemsCount == 0) {
                    scrollRect.Y = Rectangle.Y;
                    scrollRect.Height = (int)num3;
                }
                else {
                    // Example: height 400, 200 items and 20 visible give 2 px per item and a 41 px
                    // thumb. With only 5 visible the thumb would be 10 px, so it is forced to 17
                    // px and the step shrinks to (400-17+10)/200 = 1.965 px. This keeps the thumb
                    // inside the track.
                    double num4 = num3 / (double)itemsCount;
                    double num5 = (double)num2 * num4;
                    if (num5 < 17.0) {
                        scrollRect.Height = 17;
                        num4 = (num3 - (double)scrollRect.Height + num5) / (double)itemsCount;
                    }
                    else {
                        scrollRect.Height = (int)num5 + 1;
                    }
                    scrollRect.Y = Rectangle.Y + (int)((double)num * num4);
                }
                DrawScrollBar.DrawVerticalScroll(gr, scrollRect, DrawScrollBar.ScrollState.Default, scrollAnimation.CurrentScrollTransparency);
            }
        }

        /// <summary>
        /// A press inside the bar starts a drag and requests mouse capture, so move events keep
        /// arriving outside the bar.
        /// </summary>
        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e) {
            if (!Rectangle.Contains(e.Location)) {
                return base.ProcessMouseMove(e);
            }
            isDragging = true;
            dragStartY = e.Y;
            e.NeedMouseCapture = true;
            return true;
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e) {
            if (!isDragging) {
                return base.ProcessMouseMove(e);
            }
            int itemsCount = model.ItemsCount;
            if (itemsCount == 0) {
                return base.ProcessMouseMove(e);
            }
            double num = (double)Rectangle.Height / (double)itemsCount;
            if (num == 0.0) {
                return base.ProcessMouseMove(e);
            }
            // The pixel offset is truncated toward zero into whole levels; with 2 px per item, a 7
            // px drag gives 3 levels.
            int num2 = (int)((double)(e.Y - dragStartY) / num);
            if (num2 > 0) {
                model.낿(num2);
                // The anchor moves to the thumb's new top, taken from the updated LevelTop, so the
                // next move is measured from where the thumb now is.
                dragStartY = Rectangle.Top + (int)((double)model.LevelTop * num);
            }
            else if (num2 < 0) {
                model.낒(-num2);
                // When moving up, the anchor is placed one item below LevelTop.
                dragStartY = Rectangle.Top + (int)((double)(model.LevelTop + 1) * num);
            }
            return true;
        }

        /// <summary>
        /// The drag always ends on mouse up, even when the press started outside the bar.
        /// </summary>
        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e) {
            isDragging = false;
            dragStartY = 0;
            return base.ProcessMouseUp(e);
        }

        public override bool ProcessMouseLeave(System.EventArgs e) {
            if (Visible) {
                scrollAnimation.AnimateScrollHide(0);
                return true;
            }
            return base.ProcessMouseLeave(e);
        }

        /// <summary>
        /// The event argument is unused; this only starts the show animation.
        /// </summary>
        public void ShowScroll(System.EventArgs e) {
            scrollAnimation.AnimateScrollShow(128);
        }
    }
}
