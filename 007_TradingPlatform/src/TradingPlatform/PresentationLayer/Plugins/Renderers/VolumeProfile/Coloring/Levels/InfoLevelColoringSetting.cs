/*
 * Level coloring settings for the info rows of a volume profile. The delta-positivity variant
 * relabels its paired color as negative and positive areas. For a value at a given time, it looks
 * only at the levels for the value's sign and picks the strongest enabled level whose threshold
 * the value's magnitude reaches.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring.Levels
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring;

    internal class InfoLevelColoringSetting : VPLevelColoringSetting
    {
        public InfoLevelColoringSetting(string id) : base(id)
        {
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
        }
    }

    internal class InfoLevelDeltaPositivityColoringSetting : VPLevelDeltaPositivityColoringSetting
    {
        /// <summary>
        /// Captions for the separators of the two level groups, passed through loc.key.
        /// </summary>
        protected override string FirstGroupSeparatorText => loc.key("·Negative zone ·");
        protected override string SecondGroupSeparatorText => loc.key("·Positive zone ·");

        public InfoLevelDeltaPositivityColoringSetting(string id) : base(id)
        {
        }

        /// <summary>
        /// Each read takes the base list and rewrites the captions of its pair color item, if
        /// present, so the labels override whatever the base builds. Writes go straight to the
        /// base.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                if (settings.GetItemByName(Id + SETTING_COLOR_ID) is SettingItemPairColor setting)
                {
                    var value = setting.Value as PairColor;
                    value.Text1 = loc._("Negative area");
                    value.Text2 = loc._("Positive area");
                    setting.Text = loc._("Groups color");
                }

                return settings;
            }
            set => base.Settings = value;
        }

        /// <summary>
        /// Returns null when no level qualifies. A level counts only if it is checked and, when it
        /// has a sessions container, that container covers the time. Its threshold comes from
        /// GetCalculatedValue with the total, and among the qualifying levels the largest Value
        /// wins. With thresholds 5 and 8 for levels of Value 10 and 20, an actualValue of -9
        /// reaches both and returns the Value 20 level, while -6 returns the Value 10 level.
        /// </summary>
        internal override VolumeProfileCustomColoringLevel GetCustomLevel(long time, double actualValue, double totalValue, int deltaValue)
        {
            VolumeProfileCustomColoringLevel result = null;

            // A negative value (the manager passes the negative side's values negated) picks the
            // negative levels, and any other value picks the positive levels.
            var key = actualValue < 0 ? CustomLevelSelectorTypeNegative : CustomLevelSelectorTypePositive;

            foreach (var level in _customLevels[key])
            {
                if (!level.Level.IsChecked)
                    continue;

                if (level.SessionsContainer != null && !level.SessionsContainer.ContainsDate(time))
                    continue;

                var calculatedValue = GetCalculatedValue(level.Level, totalValue);

                // The absolute value is compared, so the sign only chooses the level list and does
                // not change the comparison.
                if (Math.Abs(actualValue) >= calculatedValue)
                {
                    if (result == null || result.Value < level.Level.Value)
                        result = level.Level;
                }
            }

            return result;
        }
    }
}
