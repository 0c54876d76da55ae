/*
 * Draws two vertical date markers ("sticks") on the main chart window and lets the user drag them
 * with the mouse. Stick positions live in settings.DateRange as data-axis values. Each Draw
 * converts them to screen X through the window's PointsConverter and paints a line, a collapsible
 * rotated label and a value tag on the time scale. The mouse handlers share draggedIndex,
 * hoveredIndex, dragOffset and isCollapsed: mouse down picks a stick, mouse move rewrites its
 * value through SetData, and mouse up calls FireOnRangeChanged. Subclasses supply the value
 * conversion, formatting and range checks.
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

    public abstract class ChartRangeRenderer : ChartBaseRenderer
    {
        /// <summary>
        /// DrawLine casts this to ICrosshairable to read the time scale rectangle, so the chart
        /// passed in must implement that interface.
        /// </summary>
        protected ChartBase evnorixChartBase;

        public DateRangeSettings settings;

        public string ownerName;

        private Font labelFont;

        private StringFormat labelFormat;

        /// <summary>
        /// One flag shared by all sticks: clicking any collapser toggles the labels of every stick
        /// and moves every collapser box.
        /// </summary>
        private bool isCollapsed;

        public byte ScreenPercent = 10;

        /// <summary>
        /// Maximum horizontal distance in pixels between the cursor and a stick's line for
        /// GetStickIndexAt to report a hit.
        /// </summary>
        private const int HitTolerance = 10;

        /// <summary>
        /// Stick screen X minus cursor X, recorded by GetStickIndexAt. It is added back to the
        /// cursor while dragging, so the stick keeps its grab point instead of jumping to the
        /// cursor.
        /// </summary>
        private double dragOffset;

        /// <summary>
        /// -1 when no drag is in progress, otherwise the DateRange index picked on mouse down.
        /// </summary>
        private int draggedIndex;

        /// <summary>
        /// True when any stick is under the cursor or being dragged; DrawLine uses it for every
        /// stick, not only the hovered one.
        /// </summary>
        public Boolean Hovered 
        {
            get 
            {
                return hoveredIndex != -1;
            }
        }

        private int hoveredIndex = -1;

        public event Action<double, double> RangeChanged;

        public ChartRangeRenderer(ChartBase chart, DateRangeSettings settings)
        {
            this.evnorixChartBase = chart;
            this.settings = settings;
            this.labelFormat = new StringFormat();
            this.labelFormat.FormatFlags = StringFormatFlags.DirectionRightToLeft | StringFormatFlags.DirectionVertical;
            this.labelFont = TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular9F;
            // The subclass fills DateRange only when it is empty; sticks already held in settings
            // are kept.
            if (settings.DateRange.Count == 0)
            {
                this.InitializeDateRange();
            }
            this.draggedIndex = -1;
            this.ThemeChanged(false);
        }

        public abstract void SetRange(double from, double to, CashItemPointsCoverter pc = null);

        protected abstract void FireOnRangeChanged();

        protected abstract void InitializeDateRange();

        protected abstract void SetData(int index, double data);

        protected abstract string GetFormatedData(double data);

        protected abstract Font ScaleFont();

        /// <summary>
        /// When this returns true, ProcessMouseMove undoes the step that produced the value.
        /// </summary>
        protected abstract bool CheckPeriodLenth(CashItemPointsCoverter pc);

        protected abstract void CheckZeroBar(IChartWindow window);

        public void DrawLine(DateRangeStick stick, Graphics gr, ChartWindow window)
        {
            Rectangle clientRectangle = window.ClientRectangle;
            // Everything except the time-scale tag is clipped to the window client area.
            gr.SetClip(clientRectangle);
            Color color = Color.FromArgb(200, this.settings.DataRangeMainColor);
            // Because Hovered covers the whole renderer, the bands of both sticks brighten
            // together to alpha 150 when either one is hovered.
            Color color2 = Color.FromArgb(Hovered == true ? 150 : 50, settings.DataRangeMainColor);
            int screenX = (int)window.PointsConverter.GetScreenX(stick.Data, null);
            int num = 80;
            // The collapser box is centered on the stick, one font height plus 2 px wide and 15 px
            // high. Its top sits 35 px below the client top when collapsed and 123 px below (35 +
            // 80 + 8) when expanded, which leaves room for the rotated label above it.
            stick.CollapserRect = new Rectangle(screenX - this.labelFont.Height / 2 - 1, clientRectangle.Top + 35 + (this.isCollapsed == true ? 0 : num + 8), this.labelFont.Height + 2, 15);
            // This strip covers the collapser's column from the client top down to the collapser's
            // bottom edge.
            Rectangle rectangle = new Rectangle(stick.CollapserRect.X, clientRectangle.Top, stick.CollapserRect.Width, stick.CollapserRect.Bottom - clientRectangle.Top);
            // The line starts below the collapser box, and a 7 px translucent band is drawn over
            // it.
            gr.DrawLine(this.settings.DataRangeMainPen, screenX, stick.CollapserRect.Bottom, screenX, clientRectangle.Bottom);
            gr.DrawLine(new Pen(color2, 7f), screenX, stick.CollapserRect.Bottom, screenX, clientRectangle.Bottom);
            난.난낸.낿(gr, rectangle, 2, g.qf.냐(), color, color, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor, this.settings.DataRangeMainPen, false, null, null, false, false);
            난.난낸.낿(gr, stick.CollapserRect, 2, g.qf.냱(), this.settings.DataRangeMainColor, this.settings.DataRangeMainColor, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor, this.settings.DataRangeMainPen, false, null, null, false, false);
            Rectangle rectangle2 = stick.CollapserRect;
            // The collapser text is centered in the top half of the box, shifted down 2 px.
            rectangle2.Y += 2;
            rectangle2.Height /= 2;
            gr.DrawString(g.qf.냱(), this.ScaleFont(), new SolidBrush(Color.White), rectangle2, Utils.StringFormatCenterCenter);
            if (!this.isCollapsed)
            {
                GraphicsState state = gr.Save();
                Matrix matrix = new Matrix();
                // Rotating 270 degrees about (screenX, top) maps an offset (dx, dy) to (dy, -dx),
                // so the text runs upward along the stick. With a font height of 15, dx = -(80 +
                // 15 + 24) puts the text origin 119 px below the top, just above the expanded
                // collapser at 123, and dy = -7 centers the text on the line.
                matrix.RotateAt(270f, new PointF((float)screenX, (float)clientRectangle.Top), MatrixOrder.Append);
                gr.Transform = matrix;
                // DrawName lets a subclass replace ownerName with another string; AdditionalText
                // is appended in both cases.
                string text = (this.DrawName(stick) ? this.ownerName : g.qf.냐()) + stick.AdditionalText;
						gr.DrawString(
							text,
							this.labelFont,
							new SolidBrush(Color.White),
							new Point(
								screenX - num - this.labelFont.Height - 24,
								clientRectangle.Top - this.labelFont.Height / 2),
							new StringFormat());
                // Restoring the saved state removes the rotation before the time-scale tag is
                // drawn.
                gr.Restore(state);
            }
            gr.ResetClip();
            string formatedData = this.GetFormatedData(stick.Data);
            Rectangle timeScaleRect = ((ICrosshairable)this.evnorixChartBase).TimeScaleRect;
            gr.SetClip(timeScaleRect);
            // The tag is the measured text width plus 5 px, centered on the stick, and one pixel
            // shorter than the time scale at both top and bottom.
            SizeF sizeF = gr.MeasureString(formatedData, this.labelFont);
            sizeF.Width += 5f;
            Rectangle rectangle3 = new Rectangle(screenX - (int)(sizeF.Width / 2f), timeScaleRect.Top, (int)sizeF.Width, timeScaleRect.Height);
            rectangle3.Inflate(0, -1);
            // The tag is drawn only when it lies strictly inside the client area horizontally, so
            // a stick close to either edge shows no value tag.
            if (rectangle3.Left > clientRectangle.Left && rectangle3.Right < clientRectangle.Right)
            {
                난.난낸.낿(gr, rectangle3, 2, g.qf.냐(), color, color, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryBackColor, this.settings.DataRangeMainPen, false, null, null, false, false);
                rectangle3.Y++;
                gr.DrawString(formatedData, this.labelFont, new SolidBrush(Color.White), rectangle3, Utils.StringFormatCenterCenter);
            }
            gr.ResetClip();
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            // Only left clicks in the main window are handled.
            if (!this.Visible || e.Window == null || !e.Window.IsMainWindow || e.Button != NativeMouseButtons.Left)
            {
                return false;
            }
            foreach (DateRangeStick stick in this.settings.DateRange)
            {
                // A hit on a collapser takes priority over starting a drag.
                if (stick.CollapserRect.Contains(e.Location))
                {
                    this.isCollapsed = !this.isCollapsed;
                    return true;
                }
            }
            // GetStickIndexAt also records dragOffset for the stick it returns; returning true
            // claims the click.
            this.draggedIndex = this.GetStickIndexAt(e);
            return this.draggedIndex != -1;
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            if (!this.Visible)
            {
                return false;
            }
            if (e.Window == null)
            {
                return false;
            }
            if (!e.Window.IsMainWindow)
            {
                return false;
            }
            ChartWindow window = (ChartWindow)e.Window;
            // During a drag GetStickIndexAt is skipped, so the dragOffset captured at mouse down
            // is not overwritten.
            this.hoveredIndex = this.draggedIndex != -1 ? this.draggedIndex : this.GetStickIndexAt(e);
            if (this.draggedIndex == -1 || e.Window == null)
            {
                return base.ProcessMouseMove(e);
            }
            // The previous value is kept so that a move rejected by CheckPeriodLenth can be
            // undone.
            double data = this.settings.DateRange[this.draggedIndex].Data;
            // Example: a stick at x = 200 grabbed with the cursor at 195 gives dragOffset 5.
            // Moving the cursor to 245 then places the stick at the data value for x = 250.
            this.SetData(this.draggedIndex, window.PointsConverter.GetDataX((double)e.X + this.dragOffset));
            if (this.CheckPeriodLenth(window.PointsConverter as CashItemPointsCoverter))
            {
                this.SetData(this.draggedIndex, data);
            }
            // In single-border mode, after CheckZeroBar runs, both sticks take the dragged stick's
            // value.
            if (this.settings.OnlyOneBorder)
            {
                this.CheckZeroBar(e.Window);
                this.settings.DateRange[1].Data = (this.settings.DateRange[0].Data = this.settings.DateRange[this.draggedIndex].Data);
            }
            e.NeedRedraw = true;
            return base.ProcessMouseMove(e);
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            // The range is reported once per drag, on release, not on every move.
            if (this.Visible && this.draggedIndex != -1)
            {
                this.FireOnRangeChanged();
            }
            this.draggedIndex = -1;
            return base.ProcessMouseUp(e);
        }

        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            this.hoveredIndex = -1;
            base.ProcessMouseLeave(e);
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible)
            {
                return;
            }
            // A value of 0.0 in either of the first two sticks marks the range as unset, and
            // nothing is drawn. DateRange must hold at least two sticks.
            if (this.settings.DateRange[0].Data == 0.0 || this.settings.DateRange[1].Data == 0.0)
            {
                return;
            }
            // Single-border mode draws only the first stick.
            if (this.settings.OnlyOneBorder)
            {
                this.settings.DateRange[0].Side = TrackSide.Left;
                this.settings.DateRange[1].Side = TrackSide.Left;
                this.DrawLine(this.settings.DateRange[0], gr, window);
                return;
            }
            // The stick with the larger value is marked Right and the other Left, whatever their
            // order in the list.
            if (this.settings.DateRange[0].Data > this.settings.DateRange[1].Data)
            {
                this.settings.DateRange[0].Side = TrackSide.Right;
                this.settings.DateRange[1].Side = TrackSide.Left;
            }
            else
            {
                this.settings.DateRange[0].Side = TrackSide.Left;
                this.settings.DateRange[1].Side = TrackSide.Right;
            }
            // The hovered stick is drawn last so it paints on top; by default stick 1 is drawn
            // last.
            if (this.hoveredIndex == 0)
            {
                this.DrawLine(this.settings.DateRange[1], gr, window);
                this.DrawLine(this.settings.DateRange[0], gr, window);
                return;
            }
            this.DrawLine(this.settings.DateRange[0], gr, window);
            this.DrawLine(this.settings.DateRange[1], gr, window);
        }

        internal override string GetToolTip(ChartMouseNativeEventArgs a)
        {
            if (a.Window == null)
            {
                return base.GetToolTip(a);
            }
            if (!a.Window.IsMainWindow)
            {
                return base.GetToolTip(a);
            }
            if (!this.Visible)
            {
                return base.GetToolTip(a);
            }
            // Outside a drag, a tooltip appears only when the cursor is within HitTolerance of a
            // stick.
            if (this.draggedIndex == -1)
            {
                if (this.GetStickIndexAt(a) == -1)
                {
                    return base.GetToolTip(a);
                }
            }
            foreach (DateRangeStick stick in this.settings.DateRange)
            {
                if (stick.CollapserRect.Contains(a.Location))
                {
                    // The text shown depends on whether the labels are currently collapsed.
                    return isCollapsed
                        ? loc.@_(g.qf.냤낔(), null, g.qf.냤냠())
                        : loc.@_(g.qf.냤냱(), null, g.qf.냤냠());
                }
            }
            return base.GetToolTip(a);
        }

        protected virtual bool DrawName(DateRangeStick stick)
        {
            return true;
        }

        protected void OnCallRangeChanged(double value1, double value2)
        {
            // The event is raised only when it has a subscriber and the renderer is visible.
            if (this.RangeChanged != null)
            {
                if (this.Visible)
                {
                    this.RangeChanged(value1, value2);
                }
            }
        }

        private int GetStickIndexAt(ChartMouseNativeEventArgs a)
        {
            if (a.Window == null)
            {
                return -1;
            }
            // A position outside the client area never hits a stick, even when it is within
            // HitTolerance.
            if (!a.Window.ClientRectangle.Contains(a.Location))
            {
                return -1;
            }
            ChartWindow window = (ChartWindow)a.Window;
            for (int i = 0; i < this.settings.DateRange.Count; i++)
            {
                // Sticks are tested in list order and the first one within HitTolerance wins. When
                // none matches, dragOffset keeps the distance to the last stick tested.
                long screenX = (long)window.PointsConverter.GetScreenX(this.settings.DateRange[i].Data, null);
                this.dragOffset = (double)(screenX - a.X);
                if (Math.Abs(this.dragOffset) <= (double)HitTolerance)
                {
                    return i;
                }
            }
            return -1;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // This replaces the font assigned in the constructor, which calls this method last.
            this.labelFont = TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular1125F;
        }
    }
}
