/*
 * Draws a stop-loss or take-profit plate on the chart as one horizontal row: a collapse glyph
 * button, an optional trailing stop button, three text cells and a close button, with a separate
 * price label on either side and an optional price line. Draw lays the controls out left to right,
 * and each control's width feeds the next one's position; the combined Rectangle and the hit tests
 * read those positions afterwards. Mouse hover and click checks go through CheckIsMouseIn and
 * CheckMouseDown, which set the per-control hover and highlight flags that the next Draw uses.
 * Collapsing keeps only the glyph button, and the price label when hovered.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    /// <summary>
    /// Visual representation of the SLTP
    /// The view can be collapsed
    /// </summary>
    class SlTpTradingToolControl : CollapsibleTradingObject, IThemeChanged
    {
        /// <summary>
        /// Toggles IsCollapsed on mouse down; its text changes between the default glyph and the
        /// collapse or uncollapse glyph depending on hover and state.
        /// </summary>
        private ButtonController glyphButtonController;
        /// <summary>
        /// Shown only for SL; Draw places it only when trailing stop is active or allowed.
        /// </summary>
        private ChangableToggleButtonController trailingStopButtonController;
        private TextRectangleController textController;
        private TextRectangleController textController2;
        private TextRectangleController textController3;
        private ButtonController closeGlyphButtonController;
        private IOrder orderBeforeOrNull;
        private IOrder order;
        private ChartTradingToolsRenderer renderer;
        private readonly SlTpTradingToolStyle style;
        /// <summary>
        /// Cached from the chart window in each Draw so that hit testing of the price line between
        /// draws has the window bounds; it stays an empty rectangle until the first Draw.
        /// </summary>
        private Rectangle chartWindowRectangle;

        /// <summary>
        /// Represent SL or TP
        /// </summary>
        public bool IsSl { get; set; }

        /// <summary>
        /// In case of SL, represent it can be updated by Trailing Stop
        /// </summary>
        public bool IsTrailingStop { get; set; }

        /// <summary>
        /// In case of SL, represent it can converted to TS
        /// </summary>
        public bool AllowTrailingStop
        {
            get
            {
                return allowTrailingStop;
            }
            set
            {
                allowTrailingStop = value;
                // This resolves to the private UpdateControlsVisibility declared below, which
                // depends on IsSl and IsCollapsed, not on this value; whether the button is laid
                // out is decided in Draw.
                UpdateControlsVisibility();
            }
        }
        bool allowTrailingStop = false;

        /// <summary>
        /// Bounds of the control which represent the entire object 
        /// and used for mouse processing
        /// </summary>
        public override Rectangle Rectangle
        {
            get
            {
                // Takes the leftmost edge of the glyph button and the price label, the price label
                // counting only when it is shown.
                int left = glyphButtonController.Rectangle.Left;

                if (style.ShowPriceLabel)
                {
                    if (priceController.Rectangle.Left < left)
                        left = priceController.Rectangle.Left;
                }

                // Takes the rightmost edge of the close button and the price label, so a
                // right-aligned or left-aligned label is covered either way.
                int right = closeGlyphButtonController.Rectangle.Right;
                if (style.ShowPriceLabel)
                {
                    if (priceController.Rectangle.Right > right)
                        right = priceController.Rectangle.Right;
                }

                // For example, glyph left 100, price label left 40 and close right 220 give width
                // 180; when collapsed, only the glyph button width is used.
                int width = right - left;
                if (IsCollapsed)
                    width = glyphButtonController.Rectangle.Width;

                // The origin is Location, not the computed left edge, and one extra pixel is added
                // to the width so the right border lies inside the bounds.
                return new Rectangle(Location, new Size(width + 1, Height));
            }
            set
            {
                base.Rectangle = value;
            }
        }
        
        /// <summary>
        /// Represent state when object is collapsed
        /// </summary>
        public override bool IsCollapsed
        {
            get
            {
                return base.IsCollapsed;
            }

            set
            {
                // Only a real change does any work, so setting the same value again does not
                // rebuild the glyph edges or visibility.
                if (base.IsCollapsed != value)
                {
                    // The base setter updates the glyph button edges and the price label
                    // visibility; the call after it hides or shows the trailing stop button
                    // through this class's private method.
                    base.IsCollapsed = value;
                    UpdateControlsVisibility();
                    // Text cells and the close button exist only in expanded state; the glyph
                    // button always stays visible.
                    textController.IsVisible = !value;
                    textController2.IsVisible = !value;
                    textController3.IsVisible = !value;
                    closeGlyphButtonController.IsVisible = !value;
                }
            }
        }

        public event EventHandler<EventArgs> OnTrailingStopChanged;

        /// <summary>
        /// Shows that price Chart Panel is hovered 
        /// and associated product's symbol should be highlighted in the Chart Panel
        /// </summary>
        public override bool HighlightRequired
        {
            get
            {
                return base.HighlightRequired;
            }
            set
            {
                // Only one part can be highlighted when the close button is hovered: everything
                // else is cleared and only the close button is highlighted; otherwise all parts
                // follow the value together.
                base.HighlightRequired = value;
                //it's impossible to enable highlight for several parts
                if (value && closeGlyphButtonController.IsHovered)
                {
                    //"priceController.HighlightRequired = value;" it's missing by design
                    glyphButtonController.HightlightRequired =
                            trailingStopButtonController.HightlightRequired =
                            textController3.HightlightRequired =
                            textController2.HightlightRequired =
                            textController.HightlightRequired =
                        false;

                    closeGlyphButtonController.HightlightRequired = true;
                }
                else
                {
                    glyphButtonController.HightlightRequired =
                    trailingStopButtonController.HightlightRequired =
                    textController.HightlightRequired =
                    textController2.HightlightRequired =
                    textController3.HightlightRequired =
                    closeGlyphButtonController.HightlightRequired = value;
                    //"priceController.HighlightRequired = value;" it's missing by design
                }
            }
        }

        /// <summary>
        /// Create object
        /// </summary>
        /// <param name="isSl"></param>
        /// <param name="renderer"></param>
        /// <param name="orderBeforeOrNull">order before, should be null for Add or New mode</param>
        /// <param name="order">active order</param>
        /// <param name="style"></param>
        public SlTpTradingToolControl(bool isSl, ChartTradingToolsRenderer renderer, IOrder orderBeforeOrNull, IOrder order, SlTpTradingToolStyle style)
        {
            // IsSl and style must be set first because the visibility update below and Initialize
            // read them.
            IsSl = isSl;
            this.style = style;

            glyphButtonController = new ButtonController();

            trailingStopButtonController = new ChangableToggleButtonController();
            // Runs as soon as the trailing stop button exists, because this visibility method only
            // touches that button.
            UpdateControlsVisibility();
            
            textController = new TextRectangleController();
            textController2 = new TextRectangleController();
            textController3 = new TextRectangleController();

            closeGlyphButtonController = new ButtonController();

            this.orderBeforeOrNull = orderBeforeOrNull;
            this.order = order;
            this.renderer = renderer;

            //init
            Initialize();
            // Called after every controller is created, since Initialize wires handlers on them
            // and sets their text; this call resolves to the OnThemeChanged declared in this
            // class.
            OnThemeChanged();

            //default
            IsHovered = false;
        }

        protected override void UpdateGleyphButtonEdges()
        {
            // Collapsed, the glyph button stands alone, so all its edges are drawn; expanded, only
            // its left edges are drawn because the row continues to its right.
            if (IsCollapsed)
                glyphButtonController.EdgeFilter = RectangleEdgeFilter.All;
            else
                glyphButtonController.EdgeFilter = RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.BottomLeft;
        }

        /// <summary>
        /// Should run once: each call adds the mouse-down handlers again with +=.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // SL and TP use the lcFirst and ucFirst forms of Glyph, which gives the two kinds
            // different glyph text.
            glyphButtonController.Text = IsSl ? Glyph.lcFirst() : Glyph.ucFirst();
            glyphButtonController.OnMouseDown += GlyphButton_OnClick;

            closeGlyphButtonController.Text = CloseCrossGlyph;
            // The close button closes the row on the right, so only its right edges are drawn,
            // mirroring the expanded glyph button.
            closeGlyphButtonController.EdgeFilter = RectangleEdgeFilter.TopRight | RectangleEdgeFilter.BottomRight;
            closeGlyphButtonController.DrawTextOnHover = true;
            closeGlyphButtonController.OnMouseDown += CloseGlyphButton_OnClick;

            // The first two text cells are right-aligned and the third left-aligned, matching the
            // order in which SetInfoText fills them.
            textController.stringFormat.Alignment = StringAlignment.Far;
            textController2.stringFormat.Alignment = StringAlignment.Far;
            textController3.stringFormat.Alignment = StringAlignment.Near;

            trailingStopButtonController.OnMouseDown += TrailingStopButtonController_OnClick;

            priceController.EdgeFilter = RectangleEdgeFilter.All;
        }

        /// <summary>
        /// Check if mouse down was in this object
        /// </summary>
        /// <param name="e">mouse event arguments</param>
        /// <returns></returns>
        public override bool CheckMouseDown(ChartMouseNativeEventArgs e)
        {

            //needed for dragging sl-tp
            IsMouseCaptured =
                closeGlyphButtonController.CheckMouseDown(e) ||
                glyphButtonController.CheckMouseDown(e) ||
                textController.CheckIsMouseIn(e.Location) ||
                textController3.CheckIsMouseIn(e.Location) ||
                textController2.CheckIsMouseIn(e.Location) ||
                trailingStopButtonController.CheckMouseDown(e) ||
                priceController.CheckMouseDown(e) ||
                CheckIsLineSelected(e.Location);

            // The chain short-circuits, so controls after the first hit are not queried; the close
            // button is checked first and wins over anything overlapping it, and the price line is
            // checked last.
            return IsMouseCaptured;
        }

        /// <summary>
        /// Mouse up processor
        /// </summary>
        public override void ProcessMouseUp()
        {
            // Releases capture so a later mouse move is no longer treated as a drag of this
            // object.
            base.ProcessMouseUp();
            IsMouseCaptured = false;
        }

        /// <summary>
        /// Check if there is our object in point
        /// </summary>
        /// <param name="point"></param>
        /// <returns>true if our object is in point</returns>
        public override bool CheckIsMouseIn(Point point)
        {

            //reset
            ClearHoverState();

            // A hit on the price line counts as a body hit, so the line can be grabbed as well as
            // the plate.
            var isBodyHovered = Rectangle.Contains(point) || CheckIsLineSelected(point);
            var isGlyphButtonHovered = glyphButtonController.CheckIsMouseIn(point);
            var isTextHovered = textController.CheckIsMouseIn(point);
            var isText2Hovered = textController2.CheckIsMouseIn(point);
            var isText3Hovered = textController3.CheckIsMouseIn(point);
            var isCloseGlyphButtonHovered = closeGlyphButtonController.CheckIsMouseIn(point);
            var isTrailingStopButtonHovered = trailingStopButtonController.CheckIsMouseIn(point);
            var isPriceControllerHovered = priceController.CheckIsMouseIn(point);

            // Hovering any text cell or the price label highlights the whole row as one body.
            if (isTextHovered || isText2Hovered || isText3Hovered || isPriceControllerHovered)
            {
                IsBodyHovered = true;
                glyphButtonController.IsHovered = textController.IsHovered = textController2.IsHovered =
                    textController3.IsHovered =
                    trailingStopButtonController.IsHovered = closeGlyphButtonController.IsHovered = true;
            }

            if (isTrailingStopButtonHovered)
                trailingStopButtonController.IsHovered = true;

            // Hovering the glyph button shows the uncollapse glyph when collapsed and the collapse
            // glyph when expanded; ClearHoverState restores the default glyph on the next check.
            if (isGlyphButtonHovered)
            {
                glyphButtonController.Text = IsCollapsed ? UncollapseGlyph.lcFirst() : CollapseGlyph.ucFirst();
                glyphButtonController.IsHovered = true;
            }

            // The close button is handled last and overrides the body hover, so only it appears
            // hovered when the pointer is on it.
            if (isCloseGlyphButtonHovered)
            {
                closeGlyphButtonController.IsHovered = true;
                textController.IsHovered = textController2.IsHovered = textController3.IsHovered = glyphButtonController.IsHovered = trailingStopButtonController.IsHovered = false;
            }

            // The price label is tested separately because it can sit outside the plate's
            // Rectangle in its own position.
            return isBodyHovered || isPriceControllerHovered;
        }

        /// <summary>
        /// Get pen that used for drawing
        /// </summary>
        public Pen GetOrSetPen()
        {
            // Returning null here is how CheckIsLineSelected learns that no line is drawn.
            if (!style.ShowPriceLine)
                return null;
            return style.PriceLinePen;
        }

        /// <summary>
        /// Calculates the y value used when drawing the line
        /// </summary>
        private int GetLineY()
        {
            // The line runs through the vertical middle of the price label, one pixel lower; for a
            // label with top 50 and height 17 this gives 50 + 8 + 1 = 59.
            return (priceController.Rectangle.Top + priceController.Rectangle.Height / 2) + 1;
        }

        /// <summary>
        /// Check if mouse pointer is on the cross line
        /// </summary>
        private bool CheckIsLineSelected(Point point)
        {
            // The line can be hit only when the plate is expanded, the style shows the line and
            // allows moving by it, DrawPriceLine is on and a pen exists.
            var pen = GetOrSetPen();

            //check price line
            return !IsCollapsed && style.ShowPriceLine && style.MovedByLine && DrawPriceLine
                && pen != null && TradingObjectControl.CheckIsLineSelectedHelper(point, Rectangle, chartWindowRectangle, GetLineY(), GetOrSetPen(), style.PriceLineType);
        }

        /// <summary>
        /// Calculates priceController Width and then All buttons, and using this calculations draw object 
        /// </summary>
        /// <param name="gr"></param>
        /// <param name="chartWindow"></param>
        public void Draw(Graphics gr, ChartWindow chartWindow)
        {
            //keep up to date
            chartWindowRectangle = chartWindow.ClientRectangle;

            // Every control is placed from this running X position, which grows by each control's
            // width after it is drawn.
            var left = Location.X;

            //SL TP label is right
            if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right && !IsCollapsed && style.ShowPriceLabel)
            {
                // With right alignment the price label sits to the left of the row, so the row is
                // shifted by the label width plus spacing and one pixel; the width read here is
                // the one from the label's last layout.
                left += priceController.Rectangle.Width + SPACE_BETWEEN_CONTOLS + 1;
            }

            // All controls share this height, three pixels taller than the text font.
            Height = style.FontsProvider.TextFont.Height + 3;

            //draw glyph button
            glyphButtonController.Location = new Point(left, Location.Y);

            //draw shadow as one solid control
            if ((IsHovered && style.ShowPriceLabel) || ! IsCollapsed)
            {
                // The shadow uses Rectangle, which at this point combines the glyph button's new
                // location with the close button and price label positions from the last layout.
                shadowController.Draw(gr, style.PlateBackgroundStyle.Brush, Rectangle);
            }


            //specific to glyphs: Glyph size is 15f by default
            glyphButtonController.TextYCorrection = Global.GetTextYCorrection(style.FontsProvider.GlyphFont.Size);
            // The glyph corrections depend on the glyph font size and must be set before Draw,
            // which uses them to position the glyph text.
            glyphButtonController.TextXCorrection = Global.GetTextXCorrection();

            // The glyph button's width is known only after this Draw, so the running position
            // advances afterwards.
            glyphButtonController.Draw(gr, style.PlateStyle.Brush, style.PlateHoverStyle.Brush, style.PlateStyle.Pen, style.PlateHoverStyle.Pen,
                style.PlateTextStyle.Brush, style.PlateTextHoverStyle.Brush, Height, style.FontsProvider.GlyphFont);

            //draw trailing stop button
            left += glyphButtonController.Rectangle.Width;

            // The trailing stop button exists only for SL and is laid out only when trailing stop
            // is on or allowed; otherwise the text cells start right after the glyph button.
            if (IsSl)
            {
                if (IsTrailingStop || AllowTrailingStop)
                {
                    trailingStopButtonController.Location = new Point(left, Location.Y);
                    // The toggle state shows whether trailing stop is active, and the enabled
                    // state whether it may be switched.
                    trailingStopButtonController.IsToggle = IsTrailingStop;
                    trailingStopButtonController.Enabled = AllowTrailingStop;
                    trailingStopButtonController.Draw(gr, style.PlateStyle.Brush, style.PlateHoverStyle.Brush, style.PlateStyle.Pen, style.PlateHoverStyle.Pen,
                    style.PlateTextStyle.Brush, style.PlateTextHoverStyle.Brush, Height, style.FontsProvider.GlyphFont);
                    left += trailingStopButtonController.Rectangle.Width;
                }
            }

            //draw info controllers
            textController.Location = new Point(left, Location.Y);
            textController.Draw(gr, style.PlateStyle.Brush, style.PlateHoverStyle.Brush, style.PlateStyle.Pen, style.PlateHoverStyle.Pen,
                style.PlateTextStyle.Brush, style.PlateTextHoverStyle.Brush, Height, style.FontsProvider.TextFont);
            // Each text cell is placed right after the previous one, so an empty cell still
            // affects the row only by its own drawn width.
            left += textController.Rectangle.Width;

            textController2.Location = new Point(left, Location.Y);
            textController2.Draw(gr, style.PlateStyle.Brush, style.PlateHoverStyle.Brush, style.PlateStyle.Pen, style.PlateHoverStyle.Pen,
                style.PlateTextStyle.Brush, style.PlateTextHoverStyle.Brush, Height, style.FontsProvider.TextFont);
            left += textController2.Rectangle.Width;

            textController3.Location = new Point(left, Location.Y);
            textController3.Draw(gr, style.PlateStyle.Brush, style.PlateHoverStyle.Brush, style.PlateStyle.Pen, style.PlateHoverStyle.Pen,
                style.PlateTextStyle.Brush, style.PlateTextHoverStyle.Brush, Height, style.FontsProvider.TextFont);
            left += textController3.Rectangle.Width;

            //draw close button
            closeGlyphButtonController.Location = new Point(left, Location.Y);

            //specific to glyphs: Glyph size is 15f by default
            closeGlyphButtonController.TextYCorrection = Global.GetTextYCorrection(style.FontsProvider.GlyphFont.Size);
            // The close button gets the same glyph corrections as the glyph button so both glyphs
            // line up.
            closeGlyphButtonController.TextXCorrection = Global.GetTextXCorrection();

            closeGlyphButtonController.Draw(gr, style.PlateStyle.Brush, style.PlateHoverStyle.Brush, style.PlateStyle.Pen, style.PlateHoverStyle.Pen,
                style.PlateTextStyle.Brush, style.PlateTextHoverStyle.Brush, Height, style.FontsProvider.GlyphFont);
            // The final running position is not read afterwards; the price label is placed from
            // the drawn button rectangles.
            left += closeGlyphButtonController.Rectangle.Width;



            //place the price label according to the alignment
            if (renderer != null && renderer.TradingToolsAlignment == TradingToolsAlignment.Right)
            {
                // Right alignment puts the label left of the glyph button by its width and the
                // spacing; otherwise it follows the glyph button when collapsed and the close
                // button, with one extra pixel, when expanded.
                priceController.Location = new Point(glyphButtonController.Location.X - priceController.Rectangle.Width - SPACE_BETWEEN_CONTOLS, Location.Y);
            }
            else
            {
                // Collapsed, the close button is hidden, so the label attaches to the glyph button
                // instead.
                if (IsCollapsed)
                {
                    priceController.Location = new Point(glyphButtonController.Rectangle.Right + SPACE_BETWEEN_CONTOLS, Location.Y);
                }
                else
                {
                    priceController.Location = new Point(closeGlyphButtonController.Rectangle.Right + SPACE_BETWEEN_CONTOLS + 1, Location.Y);
                }
            }

            //draw price label
            if (style.ShowPriceLabel)
            {
                // The label is placed even when it is not drawn, so its rectangle stays current
                // for Rectangle and hit testing.
                priceController.Draw(gr, 
                    style.PriceLabelBackgroundStyle.Brush,
                    style.PriceLabelBackgroundStyle.Pen,
                    style.PriceLabelTextStyle.Brush, Height, style.FontsProvider.TextFont);
            }

            //draw price line
            if (style.ShowPriceLine && !IsCollapsed && DrawPriceLine)
            {
                // The line is drawn only for an expanded plate with both the style and
                // DrawPriceLine allowing it, the same conditions the line hit test uses.
                TradingObjectControl.DrawPriceLineHelper(gr, Rectangle, chartWindow.ClientRectangle, GetLineY(), GetOrSetPen(), style.PriceLineType);
            }
        }

        /// <summary>
        /// Apply theme colors
        /// </summary>
        public void OnThemeChanged()
        {

        }

        /// <summary>
        /// Sets the text for info controls
        /// </summary>
        public void SetInfoText(List<string> texts)
        {
            // An empty list changes nothing and keeps the previous texts.
            if (texts.Count == 0) return;

            // A single entry is the price label text only; a list of exactly two entries changes
            // nothing.
            if (texts.Count == 1)
            {
                priceController.Text = texts[0];
                return;
            }

            // With three or more entries, the first goes to the second cell, the second to the
            // third cell and the third to the first cell; for example "A", "B", "C" are shown left
            // to right as C, A, B.
            if (texts.Count >= 3)
            {
                textController2.Text = texts[0];
                textController3.Text = texts[1];
                textController.Text = texts[2];
            }

            // A fourth entry, if present, becomes the price label text.
            if (texts.Count > 3)
                priceController.Text = texts[3];        
        }

        /// <summary>
        /// Reset all hover properties to their default states
        /// </summary>
        private void ClearHoverState()
        {
            // Clears every hover flag and restores the default glyph text so that each
            // CheckIsMouseIn starts from a clean state.
            IsBodyHovered = false;

            glyphButtonController.Text = IsSl ? Glyph.lcFirst() : Glyph.ucFirst();

            glyphButtonController.IsHovered = textController.IsHovered = textController2.IsHovered =
                textController3.IsHovered =
                trailingStopButtonController.IsHovered = closeGlyphButtonController.IsHovered = false;
        }

        private void TrailingStopButtonController_OnClick(object sender, EventArgs e)
        {
            // Only raises the event; IsTrailingStop is not changed here, so a subscriber must
            // update it.
            OnTrailingStopChanged?.Invoke(this, new EventArgs());
        }


        private void UpdateControlsVisibility()
        {
            // Hides the trailing stop button for TP and while collapsed; calls in this class bind
            // here, while the base setters call the base version that sets the price label
            // visibility.
            trailingStopButtonController.IsVisible = IsSl && !IsCollapsed;
        }
    }
}
