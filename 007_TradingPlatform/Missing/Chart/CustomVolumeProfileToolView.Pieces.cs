// Chart leftovers: pieces the fixed-range volume profile's view (src/VolumeProfileTools'
// CustomVolumeProfileToolView) names under obfuscated names and nothing defines; written from its calls.
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace 너
{
    /// <summary>A histogram drawing's view that takes the chart symbol's volume type: the chart's <see cref="ToolHist"/>.</summary>
    internal interface 너낝 : ToolHist
    {
    }

    /// <summary>
    /// The profile's POC/value-area extension modes as the view tests them, on the tool's own
    /// <see cref="PriceLevelIntersectionType"/> (a join by position: off, to the tool's right edge, to the window's
    /// right edge; the fourth value keeps only the lines the scan closed where the price touched them). The view's
    /// toggles cast 0/1 to it: off / to the tool's edge.
    /// </summary>
    internal readonly struct 너내
    {
        public const PriceLevelIntersectionType 낒낣낒 = PriceLevelIntersectionType.DoNot;
        public const PriceLevelIntersectionType 낒낣낭 = PriceLevelIntersectionType.Top;
        public const PriceLevelIntersectionType 낒낣넌 = PriceLevelIntersectionType.Middle;

        private readonly PriceLevelIntersectionType value;

        private 너내(PriceLevelIntersectionType value) => this.value = value;

        public static explicit operator 너내(int value) => new((PriceLevelIntersectionType)value);

        public static implicit operator PriceLevelIntersectionType(너내 value) => value.value;
    }

    /// <summary>Where a chart label's text sits in its area.</summary>
    internal enum 너냊
    {
        낒낣낔,
        낒낣낒,
        낒낣넌,
    }
}

namespace 냣
{
    /// <summary>A text label a chart tool draws on the chart (status, totals): its text, alignment and last area.</summary>
    internal sealed class ToolTextLabel
    {
        private const int Padding = 3;
        private SolidBrush textBrush;
        private SolidBrush backBrush;

        public ToolTextLabel() => this.낿();

        public string Text { get; set; } = string.Empty;

        /// <summary>The text's place in the area (left by default).</summary>
        public 너.너냊 Alignment { get; set; } = 너.너냊.낒낣낔;

        public Font Font { get; set; } = SystemFonts.DefaultFont;

        /// <summary>Where it was drawn last (empty before the first draw).</summary>
        public Rectangle ClientRectangle { get; private set; }

        /// <summary>Draws it in the theme's colours with its left-top corner at (x, y).</summary>
        public void 낿(Graphics gr, int x, int y) => this.낿(gr, x, y, this.Font, this.textBrush.Color, this.backBrush);

        /// <summary>Draws it in the given font and text colour over the given back, with its left-top corner at (x, y).</summary>
        public void 낿(Graphics gr, int x, int y, Font font, Color textColor, Brush back)
        {
            string text = this.Text ?? string.Empty;
            font ??= this.Font;
            var size = gr.MeasureString(text, font);
            this.ClientRectangle = new Rectangle(x, y, (int)Math.Ceiling(size.Width) + 2 * Padding, (int)Math.Ceiling(size.Height) + 2 * Padding);
            if (back != null)
                gr.FillRectangle(back, this.ClientRectangle);
            using var format = new StringFormat
            {
                Alignment = this.Alignment switch
                {
                    너.너냊.낒낣넌 => StringAlignment.Far,
                    너.너냊.낒낣낒 => StringAlignment.Center,
                    _ => StringAlignment.Near,
                },
                LineAlignment = StringAlignment.Center,
            };
            using var brush = new SolidBrush(textColor);
            gr.DrawString(text, font, brush, this.ClientRectangle, format);
        }

        /// <summary>Takes the theme's colours.</summary>
        public void 낿()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            this.textBrush = new SolidBrush(theme?.SecondaryTextColor ?? Color.White);
            this.backBrush = new SolidBrush(theme?.SecondaryBackColor ?? Color.DimGray);
        }
    }
}
