/*
 * Holds the settings of one numbered imbalance level and passes them to and from the platform's
 * setting items. GetSettings builds the items from the current property values. SetSettings reads
 * back the items that have the same names, so both must build names the same way: a key constant
 * followed by Id. Apart from UseScalingFont, values change only through the constructor and
 * SetSettings. SetSettings also raises a flag owned by the caller, so the caller can tell whether
 * a level changed.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    /// <summary>
    /// Class for storing settings imbalance level logic (instance per level)
    /// </summary>
    public class ImbalanceLevel
    {
        #region Setting keys

        /// <summary>
        /// Base names of the setting items, with Id appended to each, so level 2's ratio item is
        /// named ImbalanceLevelRatio2 and levels stay apart in one settings list.
        /// </summary>
        private const string ImbalanceLevelEnabled        = "ImbalanceLevelEnabled";
        private const string ImbalanceLevelRatio          = "ImbalanceLevelRatio";
        private const string ImbalanceLevelStackedColor   = "ImbalanceLevelStackedColor";
        private const string UseImbalanceLevelTextColor   = "UseImbalanceLevelTextColor";
        private const string ImbalanceLevelTextColor      = "ImbalanceLevelTextColor";
        private const string ImbalanceLevelFontEnabled    = "ImbalanceLevelFontEnabled";
        private const string ImbalanceLevelFont           = "ImbalanceLevelFont";

        /// <summary>
        /// Caption prefix for the enabled switch; for Id 3 the text passed to loc._ is "Level 3".
        /// </summary>
        private const string Level = "Level";

        #endregion

        #region Fields

        /// <summary>
        /// Suffix for every setting item name of this level, so levels need distinct ids to keep
        /// their item names apart.
        /// </summary>
        private int   id;
        private bool  enabled;
        /// <summary>
        /// Shown to the user as "Ratio (x times)", and limited in the editor to at least 1 in steps
        /// of 0.1 with one decimal place.
        /// </summary>
        private double ratio;

        private Color buyBackColor;
        private Color sellBackColor;
        private Color buyTextColor;
        private Color sellTextColor;

        private bool  useTextColor;
        private bool  useScalingFont;

        /// <summary>
        /// Created once by the constructor; SetSettings replaces only its RawFont, never the
        /// instance.
        /// </summary>
        private EnhancedFont fontManager;

        #endregion

        #region Properties

        /// <summary>
        /// Settings unique identifier
        /// </summary>
        public int Id
        {
            get => this.id;
            private set => this.id = value;
        }

        /// <summary>
        /// Fetures is enabled
        /// </summary>
        public bool Enabled
        {
            get => this.enabled;
            private set => this.enabled = value;
        }

        /// <summary>
        /// Horizontal cluster rows difference percente
        /// </summary>
        public double Ratio
        {
            get => this.ratio;
            private set => this.ratio = value;
        }

        /// <summary>
        /// Buye cell brackground color
        /// </summary>
        public Color BuyBackColor
        {
            get => this.buyBackColor;
            private set => this.buyBackColor = value;
        }

        /// <summary>
        /// Sell cell brackground color
        /// </summary>
        public Color SellBackColor
        {
            get => this.sellBackColor;
            private set => this.sellBackColor = value;
        }

        /// <summary>
        /// Buye cell text color
        /// </summary>
        public Color BuyTextColor
        {
            get => this.buyTextColor;
            private set => this.buyTextColor = value;
        }

        /// <summary>
        /// Sell cell text color
        /// </summary>
        public Color SellTextColor
        {
            get => this.sellTextColor;
            private set => this.sellTextColor = value;
        }

        /// <summary>
        /// Use text color for buy and sell text
        /// </summary>
        public bool UseTextColor
        {
            get => this.useTextColor;
            private set => this.useTextColor = value;
        }

        /// <summary>
        /// Use imbalance level font scaling
        /// </summary>
        public bool UseScalingFont
        {
            get => this.useScalingFont;
            set => this.useScalingFont = value;
        }

        /// <summary>
        /// Font manager for scaling
        /// </summary>
        internal EnhancedFont FontManager
        {
            get => this.fontManager;
            private set => this.fontManager = value;
        }

        #endregion

        /// <summary>
        /// Construct instance of imbalance level logic with default values
        /// </summary>
        /// <param name="id"></param>
        /// <param name="enabled"></param>
        /// <param name="value"></param>
        public ImbalanceLevel(int id, bool enabled, double value, Color buyBackColor, Color sellBackColor, Color buyTextColor, Color sellTextColor, bool useTextColor)
        {
            // The value argument becomes Ratio.
            Id = id;
            Enabled = enabled;
            Ratio = value;
            BuyBackColor = buyBackColor;
            SellBackColor = sellBackColor;
            BuyTextColor = buyTextColor;
            SellTextColor = sellTextColor;
            FontManager = new EnhancedFont();
            // Scaling starts on whatever the caller passes, and only SetSettings or the public
            // setter can turn it off.
            UseScalingFont = true;
            UseTextColor = useTextColor;
        }

        /// <summary>
        /// Get custom settings
        /// </summary>
        public IList<SettingItem> GetSettings(SettingItemRelation generalRelation, int sortIndex)
        {
            var settings = new List<SettingItem>();

            // The visibility relation below watches this item's name, so both must use the same
            // key and Id.
            settings.Add(new SettingItemBooleanSwitcher($"{ImbalanceLevelEnabled}{Id}", Enabled, sortIndex)
            {
                Text = loc._($"{Level} {Id}"),
                Relation = generalRelation
            });

            // Combines the caller's relation with a rule that shows the remaining items only while
            // this level's switch is on.
            var relation = new SettingItemMultipleRelation(generalRelation, new SettingItemRelationVisibility($"{ImbalanceLevelEnabled}{Id}", true));

            settings.Add(new SettingItemDouble($"{ImbalanceLevelRatio}{Id}", Ratio, sortIndex)
            {
                Text           = loc._("Ratio (x times)"),
                Minimum        = 1d,
                Increment      = 0.1d,
                DecimalPlaces  = 1,
                Relation            = relation,
                ValueChangingBehavior = SettingItemValueChangingBehavior.Full
            });

            // Color1 carries the buy background and Color2 the sell background, and SetSettings
            // reads them back in that order.
            settings.Add(new SettingItemPairColor($"{ImbalanceLevelStackedColor}{Id}", new PairColor(BuyBackColor, SellBackColor, "Active", "Inactive"), sortIndex)
            {
                Text = loc._("Stacked cells color"), Relation = relation, ValueChangingBehavior = SettingItemValueChangingBehavior.Full
            });

            settings.Add(new SettingItemBoolean($"{UseImbalanceLevelTextColor}{Id}", UseTextColor, 0)
            {
                Text = loc._("Use text color"), Relation = relation
            });

            // Visible only while the level is on and "Use text color" is checked, because its
            // relation stacks both conditions.
            settings.Add(new SettingItemPairColor($"{ImbalanceLevelTextColor}{Id}", new PairColor(BuyTextColor, SellTextColor, "Active", "Inactive"), sortIndex)
            {
                Text           = loc._("Text color"),
                Relation            = new SettingItemMultipleRelation(relation, new SettingItemRelationVisibility($"{UseImbalanceLevelTextColor}{Id}", true)),
                ValueChangingBehavior = SettingItemValueChangingBehavior.Full
            });

            // Edits FontManager's raw font, and SetSettings writes the chosen font back into
            // RawFont.
            settings.Add(new SettingItemFont($"{ImbalanceLevelFont}{Id}", FontManager.RawFont, 0)
            {
                Text = loc._("Font"), Relation = relation
            });

            settings.Add(new SettingItemBoolean($"{ImbalanceLevelFontEnabled}{Id}", UseScalingFont, 0)
            {
                Text = loc._("Use scaling font"), Relation = relation
            });
            
            return settings; 
        }

        /// <summary>
        /// Handle custom settings
        /// </summary>
        public void SetSettings(IList<SettingItem> value, ref bool isImbalanceLevelChanged)
        {
            // Items are looked up by name, so an item missing from the list leaves its property
            // untouched.
            var settings = new SettingsHolder(value);

            if (settings.TryGetValue($"{ImbalanceLevelEnabled}{Id}", out var item))
            {
                Enabled = (bool)item.Value;
                // The flag is only ever raised and never cleared, and here only when the change
                // reason is User, so one flag can be passed through several levels.
                isImbalanceLevelChanged |= item.ValueChangingReason == SettingItemValueChangingReason.User;
            }

            if (settings.TryGetValue($"{ImbalanceLevelRatio}{Id}", out item))
            {
                Ratio = (double)item.Value;
                isImbalanceLevelChanged |= item.ValueChangingReason == SettingItemValueChangingReason.User;
            }

            if (settings.TryGetValue($"{ImbalanceLevelStackedColor}{Id}", out item))
            {
                var pairColor = (PairColor)item.Value;

                BuyBackColor = pairColor.Color1;
                SellBackColor = pairColor.Color2;
                isImbalanceLevelChanged |= item.ValueChangingReason == SettingItemValueChangingReason.User;
            }

            // Toggling the text color switch on its own does not raise the flag.
            if (settings.TryGetValue($"{UseImbalanceLevelTextColor}{Id}", out item))
            {
                UseTextColor = (bool)item.Value;
            }

            // The item must also be a SettingItemPairColor; an item with a matching name but
            // another type is ignored.
            if (settings.TryGetValue($"{ImbalanceLevelTextColor}{Id}", out item)
                && item is SettingItemPairColor settingItemPairColor)
            {
                var textPairColor = (PairColor)(item.Value);

                BuyTextColor = textPairColor.Color1;
                SellTextColor = textPairColor.Color2;
                isImbalanceLevelChanged |= item.ValueChangingReason == SettingItemValueChangingReason.User;
            }

            if (settings.TryGetValue($"{ImbalanceLevelFontEnabled}{Id}", out item)
                && item is SettingItemBoolean settingItemBoolean)
            {
                UseScalingFont = (bool)settingItemBoolean.Value;
                // Unlike the items above, the font switch and the font raise the flag whenever
                // they are present, whatever the change reason.
                isImbalanceLevelChanged = true;
            }

            if (settings.TryGetValue($"{ImbalanceLevelFont}{Id}", out item)
                && item is SettingItemFont settingItemFont)
            {
                FontManager.RawFont = (Font)settingItemFont.Value;
                isImbalanceLevelChanged = true;
            }

        }

    }
}
