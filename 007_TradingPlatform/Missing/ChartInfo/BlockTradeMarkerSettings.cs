// Chart info area (h/chartinfo, wave 4): the trade markers' look that src/BlockTrades/BlockTradeMarkerView reads (absent
// from the repository under its obfuscated name 냣.냣낰), written from that view: the marker kind and size, the pass it is
// drawn in, the quantity/price label (shown or not, font, buy/sell text and back colours) and the markers' icon font.
// Defaults: the theme's buy/sell colours, the chart resources' fonts.
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace 넎.넎넌
{
    /// <summary>How a trade marker is drawn: an icon glyph or a text glyph (they sit at different offsets).</summary>
    internal enum MarkerType
    {
        Icon,
        Text
    }
}

namespace 냣
{
    internal class 냣낰
    {
        private Color buyBilletTextColor;
        private Color sellBilletTextColor;
        private Color buyBilletBackColor;
        private Color sellBilletBackColor;

        public 냣낰()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            this.BuyBilletTextColor = theme?.BuyColor ?? Color.Green;
            this.SellBilletTextColor = theme?.SellColor ?? Color.Red;
            this.BuyBilletBackColor = theme?.SecondaryBackColor ?? Color.Black;
            this.SellBilletBackColor = theme?.SecondaryBackColor ?? Color.Black;
            this.TradeBilletFont = Resources.Fonts?.UbuntuRegular8 ?? SystemFonts.DefaultFont;
            this.TradeMarkerIconFont = Resources.Fonts?.IconsFont12 ?? SystemFonts.DefaultFont;
        }

        public 넎.넎넌.MarkerType MarkerType { get; set; } = 넎.넎넌.MarkerType.Icon;

        /// <summary>Drawn in the chart's background pass (under the bars) instead of the foreground pass.</summary>
        public bool IsBackground { get; set; }

        /// <summary>The marker's size in pixels (its hit box and its offset from the price).</summary>
        public int TradeMarkerSize { get; set; } = 12;

        /// <summary>Whether the quantity/price label is drawn beside the marker.</summary>
        public bool ShowTradeBillets { get; set; } = true;

        public Font TradeBilletFont { get; set; }

        public Font TradeMarkerIconFont { get; set; }

        public Color BuyBilletTextColor
        {
            get => this.buyBilletTextColor;
            set { this.buyBilletTextColor = value; this.BuyBilletTextBrush = new SolidBrush(value); }
        }

        public Color SellBilletTextColor
        {
            get => this.sellBilletTextColor;
            set { this.sellBilletTextColor = value; this.SellBilletTextBrush = new SolidBrush(value); }
        }

        public Color BuyBilletBackColor
        {
            get => this.buyBilletBackColor;
            set { this.buyBilletBackColor = value; this.BuyBilletBackBrush = new SolidBrush(value); }
        }

        public Color SellBilletBackColor
        {
            get => this.sellBilletBackColor;
            set { this.sellBilletBackColor = value; this.SellBilletBackBrush = new SolidBrush(value); }
        }

        public Brush BuyBilletTextBrush { get; private set; }

        public Brush SellBilletTextBrush { get; private set; }

        public Brush BuyBilletBackBrush { get; private set; }

        public Brush SellBilletBackBrush { get; private set; }
    }
}

namespace 난
{
    internal static partial class 난낸
    {
        /// <summary>A plate whose background is dimmed as asked (Dim25: the back brush's colour at three quarters of its
        /// opacity; other brushes as they are).</summary>
        public static void 낿(Graphics gr, Rectangle rect, int radius, string text, Brush back, Color textColor, Pen border,
            bool rounding, StringFormat stringFormat, Font font, bool rectContainsAdjustment, bool shouldDrawText,
            TradingPlatform.BusinessLayer.TransparencyType transparency)
        {
            if (back is SolidBrush solid && transparency == TradingPlatform.BusinessLayer.TransparencyType.Dim25)
            {
                using var dimmed = new SolidBrush(Color.FromArgb(solid.Color.A * 3 / 4, solid.Color));
                낿(gr, rect, radius, text, dimmed, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText);
                return;
            }
            낿(gr, rect, radius, text, back, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText);
        }
    }
}
