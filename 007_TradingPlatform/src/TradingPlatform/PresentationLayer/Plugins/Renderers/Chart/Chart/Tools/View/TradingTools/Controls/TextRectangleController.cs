/*
 * Draws one text plate whose width follows its measured text plus padding and whose height comes
 * from each Draw call. The two shorter Draw overloads forward to the full one. That one picks
 * normal or hover brushes, measures the text, resizes the stored rectangle, then draws the plate
 * through FigureDrawing and the text on top. Because the size is set while drawing, Rectangle and
 * Location reflect the last Draw.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    public class TextRectangleController : MouseProcessingObject
    {
        #region Fields
        /// <summary>
        /// Corner radius in pixels passed to FigureDrawing.DrawFigure.
        /// </summary>
        protected const int CornerRadius = 3;
        /// <summary>
        /// Initial height only; each Draw replaces it with its height argument.
        /// </summary>
        public const int HEIGHT = 17;
        /// <summary>
        /// Total padding added to the text width; with centered text this leaves 3 pixels on each
        /// side.
        /// </summary>
        private const int LeftRightPadding = 6;
    
        /// <summary>
        /// Rounded size of Text from the last UpdateTextSize, read by CalculateWidth.
        /// </summary>
        Size textSize;

        StringFormat textFormat;

        RectangleEdgeFilter edgeFilter;

        /// <summary>
        /// Pixel offsets applied only to the text rectangle, so the text can be nudged without
        /// moving the plate.
        /// </summary>
        int textXCorrection;
        int textYCorrection;

        Pen borderPen;
        Pen borderPenHover;

        Brush backBrush;
        Brush backBrushHover;

        Brush textBrush;
        Brush textBrushHover;

        string text;
       
        bool isHovered;

        bool isVisible = true;

        /// <summary>
        /// When true, the hover brushes and pen are used even without hover.
        /// </summary>
        bool highlightRequired = false;
        /// <summary>
        /// When true, the text is drawn only while IsHovered; HightlightRequired alone does not
        /// reveal it.
        /// </summary>
        bool drawTextOnHover;
        #endregion

        #region Properties
        public StringFormat stringFormat
        {
            get => textFormat;
            set => textFormat = value;
        }

        public RectangleEdgeFilter EdgeFilter
        {
            get => edgeFilter;
            set => edgeFilter = value;
        }
        public int TextXCorrection
        {
            get => textXCorrection;
            set => textXCorrection = value;
        }
        public int TextYCorrection
        {
            get => textYCorrection;
            set => textYCorrection = value;
        }

        public Pen BorderPen
        {
            get => borderPen;
            set => borderPen = value;
        }

        public Pen BorderPenHover
        {
            get => borderPenHover;
            set => borderPenHover = value;
        }
        public Brush BackBrush
        {
            get => backBrush;
            set => backBrush = value;
        }
        public Brush BackBrushHover
        {
            get => backBrushHover;
            set => backBrushHover = value;
        }

        public Brush TextBrush
        {
            get => textBrush;
            set => textBrush = value;
        }
        public Brush TextBrushHover
        {
            get => textBrushHover;
            set => textBrushHover = value;
        }

        public string Text
        {
            get => text;
            set => text = value;
        }

        public virtual bool IsHovered { get => isHovered; set => isHovered = value; }
        public bool HightlightRequired
        {
            get => highlightRequired;
            set => highlightRequired = value;
        }
        public bool DrawTextOnHover { get=> drawTextOnHover; 
            set=> drawTextOnHover=value; }
        public bool IsVisible { get => isVisible; set => isVisible = value; }

        /// <summary>
        /// The setter writes into the stored rectangle, so the size stays as it was.
        /// </summary>
        public virtual Point Location
        {
            get => Rectangle.Location;
            set => rectangle.Location=value;
        }

        #endregion

        #region Constructors
        public TextRectangleController()
            : this(new Point())
        { }

        public TextRectangleController(Point location)
        {
            // Width stays zero until the first Draw measures the text.
            Rectangle = new Rectangle(location, new Size(0, HEIGHT));

            // Text is centered both ways, so TextXCorrection and TextYCorrection act as offsets
            // from the center.
            stringFormat = new StringFormat();
            stringFormat.Alignment = StringAlignment.Center;
            stringFormat.LineAlignment = StringAlignment.Center;

            EdgeFilter = RectangleEdgeFilter.None;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Uses the colors stored in the properties; a null BorderPen falls back to a pen made from
        /// the back brush.
        /// </summary>
        public virtual void Draw(Graphics gr, int height, Font font)
        {
            Draw(
                gr,
                BackBrush, BackBrushHover,
                BorderPen, BorderPenHover,
                TextBrush, TextBrushHover,
                height,
                font);
        }
        /// <summary>
        /// Passes the same brush and pen for both states, so hover or highlight never changes the
        /// colors.
        /// </summary>
        public virtual void Draw(Graphics gr, Brush backBrush, Pen borderPen, Brush textBrush, int height, Font font)
        {
            Draw(
                gr,
                backBrush, backBrush,
                borderPen, borderPen,
                textBrush, textBrush,
                height,
                font);
        }
        public virtual void Draw(Graphics gr,
            Brush backBrush, Brush backHoverBrush,
            Pen borderPen, Pen borderHoverPen,
            Brush textBrush, Brush textHoverBrush,
            int height, Font font)
        {
            if (!this.IsVisible) 
            {
                return;
            }

            Font drawnFont = font;

            // Hover and highlight both select the hover variants.
            Brush drawnTextBrush = (IsHovered || HightlightRequired) ? textHoverBrush : textBrush;
            Brush drawnBackBrush = (IsHovered || HightlightRequired) ? backHoverBrush : backBrush;
            Pen drawnBorderPen = (IsHovered || HightlightRequired) ? borderHoverPen : borderPen;
            drawnBorderPen ??= new Pen(drawnBackBrush);

            // Must run before CalculateWidth, which reads textSize. Example: text measured at 34.6
            // by 14.2 rounds to 35 by 14, giving a width of 35 + 6 = 41.
            UpdateTextSize(gr, drawnFont);

            // Writes the backing field, so callers reading Rectangle after Draw, such as a row
            // placing its next plate, see the new size.
            this.rectangle.Height = height;
            this.rectangle.Width = CalculateWidth(gr);

            // Rectangle is a struct, so the corrections shift only this copy used for the text.
            Rectangle textRect = Rectangle;
            textRect.Y += textYCorrection;
            textRect.X += textXCorrection;

            // Fills and borders the plate with the chosen brush and pen, passing CornerRadius and
            // EdgeFilter; the font argument is null because the text is drawn separately below.
            FigureDrawing.DrawFigure(gr, Rectangle, CornerRadius, g.qf.냐(), drawnBackBrush, Color.Empty, drawnBorderPen, false, stringFormat, (Font)null, EdgeFilter, Point.Empty, 2, 0);

            if (DrawTextOnHover)
            {
                if (IsHovered)
                {
                    gr.DrawString(Text, drawnFont, drawnTextBrush, textRect, stringFormat);
                }
            }
            else
            {
                gr.DrawString(Text, drawnFont, drawnTextBrush, textRect, stringFormat);
            }
        }

        /// <summary>
        /// Virtual so subclasses can size themselves differently; the base ignores gr and uses the
        /// cached textSize.
        /// </summary>
        protected virtual int CalculateWidth(Graphics gr)
        {
            return textSize.Width + LeftRightPadding;
        }
        protected void UpdateTextSize(Graphics gr, Font font)
        {
            textSize = Size.Round(gr.MeasureString(Text, font));
        }
        #endregion
    }
}
