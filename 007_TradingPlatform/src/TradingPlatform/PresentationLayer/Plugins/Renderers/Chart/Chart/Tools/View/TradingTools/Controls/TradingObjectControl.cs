/*
 * Abstract base for a chart trading-tool label built from child controllers: a glyph button, a
 * close button, an optional price label, stop-loss and take-profit previews and an OCO button. Its
 * properties push state such as trade side, collapse, one-position mode and price-line drawing
 * down to those children, and Rectangle derives the combined size from them. The constructor
 * creates the children and applies the theme. Initialize sets texts and corner rounding, and
 * SubscribeEvents wires their mouse-down handlers. Protected setters raise the SL, TP and OCO
 * capture flags, ProcessMouseUp clears them, and ProcessSlTpMoving drags a captured preview with
 * the cursor. Static helpers draw and hit-test the horizontal price line.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.Serialization;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    /// <summary>
    /// Class for representing most of core functionality of TradingObjectControl.
    /// </summary>
    public abstract class TradingObjectControl : CollapsibleTradingObject
    {
        /// <summary>
        /// The main button; its left edge is the left bound of Rectangle unless a shown price label
        /// extends further left.
        /// </summary>
        protected TradingButtonController glyphController;
        /// <summary>
        /// The close button; its right edge bounds Rectangle, its vertical middle sets the price
        /// line's Y, and it is hidden while collapsed.
        /// </summary>
        protected TradingButtonController closeGlyphController;

        protected SlTPPreviewController slPreviewController;
        protected SlTPPreviewController tpPreviewController;
        protected ButtonWithCustomWidthController ocoGlyphController;

        /// <summary>
        /// A value of -1 means no stop-loss price, and ProcessSlTpMoving will not expand the SL
        /// preview while it holds that value.
        /// </summary>
        private double currentSLPrice = -1;
        public double CurrentSLPrice { get => currentSLPrice; set => currentSLPrice = value; }

        private double currentTPPrice = -1;
        public double CurrentTPPrice { get => currentTPPrice; set => currentTPPrice = value; }

        /// <summary>
        /// These capture flags change only through the protected setters below, and ProcessMouseUp
        /// resets all three.
        /// </summary>
        private bool isSlCaptureMouse;
        private bool isTPCaptureMouse;
        private bool isOCOCaptureMouse;
        protected readonly TradingToolBaseStyle tradingToolStyle;
        protected readonly BracketsTradingToolStyle bracketsTradingToolStyle;


        private bool isBuy;

        private bool onePositionMode;

        /// <summary>
        /// Filled by Localize with the translated "Not valid price" message.
        /// </summary>
        protected string invalidPriceText;

        public abstract bool AllowSL { get; }
        public abstract bool AllowTP { get; }
        public abstract bool AlreadyHasTp { get; }
        public abstract bool AlreadyHasSl { get; }
        public abstract void SetDescription(List<string> description);


        /// <summary>
        /// Compound rectangle of glyph controller, close button and sl/tp preview controllers.
        /// </summary>
        public override System.Drawing.Rectangle Rectangle
        {
            // The width starts as the span from the glyph's left to the close button's right,
            // widened by the price label when it is shown. A collapsed tool is only as wide as the
            // glyph. When expanded, it adds each allowed but absent TP or SL preview's collapsed
            // width plus a 4-pixel gap, the OCO button plus 4, 1 pixel, and 1 more with OCO. For
            // example, glyph left 100, close right 160, a missing TP of collapsed width 30, an
            // existing SL and no OCO give 60+34+1 = 95.
            get
            {
                var min = glyphController.Rectangle.Left;
                if (tradingToolStyle.ShowPriceLabel)
                {
                    if (priceController.Rectangle.Left < min)
                        min = priceController.Rectangle.Left;
                }

                var max = closeGlyphController.Rectangle.Right;
                if (tradingToolStyle.ShowPriceLabel)
                {
                    if (priceController.Rectangle.Right > max)
                        max = priceController.Rectangle.Right;
                }

                var width = max - min;
                if (IsCollapsed)
                    width = glyphController.Rectangle.Width;
                if (!IsCollapsed)
                {
                    width += !AlreadyHasTp && AllowTP ? tpPreviewController.CollpasedWidth + 4 : 0;
                    width += !AlreadyHasSl && AllowSL ? slPreviewController.CollpasedWidth + 4 : 0; // + 4 is the gap betwen prices
                    width += AllowOCO ? ocoGlyphController.Rectangle.Width + 4 : 0; // + 4 is the gap betwen prices
                    width++;
                    if (AllowOCO) //1 pixel is the line  
                        width++;
                }

                return new Rectangle(Location, new System.Drawing.Size(width, this.Height));
            }
            // The stored value goes to the base, but the getter above always recomputes the size
            // from the children.
            set { base.Rectangle = value; }
        }

        private bool allowOCO;
        ///<inheritdoc cref="TradingPlatform.BusinessLayer.Utils.TradingApiHelpers.JsObjectConvertable.EnableOco"/>
        public virtual bool AllowOCO
        {
            get => allowOCO;
            set { allowOCO = value; }
        }
        public override bool IsCollapsed
        {
            get { return base.IsCollapsed; }
            set
            {
                // Collapsing also hides the close button, and expanding shows it again.
                base.IsCollapsed = value;
                closeGlyphController.IsVisible = !value;
            }
        }

        /// <summary>
        /// SL controller when it is collapsed
        /// </summary>
        public bool IsSlCollapsed
        {
            get => slPreviewController.IsCollapsed;
            set => slPreviewController.IsCollapsed = value;
        }

        /// <summary>
        /// TP controller when it is collapsed
        /// </summary>
        public bool IsTpCollapsed
        {
            get => tpPreviewController.IsCollapsed;
            set => tpPreviewController.IsCollapsed = value;
        }

        /// <summary>
        /// SL controller when it is hover
        /// </summary>
        public bool IsSlHovered
        {
            get => slPreviewController.IsHover;
            set => slPreviewController.IsHover = value;
        }

        /// <summary>
        /// Tp controller when it is hover
        /// </summary>
        public bool IsTpHovered
        {
            get => tpPreviewController.IsHover;
            set => tpPreviewController.IsHover = value;
        }
        public bool IsSlCaptureMouse
        {
            get => isSlCaptureMouse;
            protected set => isSlCaptureMouse = value;
        }
        public bool IsTpCaptureMouse
        {
            get => isTPCaptureMouse;
            protected set => isTPCaptureMouse = value;
        }
        public bool IsOCOCaptureMouse
        {
            get => isOCOCaptureMouse;
            protected set => isOCOCaptureMouse = value;
        }
        public virtual bool IsBuy
        {
            get => isBuy;
            set
            {
                // Repeated sets of the same value are ignored, so the child glyphs are only
                // updated on a real change.
                if (isBuy == value)
                    return;
                glyphController.IsBuy = closeGlyphController.IsBuy = isBuy = value;
            }
        }

        /// <summary>
        /// Does platform support only 1 position per account?
        /// </summary>
        public bool OnePositionMode
        {
            get => onePositionMode;
            set
            {
                // A change is passed to both previews through UseLmtStpInsteadOfSTp.
                if (onePositionMode == value)
                    return;
                onePositionMode = value;
                slPreviewController.UseLmtStpInsteadOfSTp = value;
                tpPreviewController.UseLmtStpInsteadOfSTp = value;
            }
        }
        /// <summary>
        /// Both glyph buttons are created with the current isBuy, which is still false here, so
        /// they start on the sell side until IsBuy is set to true. OnThemeChanged comes last
        /// because it styles the SL, TP and OCO controllers, which must already exist.
        /// </summary>
        public TradingObjectControl(TradingToolBaseStyle tradingToolStyle, BracketsTradingToolStyle bracketsTradingToolStyle)
        {
            this.tradingToolStyle = tradingToolStyle;
            this.bracketsTradingToolStyle = bracketsTradingToolStyle;
            this.glyphController = new TradingButtonController(isBuy);
            this.closeGlyphController = new TradingButtonController(isBuy);
            this.ocoGlyphController = new ButtonWithCustomWidthController();
            this.priceController = new InfoRectangleController();
            this.slPreviewController = new SlTPPreviewController(true, this.bracketsTradingToolStyle.StopLoss);
            this.tpPreviewController = new SlTPPreviewController(false, this.bracketsTradingToolStyle.TakeProfit);
            this.IsHovered = false;
            OnThemeChanged();
        }
        public override void Initialize()
        {
            // The base runs first, then the glyph corners are chosen from the current collapse
            // state.
            base.Initialize();
            UpdateGleyphButtonEdges();
            glyphController.Text = Glyph;
            this.closeGlyphController.Text = "×";
            // The close button rounds only its right corners, matching the expanded glyph, which
            // rounds only its left corners.
            this.closeGlyphController.EdgeFilter = RectangleEdgeFilter.TopRight | RectangleEdgeFilter.BottomRight;
            this.closeGlyphController.DrawTextOnHover = true;

            this.ocoGlyphController.Text = TradingPlatform.PresentationLayer.Renderers.Chart.OrderIcon.GroupFontChar.ToString();
            priceController.EdgeFilter = RectangleEdgeFilter.All;
        }

        /// <summary>
        /// Its signature matches the OnMouseDown handler, so a press on the OCO button raises
        /// OnOCOContextMenu.
        /// </summary>
        protected virtual void ShowOCOContextMenu(object sender, EventArgs e)
        {
            InvokeOnOCOContextMenu();
        }

        /// <summary>
        /// Updates edges for glyphButton.
        /// </summary>
        protected override void UpdateGleyphButtonEdges()
        {
            // A collapsed glyph stands alone, so all four corners are rounded.
            if (this.IsCollapsed)
                this.glyphController.EdgeFilter = RectangleEdgeFilter.All;
            else
                this.glyphController.EdgeFilter = RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.BottomLeft;
        }

        public override void ProcessMouseUp()
        {
            // The capture flags are cleared before the base handles the release.
            this.IsSlCaptureMouse = false;
            this.IsTpCaptureMouse = false;
            this.IsOCOCaptureMouse = false;
            base.ProcessMouseUp();
        }

        #region Events
        /// <summary>
        /// Subscribes events from trading tool buttons.
        /// </summary>
        protected virtual void SubscribeEvents()
        {
            // Each call adds the handlers again, because += on an event adds duplicates.
            this.glyphController.OnMouseDown += GlyphButton_OnClick;
            this.closeGlyphController.OnMouseDown += CloseGlyphButton_OnClick;
            this.ocoGlyphController.OnMouseDown += ShowOCOContextMenu;
        }
        #endregion

        #region Draw TradingObject
        /// <summary>
        /// Draws trading tool object on specified context
        /// </summary>
        public virtual void Draw(Graphics gr, ChartWindow window)
        {
            // The base drawing covers only the price line, and only when the tool is expanded and
            // both the style's ShowPriceLine and DrawPriceLine are on.
            if (!this.IsCollapsed && this.tradingToolStyle.ShowPriceLine && this.DrawPriceLine)
                DrawPriceLineHelper(gr, Rectangle, window.ClientRectangle, GetLineYCoord(), GetPriceLinePen(), this.tradingToolStyle.PriceLineType);
        }

        /// <summary>
        /// Vertical coord for price line
        /// </summary>
        protected int GetLineYCoord()
        {
            // The Y is the close button's middle plus one pixel; a top of 40 and a height of 17
            // give 40+8+1 = 49.
            return this.closeGlyphController.Rectangle.Top + this.closeGlyphController.Rectangle.Height / 2 + 1;
        }
        /// <summary>
        /// Draws price line for currently hovered trading tool.
        /// </summary>
        public static void DrawPriceLineHelper(Graphics gr, Rectangle cachedRectangle, Rectangle cachedClientRectangle, int lineYCoord, Pen pricePen, TradingToolBaseStylePriceLineType priceLineType)
        {
            // The right segment runs from one pixel past the tool's right edge to the client
            // area's right edge. The left segment is drawn only for LeftRight lines with more than
            // 10 pixels to the left of the tool, running from 5 pixels inside the client's left
            // edge to 2 pixels before the tool.
            var point = new Point(cachedRectangle.Right + 1, lineYCoord);
            var point2 = new Point(cachedClientRectangle.Right, lineYCoord);
            gr.DrawLine(pricePen, point, point2);
            if (priceLineType == TradingToolBaseStylePriceLineType.LeftRight && cachedRectangle.Left - cachedClientRectangle.Left > 10)
            {
                point = new Point(cachedClientRectangle.Left + 5, lineYCoord);
                point2 = new Point(cachedRectangle.Left - 2, lineYCoord);
                gr.DrawLine(pricePen, point, point2);
            }
        }

        /// <summary>
        /// Checks that line is selected
        /// </summary>
        public static bool CheckIsLineSelectedHelper(Point point, Rectangle cachedRectangle, Rectangle cachedClientRectangle, int lineYCoord, Pen pricePen, TradingToolBaseStylePriceLineType priceLineType)
        {
            // Point.IsEmpty is true at (0,0), so a point at the origin never counts as a hit, and
            // a null pen means no line was drawn.
            if (point.IsEmpty || cachedClientRectangle.IsEmpty || cachedClientRectangle.IsEmpty || pricePen is null)
                return false;

            bool result = false;

            // The tolerance is a squared distance: pen width squared, truncated, plus one. A width
            // of 2 gives 5, and a width of 1.5 gives 2+1 = 3.
            var dist = (int)Math.Pow(pricePen.Width, 2) + 1;

            var point1 = new Point(cachedRectangle.Right + 1, lineYCoord);
            var point2 = new Point(cachedClientRectangle.Right, lineYCoord);
            // The results are combined with |=, so a hit on either segment selects the line.
            result |= ChartMath.CalcDistanceSqrFromPointToSection(point1, point2, point.X, point.Y) <= dist;
            if (priceLineType == TradingToolBaseStylePriceLineType.LeftRight && cachedRectangle.Left - cachedClientRectangle.Left > 10)
            {
                point1 = new Point(cachedClientRectangle.Left + 5, lineYCoord);
                point2 = new Point(cachedRectangle.Left - 2, lineYCoord);
                result |= ChartMath.CalcDistanceSqrFromPointToSection(point1, point2, point.X, point.Y) <= dist;
            }
            return result;
        }

        public virtual Pen GetPriceLinePen()
        {
            // Returns null when the style hides the price line, which CheckIsLineSelectedHelper
            // treats as no hit.
            if (!this.tradingToolStyle.ShowPriceLine)
                return null;
            return IsBuy ? this.tradingToolStyle.BuyPriceLinePen : this.tradingToolStyle.SellPriceLinePen;
        }

        /// <summary>
        /// Each preview is expanded and moved so its top sits 8 pixels above yCoord, keeping its X,
        /// only while its price is set and it holds the mouse; otherwise it collapses. Both can
        /// follow the cursor at once if both are captured.
        /// </summary>
        protected void ProcessSlTpMoving(int yCoord)
        {
            if (CurrentSLPrice != -1 && this.IsSlCaptureMouse)
            {
                this.slPreviewController.IsCollapsed = false;
                this.slPreviewController.Location = new Point(this.slPreviewController.Location.X, yCoord - 8);
            }
            else
                this.slPreviewController.IsCollapsed = true;

            if (CurrentTPPrice != -1 && this.IsTpCaptureMouse)
            {
                this.tpPreviewController.IsCollapsed = false;
                this.tpPreviewController.Location = new Point(this.tpPreviewController.Location.X, yCoord - 8);
            }
            else
                this.tpPreviewController.IsCollapsed = true;
        }
        #endregion

        #region OnThemeChanged
        /// <summary>
        /// Loads colors for selected theme.
        /// </summary>
        public override void OnThemeChanged()
        {
            // The base theme is applied first, then the previews restyle themselves, then the OCO
            // button gets new pens and brushes from the selected theme on every call.
            base.OnThemeChanged();
            this.slPreviewController.OnThemeChanged();
            this.tpPreviewController.OnThemeChanged();
            this.ocoGlyphController.BorderPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
            this.ocoGlyphController.BorderPenHover = new Pen(Application.Instance.Themes.SelectedTheme.AccentHoverColor);

            this.ocoGlyphController.TextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
            this.ocoGlyphController.TextBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);

            this.ocoGlyphController.BackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            this.ocoGlyphController.BackBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentHoverColor);
        }
        #endregion
        #region Localization
        /// <summary>
        /// Loads translations for specified language.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            this.invalidPriceText = BusinessLayer.loc._("Not valid price");
        }
        #endregion


        ///<inheritdoc cref="TradingPlatform.BusinessLayer.Utils.TradingApiHelpers.JsObjectConvertable.LinkLineToToolTip"/>
        [Browsable(false), IgnoreDataMember]
        public override bool DrawPriceLine
        {
            get => base.DrawPriceLine;
            set
            {
                // The value also goes to both previews, so their own lines follow the main tool's
                // setting.
                base.DrawPriceLine = value;
                this.slPreviewController.DrawPriceLine = value;
                this.tpPreviewController.DrawPriceLine = value;
            }
        }

        /// <summary>
        /// Collapses SL and TP text rectangles.
        /// </summary>
        public void CollapseSlTp()
        {
            this.slPreviewController.IsCollapsed = true;
            this.tpPreviewController.IsCollapsed = true;
        }
        protected override void UpdateControlsVisibility()
        {
            base.UpdateControlsVisibility();
            // Both previews are hidden together whenever the tool is collapsed.
            this.slPreviewController.IsVisible = this.tpPreviewController.IsVisible = !IsCollapsed;
        }

        /// <summary>
        /// Derived classes can override this to return false; here it is always true.
        /// </summary>
        public virtual bool CanControl => true;

        public event EventHandler<EventArgs> OnOCOContextMenu;

        /// <summary>
        /// With no subscribers the null-conditional call does nothing.
        /// </summary>
        protected void InvokeOnOCOContextMenu() =>
            OnOCOContextMenu?.Invoke(this, new EventArgs());
    }
}
