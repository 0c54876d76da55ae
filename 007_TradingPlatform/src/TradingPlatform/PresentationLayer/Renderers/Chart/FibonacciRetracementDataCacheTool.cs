/*
 * Models a two-point Fibonacci retracement drawing. Levels taken from the base class are placed
 * between the two anchor prices, and IsReversed picks which anchor is the 0% end. Each level line
 * is created with left and right rays enabled. The Settings getter adds reverse, ray, text, color,
 * display-variant and billet-position items, and the setter reads them back under the same keys
 * and value types.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Represents a custom implementation of the FibonacciRetracementDataCache class.
    /// </summary>
    public class FibonacciRetracementDataCacheTool : BaseFibonacciDataCacheTool
    {
        /// <inheritdoc cref="DataCacheToolBase.Type" />
        public override DrawingType Type => DrawingType.Fibonacci;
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

        /// <summary>
        /// Initializes a new instance of the FibonacciRetracementDataCache class.
        /// </summary>
        public FibonacciRetracementDataCacheTool()
        {
            BilletPosition = DrawingBilletPosition.FixedLeft;
            IsReversed = false;
            // Two points are allocated, matching both MinPointsCount and MaxPointsCount.
            InitPoints(2);
        }

        /// <inheritdoc />
        protected override void InitBlock()
        {
            base.InitBlock();
            // This class does not override the levels, so the lines come from the base class's
            // FibonacciLevels.
            InitFibLines(this.FibonacciLevels);
            displayVariants = DataDisplayVariants.PricePercent;
        }

        /// <inheritdoc cref="DataCacheTool.MinPointsCount" />
        public override int MinPointsCount => 2;

        /// <inheritdoc cref="DataCacheTool.MaxPointsCount" />
        public override int MaxPointsCount => 2;

        /// <inheritdoc cref="BaseFibonacciDataCacheTool.CreateLevel(double)" />
        protected override FibonacciLevelOptions CreateLevel(double value)
        {
            FibonacciLevelOptions result = base.CreateLevel(value);
            // Every level produced by the base factory gets rays on both sides before it is
            // returned.
            result.WithLeftRightRays = true;
            return result;
        }

        /// <inheritdoc cref="BaseFibonacciDataCacheTool.CalculatePriceByLevel(double,bool)" />
        public override double CalculatePriceByLevel(double level, bool roundPrice = false)
        {
            // When not reversed, the second point is the 0% end and the first point the 100% end;
            // reversed swaps them. The names do not imply ordering: yMax can lie below yMin, which
            // makes height negative.
            var yMax = IsReversed ? Points[0][1] : Points[1][1];
            var yMin = IsReversed ? Points[1][1] : Points[0][1];
            var height = yMax - yMin;
            // Level 0 gives yMax and level 100 gives yMin. With prices 100 and 110 at level 61.8,
            // not reversed gives 110 - 10 * 0.618 = 103.82, and reversed gives 100 - (-10) * 0.618
            // = 106.18.
            return yMax - height * level / 100.0;
        }

        /// <inheritdoc cref="DataCacheTool.Settings" />
        public override IList<SettingItem> Settings
        {
            get
            {
                // Items are appended to the base list, so the result starts with the base
                // settings.
                IList<SettingItem> settings = base.Settings;
                var variants = new List<SelectItem> {
                    new SelectItem(DataDisplayVariants.None.GetDescription().Localize(),(int)DataDisplayVariants.None),
                    new SelectItem(DataDisplayVariants.Percent.GetDescription().Localize(),(int)DataDisplayVariants.Percent),
                    new SelectItem(DataDisplayVariants.Price.GetDescription().Localize(),(int)DataDisplayVariants.Price),
                    new SelectItem(DataDisplayVariants.PricePercent.GetDescription().Localize(),(int)DataDisplayVariants.PricePercent)};
                // The font, color pair and billet position items are linked through rel, which
                // names the Percent, Price and PricePercent entries of the displayVariants
                // selector and leaves None out.
                SettingItemRelationEnability rel = new SettingItemRelationEnability(nameof(displayVariants), new object[]
                {
                    variants.First((SelectItem a) => (int)a.Value == (int)DataDisplayVariants.Percent),
                    variants.First((SelectItem a) => (int)a.Value == (int)DataDisplayVariants.Price),
                    variants.First((SelectItem a) => (int)a.Value == (int)DataDisplayVariants.PricePercent),
                });
                settings.Add(new SettingItemBoolean(nameof(IsReversed), IsReversed, 2) { Text = "Is reversed".Localize() });
                // Both ray checkboxes read the single RayType value, and DoubleRay turns both on.
                settings.Add(new SettingItemBoolean("showRayLeft", RayType == DrawingRayType.LeftRay || RayType == DrawingRayType.DoubleRay, 2) { Text = "showRayLeft".Localize() });
                settings.Add(new SettingItemBoolean("showRayRight", RayType == DrawingRayType.RightRay || RayType == DrawingRayType.DoubleRay, 3) { Text = "showRayRight".Localize() });
                settings.Add(new SettingItemLineOptions("styleRay", new LineOptions { WithCheckBox = false, WithColor = false, WithNumeric = false, LineStyle = StyleRay }, 4) { Text = "styleRay".Localize() });
                settings.Add(new SettingItemFont(nameof(Font), Font, 32) { Text = "Text font".Localize(), Relation = rel });
                settings.Add(new SettingItemPairColor("fontColor_billetColor", new PairColor(FontColor, BilletColor, "Text color".Localize(), "Billet color".Localize()), 33) { Text = "Billet and text color".Localize(), Relation = rel });
                settings.Add(new SettingItemSelectorLocalized(nameof(displayVariants), variants.GetItemByValue((int)displayVariants), variants, 5) { Text = "Display variants".Localize() });
                var positions = new List<SelectItem>
                {
                    new SelectItem("Fixed left".Localize(), (int)DrawingBilletPosition.FixedLeft),
                    new SelectItem("Fixed right".Localize(), (int)DrawingBilletPosition.FixedRight),
                    new SelectItem("Floating left".Localize(), (int)DrawingBilletPosition.FloatingLeft),
                    new SelectItem("Floating right".Localize(), (int)DrawingBilletPosition.FloatingRight)};
                // The billet labels here are fixed localized strings, and the current item is
                // found by the integer value of BilletPosition.
                settings.Add(new SettingItemSelectorLocalized(nameof(BilletPosition), positions.GetItemByValue((int)BilletPosition), positions, 31) { Text = "Billet".Localize(), Relation = rel });
                return settings;
            }
            set
            {
                // The base settings are applied first. Every key checked below is optional, and
                // its absence keeps the current value.
                base.Settings = value;
                // Indexing the incoming items by name lets each one be looked up with TryGetValue.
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
                // RayType is recomputed from the whole incoming list with the current value passed
                // in, not read from the two checkbox keys directly here.
                RayType = DataCacheTool.GetRayType(value, RayType);
                if (settings.TryGetValue(nameof(displayVariants), out SettingItem dataDisplayVariants))
                {
                    // A selector value arrives as a SelectItem whose integer Value is cast back to
                    // the enum; a value of any other type makes the cast throw.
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
