/*
 * Draws a stop-loss or take-profit preview label on the chart. It appears either as a single
 * collapsed button or as an expanded row of plates: a button, a description plate, a price plate
 * and an optional P&L plate. In the expanded form it can also draw a horizontal price line running
 * to the chart window's right edge. Draw lays the plates out left to right, placing each one after
 * the previous plate has been drawn and sized, and the Rectangle property sums those sizes for hit
 * testing. IsCollapsed switches child visibility, while IsHover and OnThemeChanged push state down
 * into the child controllers.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    public class SlTPPreviewController : MouseProcessingObject
    {
        #region Static and constants

        const string NAME_SL = "SL";
        const string NAME_TP = "TP";
        const string NAME_LMT = "LMT";
        const string NAME_STP = "STP";
        /// <summary>
        /// Pixel gap between the row's right edge and the start of the price line, also counted
        /// once in the expanded width.
        /// </summary>
        const int PnlWidth = 5;
        #endregion

        #region Fields

        /// <summary>
        /// When true and the row is expanded, Draw also paints a price line from the row to the
        /// chart window's right edge.
        /// </summary>
        bool drawPriceLine = true;

        ButtonWithCustomWidthController buttonCollapsedv2;
        ButtonWithCustomWidthController buttonExpandedv2;
        TextRectangleController rectangleText;
        InfoRectangleController rectangleInfo;
        InfoRectangleController pnlInfo;
        ShadowController shadowController;


        /// <summary>
        /// Width of the collapsed button as last measured in Draw; zero until the first Draw.
        /// </summary>
        int collpasedWidth;
        bool isCollapsed;
        bool isHover;
        /// <summary>
        /// Chooses which label of each pair SetButtonsLabels uses (SL or LMT when true, TP or STP
        /// when false); set only by the constructor.
        /// </summary>
        bool isSl;
        
        /// <summary>
        /// Switches the labels to the LMT/STP pair; the property setter relabels the buttons at
        /// once.
        /// </summary>
        bool useLmtStpInsteadOfSTp;

        /// <summary>
        /// Top-left point of the row, copied into each plate's location on every Draw; kept apart
        /// from the base Location, which the property hides with new.
        /// </summary>
        Point location;
        bool isVisible = true;
  

        /// <summary>
        /// Supplies every pen, brush and font used for the expanded plates, the shadow and the
        /// price line.
        /// </summary>
        private readonly TradingPlatform.PresentationLayer.Renderers.Chart.SlTpTradingToolStyle slTpTradingToolStyle;
        #endregion

        #region Propreties
        public bool DrawPriceLine 
        {
            get => drawPriceLine;
            set => drawPriceLine = value; 
        }
        public int CollpasedWidth { get => collpasedWidth; private set => collpasedWidth = value; }
        /// <summary>
        /// Collapsed shows only the collapsed button; expanded hides it and shows the expanded
        /// button, the three plates and the shadow.
        /// </summary>
        public bool IsCollapsed
        {
            get => isCollapsed; set
            {
                isCollapsed = value;
                buttonCollapsedv2.IsVisible = value;
                buttonExpandedv2.IsVisible = !value;
                rectangleText.IsVisible = !value;
                rectangleInfo.IsVisible = !value;
                pnlInfo.IsVisible = !value;
                shadowController.IsVisible = !value;
            }
        }
        /// <summary>
        /// Hover goes to both buttons and the description plate; the price and P&amp;L plates keep
        /// their normal styling.
        /// </summary>
        public bool IsHover
        {
            get => isHover; set
            {
                isHover = value;
                buttonCollapsedv2.IsHovered = value;
                buttonExpandedv2.IsHovered = value;
                rectangleText.IsHovered = value;
            }
        }
        new public Point Location { get => location; set => location = value; }
        public bool IsVisible { get => isVisible; set => isVisible = value; }

        public string Description
        {
            get => rectangleText.Text; set => rectangleText.Text = value;
        }
        public string Price
        {
            get => rectangleInfo.Text; set => rectangleInfo.Text = value;
        }
        /// <summary>
        /// An empty or null Pnl hides the P&amp;L plate, so it adds no width to Rectangle.
        /// </summary>
        public string Pnl
        {
            get => pnlInfo.Text; set
            {
                pnlInfo.Text = value;
                pnlInfo.IsVisible = !string.IsNullOrEmpty(value);
            }
        }
        /// <summary>
        /// Plate widths come from the last Draw, because plates are sized while drawing, so the
        /// text plate counts as zero before any Draw. Example: button 20, description 40, price 50
        /// and P&amp;L 30 give 20 + 40 + (50 + 5) + 30 + 1 = 146 pixels wide, at the expanded
        /// button's location and with its height.
        /// </summary>
        public override Rectangle Rectangle
        {
            get
            {
                if (IsCollapsed)
                {
                    return buttonCollapsedv2.Rectangle;
                }

                int width = 0;
                width += buttonExpandedv2.IsVisible ? buttonExpandedv2.Rectangle.Width : 0;
                width += rectangleText.IsVisible ? rectangleText.Rectangle.Width : 0;
                width += rectangleInfo.IsVisible ? rectangleInfo.Rectangle.Width + PnlWidth : 0;
                width += pnlInfo.IsVisible ? pnlInfo.Rectangle.Width : 0;

                return new Rectangle(buttonExpandedv2.Location, new Size(width + 1, buttonExpandedv2.Rectangle.Height));
            }
        }
        public bool UseLmtStpInsteadOfSTp
        {
            get => useLmtStpInsteadOfSTp;
            set 
            {
                useLmtStpInsteadOfSTp = value;

                SetButtonsLabels();
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The children must exist before InitButtons and OnThemeChanged write to them; IsCollapsed
        /// is set last so its setter applies one consistent visibility state, and every preview
        /// starts collapsed.
        /// </summary>
        public SlTPPreviewController(bool isSl, TradingPlatform.PresentationLayer.Renderers.Chart.SlTpTradingToolStyle slTpTradingToolStyle) 
        {
            this.isSl = isSl;
            this.slTpTradingToolStyle = slTpTradingToolStyle;
            buttonCollapsedv2 = new ButtonWithCustomWidthController();
            buttonExpandedv2 = new ButtonWithCustomWidthController();
            rectangleText = new TextRectangleController();
            rectangleInfo = new InfoRectangleController();
            pnlInfo = new InfoRectangleController();
            shadowController = new ShadowController();
            InitButtons();
            OnThemeChanged();
            IsCollapsed = true;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Marks the left corners of the expanded button and the right corners of the description
        /// plate in their EdgeFilter values, and right-aligns the P&amp;L text; labels start as SL
        /// or TP because the LMT/STP flag is still false here.
        /// </summary>
        private void InitButtons()
        {
            buttonExpandedv2.EdgeFilter = RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.BottomLeft;
            SetButtonsLabels();
            rectangleText.EdgeFilter = RectangleEdgeFilter.TopRight | RectangleEdgeFilter.BottomRight;
            rectangleInfo.EdgeFilter = RectangleEdgeFilter.All;
            pnlInfo.TextAlignment = StringAlignment.Far;
            pnlInfo.EdgeFilter = RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.BottomLeft;
        }

        #region Mouse processing
        /// <summary>
        /// The collapsed button first gets its own hit test, but the IsHover setter then overwrites
        /// it with the whole-row test; when collapsed, Rectangle is that button's rectangle, so
        /// both agree.
        /// </summary>
        public override bool CheckIsMouseIn(Point point)
        {
            bool isCollapsedHovered = buttonCollapsedv2.CheckIsMouseIn(point);
            buttonCollapsedv2.IsHovered = isCollapsedHovered;


            IsHover = Rectangle.Contains(point);
            return IsHover;
        }
        #endregion
        /// <summary>
        /// Paint order matters: price line first, then the shadow, then each plate, so later
        /// drawing covers earlier drawing. Each plate is placed only after the one to its left has
        /// been drawn, because drawing is what sets its width.
        /// </summary>
        public void Draw(Graphics gr, ChartWindow ww)
        {
            if (!IsVisible) 
            {
                return;
            }

            // Captured before this call moves any plate, so the shadow uses the layout from the
            // previous Draw.
            Rectangle cachedRectangle = Rectangle;

            if (!IsCollapsed && DrawPriceLine) 
            {
                // The line starts just right of the row and sits at half the P&L plate's height
                // below the row's top.
                Point pll1 = new Point(Rectangle.Right + PnlWidth, Location.Y + pnlInfo.Rectangle.Height / 2 + 1 - 1);
                Point pll2 = new Point(ww.ClientRectangle.Right, Location.Y + pnlInfo.Rectangle.Height / 2 + 1 - 1);

                // The shadow line is offset one pixel right and down and drawn first, so the main
                // line lies on top of it.
                gr.DrawLine(slTpTradingToolStyle.PriceLineShadowPen, pll1.X + 1, pll1.Y + 1, pll2.X, pll2.Y + 1);
                gr.DrawLine(slTpTradingToolStyle.PriceLinePen, pll1, pll2);
            }

            // Every plate gets this height, the collapsed label's measured text height plus 2
            // pixels, so the row lines up.
            int height = (int)gr.MeasureString(buttonCollapsedv2.Text, slTpTradingToolStyle.FontsProvider.TextFont).Height+2;
            shadowController.Draw(gr, slTpTradingToolStyle.PlateBackgroundStyle.Brush, cachedRectangle);
            CollpasedWidth = buttonCollapsedv2.GetWidth(gr);
            buttonCollapsedv2.Location = Location;
            buttonCollapsedv2.Draw(gr, height, slTpTradingToolStyle.FontsProvider.TextFont);

            buttonExpandedv2.Location = Location;
            buttonExpandedv2.Draw(gr, slTpTradingToolStyle.PlateStyle.Brush, slTpTradingToolStyle.PlateStyle.Pen, slTpTradingToolStyle.PlateTextStyle.Brush, height, slTpTradingToolStyle.FontsProvider.TextFont);

            // Valid only after the expanded button's Draw above has given it its current right
            // edge.
            rectangleText.Location = new Point(buttonExpandedv2.Rectangle.Right, Location.Y);
            rectangleText.Draw(gr, slTpTradingToolStyle.PlateStyle.Brush, slTpTradingToolStyle.PlateStyle.Pen, slTpTradingToolStyle.PlateTextStyle.Brush, height, slTpTradingToolStyle.FontsProvider.TextFont);

            int rightPosition = rectangleText.Rectangle.Right;
            // The price plate sits 5 pixels right of the description plate.
            rectangleInfo.Location = new Point(rightPosition + 5, Location.Y);
            rectangleInfo.Draw(gr, slTpTradingToolStyle.PriceLabelBackgroundStyle.Brush, slTpTradingToolStyle.PriceLabelBackgroundStyle.Pen, slTpTradingToolStyle.PriceLabelTextStyle.Brush, height, slTpTradingToolStyle.FontsProvider.TextFont);

            rightPosition = rectangleInfo.Rectangle.Right;
            // The P&L plate is positioned and drawn only when Pnl has text.
            if (!string.IsNullOrEmpty(Pnl))
            {
                pnlInfo.Location = new Point(rightPosition + 5, Location.Y);
                pnlInfo.Draw(gr, slTpTradingToolStyle.PriceLabelBackgroundStyle.Brush, slTpTradingToolStyle.PriceLabelBackgroundStyle.Pen, slTpTradingToolStyle.PriceLabelTextStyle.Brush, height, slTpTradingToolStyle.FontsProvider.TextFont);
            }
        }

        /// <summary>
        /// Only the collapsed button takes colors from the selected theme; the expanded plates get
        /// theirs from the style in Draw. The back brush is the same for normal and hover, so
        /// hovering changes only the border and text color. New pens and brushes are created on
        /// every call.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            buttonCollapsedv2.BorderPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
            buttonCollapsedv2.BorderPenHover = new Pen(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            buttonCollapsedv2.TextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
            buttonCollapsedv2.TextBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            buttonCollapsedv2.BackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            buttonCollapsedv2.BackBrushHover = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
        }

        /// <summary>
        /// Both buttons always show the same text.
        /// </summary>
        private void SetButtonsLabels()
        {
            if (UseLmtStpInsteadOfSTp)
            {
                buttonCollapsedv2.Text = isSl ? NAME_LMT : NAME_STP;
                buttonExpandedv2.Text = isSl ? NAME_LMT : NAME_STP;
            }
            else
            {
                buttonCollapsedv2.Text = isSl ? NAME_SL : NAME_TP;
                buttonExpandedv2.Text = isSl ? NAME_SL : NAME_TP;
            }
        }
        #endregion
    }
}
