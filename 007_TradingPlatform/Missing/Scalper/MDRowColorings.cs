// The market-depth ladder's row colourings (written from MDDataModel, their one caller). Each returns a (font, back) pair
// for a row of a side: MDRowColoringBase is their base (sell/buy colour pairs, their settings, the theme's colours), RelativeToSizeColoring colours
// relative to the side's sizes, StepToMaxSizeColoring in steps to the side's largest size. SizeLevelColor is one size-threshold colour level. The
// colourings by rows, by cumulative size and by price are src/_'s PriceLevelMDColoringModeCumulative, ...Gradient and
// ...GradientPoints (their tier bases in Missing/MarketDepth/RowColoringTiers.cs).
namespace 너
{
    using System.Drawing;

    /// <summary>A size threshold with its sell (ask) and buy (bid) row colours; Enabled switches it on.</summary>
    internal class SizeLevelColor
    {
        internal Color SellBack;
        internal Color SellFont;
        internal Color BuyBack;
        internal Color BuyFont;
        internal double Threshold;
        internal bool Enabled;
    }
}

namespace 냣
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using Platform.Renderers.LadderView.Model;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>Base of the row colourings: a font/back pair per side, saved under the colouring's own names.</summary>
    internal abstract class MDRowColoringBase
    {
        protected Color SellFont, SellBack, BuyFont, BuyBack;

        protected MDRowColoringBase() => OnThemeChanged();

        /// <summary>Prefix of this colouring's setting names.</summary>
        protected abstract string Name { get; }

        /// <summary>Prepares the pass over the visible window (asks and bids from the top of the book, first row top).</summary>
        internal virtual void 낿(Level2Item[] asks, Level2Item[] bids, int top) { }

        /// <summary>The colouring's settings, shown while it is the selected method.</summary>
        internal virtual IList<SettingItem> 낿(SettingItemRelationVisibility relation)
        {
            var list = new List<SettingItem>
            {
                new SettingItemPairColor(Name + "SellColors", new PairColor(SellFont, SellBack)) { Text = loc._(Name + "SellColors"), SortIndex = 3, Relation = relation },
                new SettingItemPairColor(Name + "BuyColors", new PairColor(BuyFont, BuyBack)) { Text = loc._(Name + "BuyColors"), SortIndex = 4, Relation = relation },
            };
            list.AddRange(GetOwnSettings(relation));
            return list;
        }

        protected virtual IEnumerable<SettingItem> GetOwnSettings(SettingItemRelationVisibility relation) => Array.Empty<SettingItem>();

        /// <summary>Reads the colouring's settings back.</summary>
        internal virtual void 낿(SettingsHolder settings)
        {
            if (settings.TryGetValue(Name + "SellColors", out var item) && item.Value is PairColor sell)
                (SellFont, SellBack) = (sell.Color1, sell.Color2);
            if (settings.TryGetValue(Name + "BuyColors", out item) && item.Value is PairColor buy)
                (BuyFont, BuyBack) = (buy.Color1, buy.Color2);
        }

        public virtual void OnThemeChanged()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            SellBack = theme?.SellActiveColor ?? Color.FromArgb(200, 60, 60);
            BuyBack = theme?.BuyActiveColor ?? Color.FromArgb(60, 160, 60);
            SellFont = BuyFont = Color.White;
        }

        protected (Color font, Color back) Side(MDOrderSide side) => side == MDOrderSide.Offer ? (SellFont, SellBack) : (BuyFont, BuyBack);

        /// <summary>The side's back colour faded by ratio (0: half its strength, 1: the full colour).</summary>
        protected static Color Fade(Color color, double ratio)
        {
            ratio = double.IsNaN(ratio) ? 0 : Math.Clamp(ratio, 0, 1);
            return Color.FromArgb((int)(80 + 175 * ratio), color.R, color.G, color.B);
        }

        /// <summary>The alternate shade of a colour (every other band).</summary>
        protected static Color Shade(Color color) => Color.FromArgb(color.A, color.R * 3 / 4, color.G * 3 / 4, color.B * 3 / 4);

        protected static double ReadDouble(SettingsHolder settings, string name, double current)
            => settings.TryGetValue(name, out var item) && item.Value is double d ? d : current;
    }
}

namespace 넎
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using Platform.Renderers.LadderView.Model;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>Relative to size: the side's colour fades with the row's size between the side's smallest and largest.</summary>
    internal class RelativeToSizeColoring : 냣.MDRowColoringBase
    {
        protected override string Name => "RelativeToSize";

        internal (Color, Color) 낿(MDOrderSide side, double min, double max, double size)
        {
            var (font, back) = Side(side);
            return (font, Fade(back, max > min ? (size - min) / (max - min) : 1));
        }
    }

    /// <summary>Step to max size: as relative to size, in a number of equal steps up to the side's largest size.</summary>
    internal class StepToMaxSizeColoring : 냣.MDRowColoringBase
    {
        internal int Steps = 5;

        protected override string Name => "StepToMaxSize";

        internal (Color, Color) 낿(MDOrderSide side, double min, double max, double size)
        {
            var (font, back) = Side(side);
            var ratio = max > 0 ? size / max : 1;
            var steps = Math.Max(1, Steps);
            return (font, Fade(back, Math.Ceiling(ratio * steps - 1e-9) / steps));
        }

        protected override IEnumerable<SettingItem> GetOwnSettings(SettingItemRelationVisibility relation)
        {
            yield return new SettingItemInteger(Name + "Steps", Steps) { Text = loc._(Name + "Steps"), Minimum = 1, Maximum = 100, SortIndex = 5, Relation = relation };
        }

        internal override void 낿(SettingsHolder settings)
        {
            base.낿(settings);
            if (settings.TryGetValue(Name + "Steps", out var item) && item.Value is int steps)
                Steps = steps;
        }
    }
}
