/*
 * Models a three-point Fibonacci price extension drawing. It builds its level lines from the fixed
 * 61.8, 100 and 161.8 percentages, and CalculatePriceByLevel projects each level as a price
 * measured from the third point, using IsReversed and all three point prices. The Settings getter
 * publishes the reverse flag, ray options, text and billet appearance and the label display
 * variant. The setter reads the same keys back into fields, so names and value types must match on
 * both sides.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using System.Collections.Generic;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Represents a custom implementation of the FibonacciPriceExtensionDataCache class.
    /// </summary>
    public class FibonacciPriceExtensionDataCacheTool : BaseFibonacciDataCacheTool
    {
        /// <inheritdoc cref="DataCacheToolBase.Type" />
        public override DrawingType Type => DrawingType.FibonacciPriceExtension;
        /// <summary>
        /// Data display variants
        /// </summary>
        public DataDisplayVariants displayVariants;
        /// <summary>
        /// Is reversed
        /// </summary>
        private bool isReversed;
        /// <summary>
        /// Is reversed
        /// </summary>
        public bool IsReversed
        {
            get => isReversed;
            protected set => isReversed = value;
        }

        /// <inheritdoc cref="BaseFibonacciDataCacheTool.FibonacciLevels" />
        protected override double[] FibonacciLevels => new double[] { 61.8, 100.0, 161.8 };

        /// <summary>
        /// Initializes a new instance of the FibonacciPriceExtensionDataCache class.
        /// </summary>
        public FibonacciPriceExtensionDataCacheTool()
        {
            BilletPosition = DrawingBilletPosition.FixedLeft;
            IsReversed = false;
            // Three points are allocated here, matching both MinPointsCount and MaxPointsCount
            // below.
            InitPoints(3);
        }

        /// <inheritdoc />
        protected override void InitBlock()
        {
            base.InitBlock();
            // FibonacciLevels builds a new array on every read, so the lines receive their own
            // copy of the three percentages.
            InitFibLines(this.FibonacciLevels);
            // Labels start out showing both price and percent until the settings setter overwrites
            // this.
            displayVariants = DataDisplayVariants.PricePercent;
        }

        /// <inheritdoc cref="DataCacheTool.MinPointsCount" />
        public override int MinPointsCount => 3;

        /// <inheritdoc cref="DataCacheTool.MaxPointsCount" />
        public override int MaxPointsCount => 3;

        /// <inheritdoc cref="BaseFibonacciDataCacheTool.CalculatePriceByLevel(double,bool)" />
        public override double CalculatePriceByLevel(double level, bool roundPrice = false)
        {
            // Level 0 returns the third point's price directly. It has to be handled first because
            // kLevel divides by level / -100, which would be zero.
            if (level == 0)
            {
                return Points[2][1];
            }
            double PriceDelta1 = Points[2][1] - Points[1][1];
            // With l = level / 100, kLevel equals -(1 + l) / l, so 1 + kLevel is -1 / l and is
            // never zero for a nonzero level. For 100 it is -2; for 61.8 it is about -2.618.
            double kLevel = (level / 100.0 + 1.0) / (level / -100.0);
            // Not reversed, the steps reduce to P2 + l * (P1 - P0). With prices 100, 110 and 105
            // at level 61.8: price is 100 - 2.618 * 110 = -187.98, dividing by -1.618 gives
            // 116.18, and adding the delta of -5 yields 111.18. Reversed, the same steps give P2 +
            // (1 + l) * (P0 - P1).
            double price = IsReversed ? Points[1][1] + kLevel * Points[0][1] : Points[0][1] + kLevel * Points[1][1];
            return price / (1 + kLevel) + PriceDelta1;
        }

        /// <inheritdoc cref="DataCacheTool.Settings" />
        public override IList<SettingItem> Settings
        {
            get
            {
                // Items are appended to the list the base returns, so the result holds the base
                // settings followed by the ones added here.
                IList<SettingItem> settings = base.Settings;
                var variants = new List<SelectItem> {
                    new SelectItem(DataDisplayVariants.None.GetDescription().Localize(),(int)DataDisplayVariants.None),
                    new SelectItem(DataDisplayVariants.Percent.GetDescription().Localize(),(int)DataDisplayVariants.Percent),
                    new SelectItem(DataDisplayVariants.Price.GetDescription().Localize(),(int)DataDisplayVariants.Price),
                    new SelectItem(DataDisplayVariants.PricePercent.GetDescription().Localize(),(int)DataDisplayVariants.PricePercent)};
                // The font, color pair and billet position items are linked through rel to the
                // displayVariants selector's Percent, Price and PricePercent entries. None is the
                // one variant left out.
                SettingItemRelationEnability rel = new SettingItemRelationEnability(nameof(displayVariants), new object[]
                {
                    variants.First((SelectItem a) => (int)a.Value == (int)DataDisplayVariants.Percent),
                    variants.First((SelectItem a) => (int)a.Value == (int)DataDisplayVariants.Price),
                    variants.First((SelectItem a) => (int)a.Value == (int)DataDisplayVariants.PricePercent),
                });
                settings.Add(new SettingItemBoolean(nameof(IsReversed), IsReversed, 2) { Text = "Is reversed".Localize() });
                // Both ray checkboxes are derived from the single RayType value, and DoubleRay
                // sets both to true.
                settings.Add(new SettingItemBoolean("showRayLeft", RayType == DrawingRayType.LeftRay || RayType == DrawingRayType.DoubleRay, 2) { Text = "showRayLeft".Localize() });
                settings.Add(new SettingItemBoolean("showRayRight", RayType == DrawingRayType.RightRay || RayType == DrawingRayType.DoubleRay, 3) { Text = "showRayRight".Localize() });
                settings.Add(new SettingItemLineOptions("styleRay", new LineOptions { WithCheckBox = false, WithColor = false, WithNumeric = false, LineStyle = StyleRay }, 4) { Text = "styleRay".Localize() });
                settings.Add(new SettingItemFont(nameof(Font), Font, 33) { Text = "Text font".Localize(), Relation = rel });
                settings.Add(new SettingItemPairColor("fontColor_billetColor", new PairColor(FontColor, BilletColor, "Text color".Localize(), "Billet color".Localize()), 34) { Text = "Billet and text color".Localize(), Relation = rel });
                // The current item is looked up by the enum's integer value, so variants must
                // contain every value displayVariants can hold.
                settings.Add(new SettingItemSelectorLocalized(nameof(displayVariants), variants.GetItemByValue((int)displayVariants), variants, 5) { Text = "Display variants".Localize() });
                var positions = new List<SelectItem>
                {
                    new SelectItem(DrawingBilletPosition.FixedLeft.GetDescription().Localize(), (int)DrawingBilletPosition.FixedLeft),
                    new SelectItem(DrawingBilletPosition.FixedRight.GetDescription().Localize(), (int)DrawingBilletPosition.FixedRight),
                    new SelectItem(DrawingBilletPosition.FloatingLeft.GetDescription().Localize(), (int)DrawingBilletPosition.FloatingLeft),
                    new SelectItem(DrawingBilletPosition.FloatingRight.GetDescription().Localize(), (int)DrawingBilletPosition.FloatingRight)};
                settings.Add(new SettingItemSelectorLocalized(nameof(BilletPosition), positions.GetItemByValue((int)BilletPosition), positions, 31) { Text = "Billet".Localize(), Relation = rel });
                return settings;
            }
            set
            {
                // The base applies its own settings first. Every key checked below is optional,
                // and a missing key leaves the current value unchanged.
                base.Settings = value;
                Dictionary<string, SettingItem> settings = new SettingsHolder(value);
                if (settings.TryGetValue(nameof(Font), out SettingItem fontInfo))
                {
                    this.Font = (System.Drawing.Font)fontInfo.Value;
                }
                if (settings.TryGetValue(nameof(IsReversed), out SettingItem isReversed))
                {
                    this.IsReversed = (bool)isReversed.Value;
                }
                if (settings.TryGetValue("styleRay", out SettingItem styleRay))
                {
                    StyleRay = ((LineOptions)styleRay.Value).LineStyle;
                }
                // RayType is recomputed from the whole incoming list with the current RayType
                // passed alongside it, rather than from the showRayLeft and showRayRight items
                // here.
                RayType = DataCacheTool.GetRayType(value, RayType);
                if (settings.TryGetValue(nameof(displayVariants), out SettingItem dataDisplayVariants))
                {
                    // Each cast assumes the value has the type the getter created. A selector
                    // value arrives as a SelectItem whose integer Value is cast back to the enum;
                    // any other type makes the cast throw.
                    displayVariants = (DataDisplayVariants)((SelectItem)dataDisplayVariants.Value).Value;
                }
                if (settings.TryGetValue("fontColor_billetColor", out SettingItem fontColor_billetColor))
                {
                    var pair = (PairColor)fontColor_billetColor.Value;
                    FontColor = pair.Color1;
                    BilletColor = pair.Color2;
                }
                if (settings.TryGetValue(nameof(BilletPosition), out SettingItem billetPos))
                {
                    this.BilletPosition = (DrawingBilletPosition)((SelectItem)billetPos.Value).Value;
                }
            }
        }
    }
}
