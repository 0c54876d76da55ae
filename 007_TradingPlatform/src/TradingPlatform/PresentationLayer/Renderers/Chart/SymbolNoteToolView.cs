/*
 * Draws a note tool made of an icon-font glyph at the first anchor, with an optional text bubble
 * above or below it that has a pointer toward the glyph. The glyph's size is measured on the first
 * draw and cached in a rectangle that is used for hit testing, together with the bubble's
 * selection area while the text is shown. UpdateTextAreas chooses the bubble's side from the
 * tool's TextLocation and flips to the other side when the bubble would leave the window. It
 * stores the side actually used so that GetTextArea puts the pointer on the edge facing the glyph.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class SymbolNoteToolView : TextToolView
    {
        private SymbolNoteDataCacheTool symbolNoteTool;
        private TextAreaLocation currentTextLocation;

        private RectangleF symbolArea;
        private bool isSymbolMeasured;
        private Font symbolFont;
        private SizeF symbolSize;
        internal SizeF SymbolSize => this.symbolSize;

        internal RectangleF SymbolArea => this.symbolArea;

        public SymbolNoteToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            this.symbolNoteTool = dataCacheTool as SymbolNoteDataCacheTool;

            // Unlike the plain text tool, the note's bubble has rounded corners (radius 2) and a 1
            // px offset on every side.
            this.Options.TextAreaRadius = 2;
            this.Options.Offset.All = 1;
        }

        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // The glyph rectangle always counts for hovering; the bubble counts only while the
            // note's text is shown.
            this.IsHovered = this.SymbolArea.Contains((float)x, (float)y);
            if (this.symbolNoteTool.IsTextShown)
                this.IsHovered = this.IsHovered || this.SelectedArea.Contains((float)x, (float)y);

            return this.IsHovered;
        }

        /// <summary>
        /// Default glyph position is its top-left corner at the first anchor. The method is virtual
        /// so subclasses can place the glyph elsewhere.
        /// </summary>
        internal virtual PointF GetSymbolLocation()
        {
            return new PointF() { X = this.screenPoints[0][0], Y = this.screenPoints[0][1] };
        }

        private void DrawSymbol(Graphics gr)
        {
            // Measuring needs a Graphics, so it happens lazily on the first draw. After that, only
            // the rectangle's location is updated each frame.
            if (!isSymbolMeasured)
                MeasureSymbol(gr);

            this.symbolArea.Location = this.GetSymbolLocation();
            gr.DrawString(this.symbolNoteTool.SymbolCode, this.symbolFont, this.dataCacheTool.Pen.Brush, symbolArea.X, symbolArea.Y);
        }

        private void MeasureSymbol(Graphics gr)
        {
            symbolFont = Plugins.Resources.Fonts.ToolsIconsFont24;
            this.symbolSize = gr.MeasureString(this.symbolNoteTool.SymbolCode, this.symbolFont);

            var p = this.GetSymbolLocation();
            this.symbolArea = new RectangleF(p.X, p.Y, symbolSize.Width, symbolSize.Height);
            this.isSymbolMeasured = true;
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            this.DrawSymbol(gr);

            if (this.Selection.CurrentState == SelectionState.Selected)
                this.DrawAllPoints(gr, ww);

            // The bubble is laid out only when a text area exists and PointsInitialized equals 1;
            // otherwise only the glyph and the selection points are drawn.
            if (!this.symbolNoteTool.IsTextAreaExist || this.symbolNoteTool.PointsInitialized != 1)
                return;

            base.UpdateTextSize(gr);

            // The text is centred on the anchor X, and x is moved left by the margin that TextArea
            // adds back. For example, anchor 100, width 40 and margin 5 give x = 75, so the text
            // spans 80 to 120.
            var x = this.screenPoints[0][0] - this.TextSize.Width / 2 - this.Options.Corner.Margin.Left;

            this.UpdateTextAreas(ww, x, this.symbolArea.Top);

            // While the tool is still in the Created state, the bubble is drawn only if its text
            // is shown.
            if (this.Selection.CurrentState != SelectionState.Created || this.symbolNoteTool.IsTextShown)
                base.DrawTextArea(gr, this.TextArea, this.SelectedArea);
        }


        private void UpdateTextAreas(ChartWindow ww, float x, float y)
        {
            this.currentTextLocation = this.symbolNoteTool.TextLocation;
            // The extra 7 px leaves room for the pointer, which GetTextArea makes 7 px tall. For
            // example, symbol top 50, offset 1, text height 14 and margin 5 give 50 − 1 − 14 − 5 −
            // 7 = 23.
            var topLocation = this.SymbolArea.Top - this.Options.Offset.Top - this.TextSize.Height - this.Options.Corner.Margin.Top - 7;
            var bottomLocation = this.SymbolArea.Bottom + this.Options.Offset.Bottom - this.Options.Corner.Margin.Bottom + 7;
            if (this.symbolNoteTool.TextLocation == TextAreaLocation.Top)
            {
                y = topLocation;
                // If the top position would cross the window padding, the bubble moves below the
                // glyph and the recorded side changes so the pointer flips too.
                if (topLocation < this.Options.Padding)
                {
                    y = bottomLocation;
                    this.currentTextLocation = TextAreaLocation.Botton;
                }
            }
            else if (this.symbolNoteTool.TextLocation == TextAreaLocation.Botton)
            {
                y = bottomLocation;
                // A bubble that would run past the window's bottom padding is placed above the
                // glyph instead.
                if (bottomLocation > ww.ClientRectangle.Bottom - this.Options.Padding)
                {
                    y = topLocation;
                    this.currentTextLocation = TextAreaLocation.Top;
                }
            }

            // TextArea is inset by the corner margins inside SelectedArea, which is the rectangle
            // used for corners and hit testing.
            this.TextArea = new RectangleF(x + this.Options.Corner.Margin.Left, y + this.Options.Corner.Margin.Top, this.TextSize.Width, this.TextSize.Height);
            this.SelectedArea = new RectangleF(x, y, this.TextSize.Width + this.Options.Corner.Margin.Right + this.Options.Corner.Margin.Left, this.TextSize.Height + this.Options.Corner.Margin.Bottom + this.Options.Corner.Margin.Top);
        }

        /// <summary>
        /// Builds a rounded rectangle with a triangular pointer, 12 px wide and 7 px tall, on the
        /// edge facing the glyph.
        /// </summary>
        public override GraphicsPath GetTextArea(RectangleF textArea)
        {
            var radius = this.Options.TextAreaRadius * 2;
            var r = new Size(radius, radius);
            var arcRect = new RectangleF(textArea.Location, r);
            var path = new GraphicsPath();

            var curX = this.screenPoints[0][0];
            // The pointer X follows the anchor but is clamped to stay clear of the rounded
            // corners. For example, radius 4 and left 80 give a minimum of 87.
            if (curX < radius + (int)textArea.Left + 3)
                curX = radius + (int)textArea.Left + 3;
            else if (curX > (int)textArea.Right - 3 - radius)
                curX = (int)textArea.Right - 3 - radius;

            // With a zero radius, the plain rectangle is returned without a pointer.
            if (this.Options.TextAreaRadius == 0)
            {
                path.AddRectangle(textArea);
                return path;
            }

            path.AddArc(arcRect, 180, 90);

            if (this.currentTextLocation == TextAreaLocation.Botton)
            {
                // Bubble below the glyph: the pointer is inserted on the top edge, between the
                // top-left and top-right arcs, so the path stays continuous.
                path.AddLines(new PointF[] { new PointF(curX - 6, textArea.Top), new PointF(curX, textArea.Top - 7), new PointF(curX + 6, textArea.Top) });
            }

            arcRect.X = textArea.Right - radius;
            path.AddArc(arcRect, 270, 90);

            arcRect.Y = textArea.Bottom - radius;
            path.AddArc(arcRect, 0, 90);

            if (this.currentTextLocation == TextAreaLocation.Top)
            {
                // Bubble above the glyph: the path runs right to left along the bottom after the
                // bottom-right arc, so the pointer points are listed in that order.
                path.AddLines(new PointF[] { new PointF(curX + 6, textArea.Bottom), new PointF(curX, textArea.Bottom + 7), new PointF(curX - 6, textArea.Bottom) });
            }

            arcRect.X = textArea.Left;
            path.AddArc(arcRect, 90, 90);
            path.CloseFigure();

            return path;
        }
    }
}
