/*
 * Draws a legend plate: a rounded background, a name, then one value per line, each with an
 * optional small coloured dot before it. Subclasses supply the text, brushes and line count
 * through the abstract hooks. Draw stores the drawn width in lastWidth, which Width returns, so
 * callers see the size from the previous drawing. Fonts and the string format are static and
 * shared by every plate, and each constructor calls OnThemeChanged, which replaces both shared
 * fonts.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class PlateBase : IDisposable, IThemeChanged
    {
        public Rectangle clientRectangle;

        public static Font NameFont;

        public static Font ValueFont;

        /// <summary>
        /// Left-aligned, vertically centred, single-line format that trims overflowing text with an
        /// ellipsis; it is cloned so the shared Utils format is left unchanged.
        /// </summary>
        public static StringFormat sfNearCenter;

        protected int lastWidth;

        private int width;

        static PlateBase()
        {
            sfNearCenter = (StringFormat) Utils.StringFormatNearCenter.Clone();
            sfNearCenter.Trimming = StringTrimming.EllipsisCharacter;
            sfNearCenter.FormatFlags = StringFormatFlags.NoWrap;
        }

        public PlateBase()
        {
            this.OnThemeChanged();
        }

        public virtual bool Hover { get; set; }

        public virtual bool Selected { get; set; }

        public virtual int Width => this.lastWidth;

        public abstract void Dispose();

        /// <summary>
        /// Nothing is drawn when the client rectangle is empty, and lastWidth then keeps its
        /// previous value.
        /// </summary>
        public virtual void Draw(Graphics gr, ChartWindow window, Pen backPen, SolidBrush textBrush,
            ChartCashItemSeries cashItemSeries, int lastMouseHoverBarIndex, Rectangle mouseDownButtonRect,
            Point lastMouseMovePt)
        {
            if (this.clientRectangle == Rectangle.Empty) return;

            var rect = this.clientRectangle;
            const int radius = 2;

            string str;
            Rectangle nameRect;
            int xText;


            gr.DrawRoundRectangle(rect, radius, null, backPen.Brush, Color.Empty, backPen, false, null, null);

            var smoothingMode = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.AntiAlias;

            nameRect = rect;
            nameRect.X += 3;
            nameRect.Y += 1;
            xText = nameRect.X;

            str = this.getTextName();

            // The X shift is undone below, but the extra pixel of height stays and applies to
            // every value cell.
            rect.X += 2;
            rect.Height += 1;
            gr.DrawString(str, NameFont, textBrush,
                nameRect, sfNearCenter);

            rect.X -= 2;

            // Values start 15 pixels past the measured name. Each value is measured, drawn in a
            // cell of that width and followed by an 11-pixel gap, with its dot 9 pixels left of
            // its text. Empty values are skipped and take no space.
            this.width = (int) gr.MeasureString(str, NameFont).Width + 15;
            xText += this.width;

            var li = this.getLinesCount();
            var fullWidth = 0;
            for (var i = 0; i < li; i++)
            {
                str = this.getTextValue(lastMouseHoverBarIndex, i,
                    cashItemSeries != null ? cashItemSeries.settings : null);
                if (string.IsNullOrEmpty(str)) continue;
                this.width = (int) gr.MeasureString(str, NameFont).Width + 2;
                fullWidth += this.width;
                var brush = this.getBrush(i);
                if (brush != null)
                {
                    gr.FillEllipse(brush, new Rectangle(xText - 9, rect.Y + 7, 6, 6));
                }

                gr.DrawString(str, ValueFont, textBrush,
                    new Rectangle(xText, rect.Y, this.width, rect.Height), sfNearCenter);
                xText += this.width + 11;
            }

            // Example: X 100, a name measuring 40 and one value measuring 30 give xText 103 + 55 =
            // 158, then 158 + 32 + 11 = 201, so lastWidth is 201 - 100 - 11 = 90, without the
            // trailing gap.
            this.lastWidth = xText - this.clientRectangle.X - 11;

            gr.SmoothingMode = smoothingMode;
        }

        protected abstract string getTextName();

        protected abstract string getTextValue(int lastMouseHoverBarIndex, int lineNumber,
            ChartCashItemSeriesSettings seriesSettings = null);

        protected abstract SolidBrush getBrush(int lineNumber);

        protected abstract int getLinesCount();

        /// <summary>
        /// Rebuilds both shared fonts at 10 pixels and picks the face by whether the platform is
        /// Unix; every plate then uses the new fonts.
        /// </summary>
        public virtual void OnThemeChanged()
        {
            NameFont = new Font(FontController.GetLatoFontNameOrConsolasOn(PlatformUtils.IsUnix), 10f,
                GraphicsUnit.Pixel);
            ValueFont = new Font(FontController.GetLatoFontNameOrConsolasOn(PlatformUtils.IsUnix), 10f,
                GraphicsUnit.Pixel);
        }
    }
}
