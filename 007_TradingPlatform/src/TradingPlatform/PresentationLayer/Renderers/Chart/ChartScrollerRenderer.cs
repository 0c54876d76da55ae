/*
 * Draws and drives the horizontal scroll bar under a chart. Each Draw rebuilds insideRect from
 * Rectangle and the window geometry. It then maps the chart position (MainWindow.i1,
 * MainWindow.im, BarsToLeft, BarsToRight) to a thumb at ScaleKoef pixels per bar and paints the
 * background and the thumb. The mouse handlers and the wheel compute a new position through Calci1
 * or the CalcShift helpers and pass it to the chart's CheckAndSeti1, redrawing when it returns
 * true. Hit tests use the insideRect and thumbRect from the last Draw, so input that arrives
 * before the first Draw sees empty rectangles.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.ScrollBar;

    public class ChartScrollerRenderer : ChartBaseRenderer
    {
        public const int HEIGHT = 20;

        public const int SCROLL_RECT_HEIGHT = 4;

        public Rectangle Rectangle;

        /// <summary>
        /// When false, mouse and wheel input are ignored, but drawing still happens.
        /// </summary>
        public bool Enabled;

        public bool AdditionalVisability;

        public bool DisableBackground;

        /// <summary>
        /// The track area, recomputed on every Draw; the mouse handlers use the last computed
        /// value.
        /// </summary>
        protected Rectangle insideRect;

        private Rectangle thumbRect;

        /// <summary>
        /// Hover while the cursor is over the track or a drag is in progress; it selects the thumb
        /// brush.
        /// </summary>
        private DrawScrollBar.ScrollState scrollState;

        private 너.ScrollerDragState dragState;

        /// <summary>
        /// Cursor X minus the thumb's right edge at the press, so a drag keeps the grab point
        /// relative to that edge.
        /// </summary>
        private int dragOffset;

        public bool isHoverOrMoving => dragState == 너.ScrollerDragState.Dragging || scrollState == DrawScrollBar.ScrollState.Hover;

        /// <summary>
        /// The brushes are created in ThemeChanged and stay null until it has run.
        /// </summary>
        private SolidBrush backBrush;

        private SolidBrush thumbBrush;

        private SolidBrush thumbHoverBrush;

        private readonly IScrollableChart scrollableChart;

        private readonly IModifierKeys modifierKeysProvider;

        private readonly ChartBaseScaleRendererSettings timeScaleSettings;

        /// <summary>
        /// Pixels per bar across the track, counting BarsToLeft and BarsToRight as extra bars.
        /// Example: a track 1001 px wide with 400 series bars and 50 padding bars on each side
        /// gives 1000 / 500 = 2.0. It falls back to 1.0 when there is no series or MainWindow.im
        /// exceeds that total.
        /// </summary>
        private double ScaleKoef
        {
            get
            {
                if (this.Series != null && this.Series.Count != 0 && scrollableChart.MainWindow.im <= (this.Series.Count + scrollableChart.BarsToRight + scrollableChart.BarsToLeft))
                {
                    return (double)(this.insideRect.Width - 1) / ((double)this.Series.Count + (double)scrollableChart.BarsToRight + scrollableChart.BarsToLeft);
                }
                return 1.0;
            }
        }

        public ChartScrollerRenderer(IScrollableChart chart, IModifierKeys modifierKeys, ChartBaseScaleRendererSettings timeScaleRendererSettings)
        {
            this.scrollableChart = chart;
            this.modifierKeysProvider = modifierKeys;
            this.Enabled = true;
            this.scrollState = DrawScrollBar.ScrollState.Default;
            this.AdditionalVisability = true;
            timeScaleSettings = timeScaleRendererSettings;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible)
            {
                return;
            }
            if (!this.AdditionalVisability)
            {
                return;
            }
            this.insideRect = this.Rectangle;
            if (window.PriceScaleRenderer != null)
            {
                // With a price scale, the bar ends where the window's right padding begins, and
                // the width is written back to Rectangle as well.
                this.Rectangle.Width = this.insideRect.Width = window.Rectangle.Width - window.PaddingRight + 1;
            }
            // The track starts one pixel left of the client area and drops the client offset from
            // its width. The Y and height changes leave a 9 px gap on top and trim one pixel at
            // the bottom.
            this.insideRect.X = (int)window.ClientRectangle.X -1;
            this.insideRect.Width -= (int)window.ClientRectangle.X;
            this.insideRect.Y += 9;
            this.insideRect.Height -= 10;
            int rightX;
            int leftX;
            // Without a series nothing is drawn, not even the background.
            if (!this.CalcScrollPosition(window, out rightX, out leftX))
            {
                return;
            }
            // The thumb is widened one pixel on each side until it is at least 8 px wide, so a 3
            // px thumb grows to 9 px.
            while ((rightX - leftX) < 8)
            {
                rightX++;
                leftX--;
            }
            // The thumb is 4 px high and sits 5 px below the track top; IsOnThumb tests the full
            // track height instead.
            this.thumbRect = new Rectangle(leftX, this.insideRect.Top + 5, rightX - leftX, 4);
            if (!this.DisableBackground)
            {
                // When settings were supplied, time scale colors take precedence over the theme
                // brushes.
                SolidBrush brush = timeScaleSettings?.scaleBackBrush ?? backBrush;
                gr.FillRectangle(brush, this.Rectangle.X, this.insideRect.Y, this.Rectangle.Width, this.insideRect.Height + 1);
            }
            // Anti-aliasing is turned on only for the rounded thumb, and the previous mode is
            // restored afterward.
            SmoothingMode smoothingMode = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.AntiAlias;
            switch (this.scrollState)
            {
                case DrawScrollBar.ScrollState.Hover:
                    난.난낸.낿(gr, this.thumbRect, 3, string.Empty, thumbHoverBrush, Color.Empty, null, false, null, null, false, false, RoundedStyle.All);
                    break;
                default:
                    SolidBrush textBrush = timeScaleSettings?.scaleTextBrush ?? thumbBrush;
                    난.난낸.낿(gr, this.thumbRect, 3, string.Empty, textBrush, Color.Empty, null, false, null, null, false, false, RoundedStyle.All);
                    break;
            }
            gr.SmoothingMode = smoothingMode;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            this.backBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            this.thumbBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
            this.thumbHoverBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            if (!this.Enabled)
            {
                return false;
            }
            bool result = false;
            if (this.dragState == 너.ScrollerDragState.Dragging)
            {
                // The cursor minus dragOffset is where the thumb's right edge should be, and
                // Calci1 turns it into a bar position.
                double num = this.Calci1(e.X - this.dragOffset);
                if (this.scrollableChart.CheckAndSeti1(num))
                {
                    e.NeedRedraw = true;
                }
            }
            DrawScrollBar.ScrollState state = DrawScrollBar.ScrollState.Default;
            if (this.insideRect.Contains(e.X, e.Y) || this.dragState == 너.ScrollerDragState.Dragging)
            {
                state = DrawScrollBar.ScrollState.Hover;
                result = true;
            }
            // A redraw is requested only when the hover state flips.
            if (state != this.scrollState)
            {
                this.scrollState = state;
                e.NeedRedraw = true;
            }
            return result;
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            if (!this.Enabled)
            {
                return false;
            }
            if (e.Button != NativeMouseButtons.Left)
            {
                return false;
            }
            // Any press inside the track is claimed, whether it starts a drag or not.
            bool result = this.insideRect.Contains(e.X, e.Y);
            bool onThumb = this.IsOnThumb(e.Location);
            this.dragState = onThumb ? 너.ScrollerDragState.Dragging : 너.ScrollerDragState.None;
            // Recorded on every left press, but only used while dragging.
            this.dragOffset = e.Location.X - this.thumbRect.Right;
            // A press on the track outside the thumb does not start a drag. Instead it positions
            // the chart from the clicked x through Calci1, the same mapping a drag applies to the
            // thumb's right edge.
            if (this.insideRect.Contains(e.Location) && !onThumb)
            {
                double num = this.Calci1(e.X);
                if (this.scrollableChart.CheckAndSeti1(num))
                {
                    e.NeedRedraw = true;
                }
                this.dragState = 너.ScrollerDragState.None;
                result = true;
            }
            if (this.dragState == 너.ScrollerDragState.Dragging)
            {
                e.NeedMouseCapture = true;
            }
            return result;
        }

        private bool IsOnThumb(Point a)
        {
            Rectangle rectangle = new Rectangle(this.thumbRect.X, this.insideRect.Y, this.thumbRect.Width, this.insideRect.Height);
            return rectangle.Contains(a);
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            base.ProcessMouseUp(e);
            // Ends any drag; the release is never claimed.
            this.dragState =  너.ScrollerDragState.None;
            return false;
        }

        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            this.scrollState = DrawScrollBar.ScrollState.Default;
            this.dragState =  너.ScrollerDragState.None;
        }

        public override bool ProcessMouseWheel(NativeMouseEventArgs e)
        {
            if (!this.Enabled)
            {
                return false;
            }
            // Each modifier combination (none, Ctrl, Shift, Ctrl+Shift) has its own wheel action
            // setting, and only an action of 0 scrolls here. The modifiers must match exactly, so
            // any other combination returns false.
            Boolean sd = (Utils.ChartMouseWheelAction == 0 );
            if ((sd && modifierKeysProvider.ModifierKeys == 0)
                || (Utils.ChartMouseWheelActionCTRL == 0 && modifierKeysProvider.ModifierKeys == NativeModifierKeys.Ctrl)
                || (Utils.ChartMouseWheelActionShift == 0 && modifierKeysProvider.ModifierKeys == NativeModifierKeys.Shift)
                || (Utils.ChartMouseWheelActionShiftCtrl == 0 && modifierKeysProvider.ModifierKeys == (NativeModifierKeys.Ctrl | NativeModifierKeys.Shift)))
            {
                double num = 0.0;

                // Each branch chooses percent mode (scroll type 0) or a fixed bar count from that
                // combination's settings.
                if (Utils.ChartMouseWheelAction == 0 && modifierKeysProvider.ModifierKeys == 0)
                {
                    if (Utils.ChartMouseWheelActionScrollType == 0)
                    {
                        num = this.CalcShiftByWheelByPercent(e.Delta, Utils.ChartMouseWheelActionScrollPercent);
                    }
                    else
                    {
                        num = this.CalcShiftByWheelByFixedStep(e.Delta, Utils.ChartMouseWheelActionScrollBarsCount);
                    }

                }
                else if (Utils.ChartMouseWheelActionCTRL == 0 && this.modifierKeysProvider.ModifierKeys == NativeModifierKeys.Ctrl)
                {
                    if (Utils.ChartMouseWheelActionCTRLScrollType == 0)
                    {
                        num = this.CalcShiftByWheelByPercent(e.Delta, Utils.ChartMouseWheelActionCTRLScrollPercent);
                    }
                    else
                    {
                        num = this.CalcShiftByWheelByFixedStep(e.Delta, Utils.ChartMouseWheelActionCTRLScrollBarCount);
                    }
                }
                else if (Utils.ChartMouseWheelActionShift == 0 && this.modifierKeysProvider.ModifierKeys == NativeModifierKeys.Shift)
                {
                    if (Utils.ChartMouseWheelActionShiftScrollType == 0)
                    {
                        num = this.CalcShiftByWheelByPercent(e.Delta, Utils.ChartMouseWheelActionShiftScrollPercent);
                    }
                    else
                    {
                        num = this.CalcShiftByWheelByFixedStep(e.Delta, Utils.ChartMouseWheelActionShiftScrollBarsCount);
                    }
                }
                else if (Utils.ChartMouseWheelActionShiftCtrl == 0 && this.modifierKeysProvider.ModifierKeys == (NativeModifierKeys.Ctrl | NativeModifierKeys.Shift))
                {
                    if (Utils.ChartMouseWheelActionShiftCtrlScrollType == 0)
                    {
                        num = this.CalcShiftByWheelByPercent(e.Delta, Utils.ChartMouseWheelActionShiftCtrlScrollPercent);
                    }
                    else
                    {
                        num = this.CalcShiftByWheelByFixedStep(e.Delta, Utils.ChartMouseWheelActionShiftCtrlScrollBarsCount);
                    }
                }
                // The wheel is claimed even when CheckAndSeti1 rejects the new position.
                this.scrollableChart.CheckAndSeti1(num);
                return true;
            }
            return false;
        }

        protected virtual double Calci1(int x)
        {
            // Example: with the track's left edge at 10, ScaleKoef 2.0 and BarsToLeft 50, x = 210
            // gives 200 / 2 - 50 = 50. The quotient is truncated toward zero before BarsToLeft is
            // subtracted.
            return (double)((int)((x - this.insideRect.Left) / this.ScaleKoef)) - this.scrollableChart.BarsToLeft;
        }

        protected virtual double CalcShiftByArrow(bool leftArrowClick)
        {
            // The step is one thirtieth of MainWindow.im, at least 1: im = 90 steps by 3, and im =
            // 20 steps by 1.
            double per = this.scrollableChart.MainWindow.im / 30.0;
            if (per < 1)
                per = 1;
            return Math.Round((double)this.scrollableChart.MainWindow.i1 + (leftArrowClick ? -per : per));
        }

        private double CalcShift(int a, int b)
        {
            if (this.Series == null)
            {
                return this.scrollableChart.MainWindow.i1;
            }
            // Only the sign of the delta matters: a positive delta moves by +b, and zero or a
            // negative delta moves by -b. So -240 with b = 5 gives -5, not -10.
            int num = ((b * ((a > 0) ? 120 : (-120))) / 120);
            return (this.scrollableChart.MainWindow.i1 + num);
        }

        protected virtual double CalcShiftByWheelByFixedStep(int delta, int step)
        {
            // Steps below 1 are raised to 1 so the wheel always moves.
            int num = Math.Max(1, step);
            return this.CalcShift(delta, num);
        }

        protected virtual double CalcShiftByWheelByPercent(int delta, int percent)
        {
            // Example: MainWindow.im of 250 at 10 percent gives 25. The percent and the truncated
            // result are each raised to at least 1.
            int value = (int)((double)this.scrollableChart.MainWindow.im * (double)Math.Max(1, percent) / 100.0);
            int num = Math.Max(1, value);
            return this.CalcShift(delta, num);
        }
    
        protected virtual bool CalcScrollPosition(ChartWindow window, out int rightX, out int leftX)
        {
            if (this.Series == null)
            {
                rightX = (leftX = 0);
                return false;
            }
            double scaleKoef = this.ScaleKoef;
            // A factor of exactly 1.0, including the fallback, gives a thumb spanning the whole
            // track.
            if (scaleKoef == 1.0)
            {
                rightX = this.insideRect.Right;
                leftX = this.insideRect.Left;
            }
            else
            {
                // Example: track left 10, ScaleKoef 2.0, i1 100, BarsToLeft 50 and im 40 give
                // rightX = 10 + 302 + 1 = 313 and leftX = 10 + 220 = 230.
                rightX = this.insideRect.Left + (int)(Math.Round((double)((window.i1 + this.scrollableChart.BarsToLeft + 1) * scaleKoef))) + 1;
                leftX = this.insideRect.Left + (int)(Math.Round((double)(window.i1 + this.scrollableChart.BarsToLeft - window.im) * scaleKoef));
                // Only the left edge is clamped to the track.
                if (leftX < this.insideRect.Left)
                {
                    leftX = this.insideRect.Left;
                }
            }
            return true;
        }
    }
}
