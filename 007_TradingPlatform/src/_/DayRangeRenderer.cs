/*
 * Paints a day-range strip: the day's low price on the left, the high on the right, a bar between
 * them with a round marker at each end, and a thin tick where the current ask falls inside the
 * low-to-high span. OnThemeChanged sets the colors, font and text brushes, and Draw relies on that
 * having run, because it measures and paints with those fields. The Settings getter adds a boolean
 * visibility item to the base settings, and the setter reads it back by the same key.
 */
using System.Collections.Generic;
using System.Drawing;
using 냤;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using 냣;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.BusinessLayer;

namespace 냤
{
    internal class DayRangeRenderer : 넎.LadderRendererBase
    {
        private Color backgroundColor; // BackColor
        private Brush backgroundBrush;
        private Color spreadColor; // SpreadColor
        private Brush spreadBrush;
        private Font priceFont;
        private Brush highBrush;
        private Brush lowBrush;
        private Color barColor; // BarColor
        private Brush barBrush;

        /// <summary>
        /// Each color setter builds a new brush, so Draw always paints with the latest assigned
        /// color.
        /// </summary>
        private Color BackColor
        {
            get => backgroundColor;
            set
            {
                backgroundColor = value;
                backgroundBrush = new SolidBrush(backgroundColor);
            }
        }
        private Color SpreadColor
        {
            get => spreadColor;
            set
            {
                spreadColor = value;
                spreadBrush = new SolidBrush(spreadColor);
            }
        }
        private Color BarColor
        {
            get => barColor;
            set
            {
                barColor = value;
                barBrush = new SolidBrush(barColor);
            }
        }

        public DayRangeRenderer(ScalperGeneralSettings settings, Level2ModelBase model) : base(settings, model)
        {
        }

        public override void Draw(Graphics gr)
        {
            if (!Visible) return;

            base.Draw(gr);

            // The smoothing mode is saved here and restored at the end, so the shared Graphics
            // keeps its previous mode for whatever draws after this renderer.
            var previousSmoothingMode = gr.SmoothingMode;
            gr.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

            // The background is filled with the theme's secondary back color, on top of anything
            // base.Draw painted.
            if (backgroundBrush != null)
                gr.FillRectangle(backgroundBrush, Rectangle);

            // When Symbol is null, the price falls back to default numeric formatting.
            var lowText = 낒날넎.Symbol?.FormatPrice(낒날넎.CurrentLow) ?? $"{낒날넎.CurrentLow}";
            var highText = 낒날넎.Symbol?.FormatPrice(낒날넎.CurrentHigh) ?? $"{낒날넎.CurrentHigh}";

            var lowSize = gr.MeasureString(lowText, priceFont);
            var highSize = gr.MeasureString(highText, priceFont);

            // Widths are rounded up so the text rectangles are never narrower than the measured
            // strings.
            var lowWidth = (int)System.Math.Ceiling(lowSize.Width);
            var highWidth = (int)System.Math.Ceiling(highSize.Width);

            // The low text sits 9 px in from the left edge and the high text is right-aligned 9 px
            // in from the right edge; both start 7 px below the top.
            var lowRect = new Rectangle(Rectangle.Left + 9, Rectangle.Top + 7, lowWidth, (int)lowSize.Height);
            var highRect = new Rectangle(Rectangle.Right - highWidth - 9, Rectangle.Top + 7, highWidth, (int)highSize.Height);

            gr.DrawString(lowText, priceFont, lowBrush, lowRect);


            // The bar fills the gap between the two texts with a 9 px margin on each side of each
            // text. For example, with a width of 300 and both text widths 60, the bar starts 78 px
            // from the left and is 300 - 60 - 60 - 36 = 144 px wide, ending 78 px from the right.
            var barRect = new Rectangle(Rectangle.Left + lowWidth + 18, Rectangle.Top + 13, Rectangle.Width - lowWidth - highWidth - 36, 6);

            gr.FillRectangle(barBrush, barRect);

            // The end markers are 10 px wide and 4 px taller than the bar, so they stick out 2 px
            // above and below it.
            var leftMarker = new Rectangle(barRect.Left, barRect.Top - 2, 10, barRect.Height + 4);

            gr.FillEllipse(lowBrush, leftMarker);

            // The ask's distance below the high, as a fraction of the day range, is measured back
            // from the bar's right end. With Low 100, High 110, Ask 107.5 and a bar width of 144,
            // this gives 144 - 0.25 * 144 - 1 = 107.
            var askOffset = (int)(barRect.Width - ((낒날넎.CurrentHigh - 낒날넎.CurrentAsk) / (낒날넎.CurrentHigh - 낒날넎.CurrentLow))
                * barRect.Width) - 1;

            var askRect = new Rectangle(barRect.Left + askOffset, barRect.Top - 2, 2, barRect.Height + 4);


            // The 2 px tick is drawn only when it lies strictly inside the bar. An ask equal to
            // the high gives offset width - 1, so the tick's right edge passes the bar. An ask
            // equal to the low gives offset -1. Neither case draws a tick, and neither does an ask
            // outside the range.
            if (barRect.Left < askRect.Left && barRect.Right > askRect.Right)
                gr.FillRectangle(spreadBrush, askRect);

            var rightMarker = new Rectangle(barRect.Right - 10, barRect.Top - 2, 10, barRect.Height + 4);

            gr.FillEllipse(highBrush, rightMarker);

            gr.DrawString(highText, priceFont, highBrush, highRect);

            gr.SmoothingMode = previousSmoothingMode;
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // The background uses the secondary back color, the bar the primary back color, the
            // ask tick the primary text color, and both price texts and end markers the accent
            // text color.
            BackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            BarColor = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            SpreadColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            // The font is a fixed resource and does not depend on the theme.
            priceFont = Resources.Fonts.UbuntuBold12;
            highBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            lowBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                // The visibility item holds the current Visible value and is keyed by g.qf.냋냀(),
                // the same key the setter looks up.
                settings.Add(new SettingItemBoolean(g.qf.냋냀(), Visible, 45)
                {
                    Text = loc._(g.qf.냋냞(), null, g.qf.냋냼())
                });
                return settings;
            }
            set
            {
                base.Settings = value;
                var holder = new SettingsHolder(value);
                // When the key is absent, Visible keeps its current value.
                if (holder.TryGetValue(g.qf.냋냀(), out SettingItem item))
                    Visible = (bool)item.Value;
            }
        }

    }
}
