/*
 * Draws a small button labelled "!" that can show a toggled state. The constructor applies a fixed
 * palette and turns off edge filtering. Draw picks normal or hover brushes, sizes the rectangle to
 * fit the text and the height the caller passes, then draws the rounded border. When IsToggle is
 * set, it also fills an inner rounded rectangle with the text brush and draws the label in the
 * background brush, so the button looks inverted.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    internal partial class ChangableToggleButtonController : ButtonController
    {
        bool isToggle;
        public bool IsToggle
        {
            get => isToggle;
            set => isToggle = value;
        }
        public ChangableToggleButtonController()
        {
            this.ApplyDefaultColors();
            EdgeFilter = TradingPlatform.PresentationLayer.Renderers.RectangleEdgeFilter.None;
            Text = "!";
        }
        public override void Draw(Graphics gr, Brush backBrush, Brush backHoverBrush, Pen borderPen, Pen borderHoverPen,
                                   Brush textBrush, Brush textHoverBrush, int height, Font font)
        {
            if (!IsVisible)
                return;

            // The hover set of brush and pens is used when the pointer is over the button or when
            // a highlight is requested; either condition gives the same look.
            var bkgrBrush = this.IsHovered || this.HightlightRequired ? backHoverBrush : backBrush;
            var boderPen = this.IsHovered || this.HightlightRequired ? borderHoverPen : borderPen;
            var txtBrush = this.IsHovered || this.HightlightRequired ? textHoverBrush : textBrush;

            // The width comes from the measured text, so the text size must be refreshed before
            // CalculateWidth runs.
            this.UpdateTextSize(gr, font);
            this.rectangle.Width = CalculateWidth(gr);
            this.rectangle.Height = height;

            Rectangle bodyRect = Rectangle;

            /*Border redraw*/
            DrawingHelper.DrawRoundedRectangle(gr, Rectangle, 3, Glyph, bkgrBrush, Color.Empty, boderPen, false, this.stringFormat, null, EdgeFilter, Point.Empty, 2, 0);
            var selected = Rectangle;

            
            // The inner rectangle shrinks by 2 pixels on every side and then loses 1 more pixel of
            // width so it sits inside the border; a 20x16 button gives a 15x12 inner area at
            // offset (2,2).
            selected.Inflate(-2, -2);
            selected.Width -= 1;

            

            if (IsToggle)
            {
                DrawingHelper.DrawRoundedRectangle(gr, selected, 2, string.Empty, txtBrush, Color.Empty, new Pen(txtBrush), false, null, null, false, false, 2);
                // After the inner fill, the label takes the background brush so it contrasts with
                // the filled area.
                txtBrush = this.IsHovered ? backHoverBrush : backBrush;
            }
            gr.DrawString(Text, font, txtBrush, bodyRect, this.stringFormat);

        }


        /// <summary>
        /// Each call creates new brushes and pens, and both border pens are built from the normal
        /// background brush.
        /// </summary>
        public void ApplyDefaultColors()
        {
            BackBrush = new SolidBrush(Color.FromArgb(7, 130, 160));
            BackBrushHover = new SolidBrush(Color.FromArgb(110, 222, 250));
            TextBrush = new SolidBrush(Color.FromArgb(19, 30, 40));
            TextBrushHover = new SolidBrush(Color.FromArgb(19, 30, 40));
            BorderPen = new Pen(BackBrush);
            BorderPenHover = new Pen(BackBrush);
        }
    }
}
