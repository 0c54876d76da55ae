// Volume profile: the pieces the repository's custom level colouring (src/_/VolumeProfileColoring.cs,
// its colouring base VolumeProfileColoringBase in src/_/VolumeProfileColoringBase.cs and the level item
// ColoringLevelItem) names and nothing holds, written from those callers. ColoringLevelItem (a level with its
// session and alert); 냣낚 = VolumeProfileColoringBase under the names VolumeProfileColoring calls; CustomLevelColoringMode = the colouring
// mode the cluster chart asks (selected colour, or changed by the value); LevelValueType = how a level's value is read (as a value,
// or in percent of the range's maximum); VolumeProfileValuesColoring/VolumeProfilePercentColoring = the numeric and percent colourings (a value takes the checked level
// with the highest threshold it reaches).
global using ColoringLevelItem = 냣.ColoringLevelItem;
global using CustomLevelColoringMode = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeProfileAnalysisCustomLevelColoringMode.CustomLevelColoringMode;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace 난
{
    /// <summary>How a level's value is read: as a value or in percent of the maximum.</summary>
    internal enum LevelValueType
    {
        [Description("Value")]
        Value,

        [Description("Percent")]
        Percent,
    }

    /// <summary>A colouring level as listed by a colouring (ColoringLevelItem is one).</summary>
    internal abstract class ColoringLevelItemBase
    {
    }
}

namespace 냣
{
    /// <summary>The colouring base under the names VolumeProfileColoring calls.</summary>
    internal abstract class 냣낚 : VolumeProfileColoringBase
    {
        /// <summary>Back colour of a value.</summary>
        internal Color 낿(long time, double value, double referenceValue, int index) => this.GetLeftColor(time, value, referenceValue, index);

        /// <summary>Text colour of a value.</summary>
        internal Color 낒(long time, double value, double referenceValue, int index) => this.GetRightColor(time, value, referenceValue, index);

        /// <summary>The level a value reaches (null below all).</summary>
        internal VolumeProfileCustomColoringLevel 낭(long time, double value, double referenceValue, int index) => this.GetColoringLevel(time, value, referenceValue, index);

        internal IEnumerable<난.ColoringLevelItemBase> 낣() => this.GetAvailableKinds();

        internal void 낿(IList<SettingItem> settings, out bool createOrphaned) => this.UpdateSettings(settings, out createOrphaned);
    }

    /// <summary>A named list of levels: each a value, back (left) and text (right) colours, an optional session and alert.
    /// A value takes the checked level (of the sessions holding its time) with the highest threshold its magnitude
    /// reaches; below all it has no colour.</summary>
    internal abstract class VolumeProfileLevelsColoring : 냣낚
    {
        private readonly string name;
        protected readonly List<ColoringLevelItem> levels;

        protected VolumeProfileLevelsColoring(string name, params double[] values)
        {
            this.name = name;
            this.levels = values.Select((v, i) => this.CreateLevel(i == 0, v)).ToList();
            this.OnThemeChanged();
        }

        public override void OnThemeChanged()
        {
            var theme = TradingPlatform.PresentationLayer.Plugins.Application.Instance?.Themes?.SelectedTheme;
            var accent = theme?.AccentColor ?? Color.FromArgb(41, 98, 255);
            var text = theme?.PrimaryTextColor ?? Color.White;
            this.SetLevelColors(this.levels, Color.FromArgb(204, accent), text);
        }

        internal override IEnumerable<난.ColoringLevelItemBase> GetAvailableKinds() => this.levels;

        internal override VolumeProfileCustomColoringLevel GetColoringLevel(long key, double price, double volume, int levelIndex)
        {
            VolumeProfileCustomColoringLevel result = null;
            foreach (var item in this.levels)
            {
                if (!item.Level.IsChecked || item.SessionsContainer != null && !item.SessionsContainer.ContainsDate(key))
                    continue;
                if (Math.Abs(price) >= this.GetLevelValue(item.Level, Math.Abs(volume)) && (result == null || result.Value < item.Level.Value))
                    result = item.Level;
            }
            return result;
        }

        internal override Color GetLeftColor(long key, double price, double volume, int levelIndex) => this.GetColoringLevel(key, price, volume, levelIndex)?.LeftColor ?? Color.Empty;

        internal override Color GetRightColor(long key, double price, double volume, int levelIndex) => this.GetColoringLevel(key, price, volume, levelIndex)?.RightColor ?? Color.Empty;

        private string Key(int i, string kind) => $"{this.name}_{kind}_{i}";

        public override IList<SettingItem> Settings
        {
            get
            {
                var items = new List<SettingItem>();
                for (int i = 0; i < this.levels.Count; i++)
                {
                    var item = this.levels[i];
                    var group = new SettingItemSeparatorGroup($"{this.name} {i + 1}", this.SeparatorGroup?.SortIndex ?? 20);
                    items.Add(new SettingItemClusterColoringLevel(this.Key(i, LevelKey), item.Level)
                    {
                        Relation = this.Relation,
                        SeparatorGroup = group,
                        NumericPrecision = this.NumericPrecision,
                        Increment = (decimal)Math.Pow(10, -Math.Min(this.NumericPrecision, 9)),
                    });
                    items.Add(new SettingItemFile(this.Key(i, AlertKey), item.CustomAlertSoundPath, string.Empty, 0)
                    {
                        WithCheckBox = true,
                        Checked = item.UseAlert,
                        Relation = this.Relation,
                        SeparatorGroup = group,
                    });
                }
                return items;
            }
            set => this.UpdateSettings(value, out _);
        }

        /// <summary>Reads the levels back; <paramref name="needsRecalculation"/> tells whether a level or alert changed.</summary>
        public override void UpdateSettings(IList<SettingItem> settings, out bool needsRecalculation)
        {
            needsRecalculation = false;
            if (settings == null)
                return;
            for (int i = 0; i < this.levels.Count; i++)
            {
                var item = this.levels[i];
                if (settings.GetItemByName(this.Key(i, LevelKey))?.Value is VolumeProfileCustomColoringLevel level)
                {
                    bool changed = level.IsChecked != item.Level.IsChecked || level.Value != item.Level.Value || level.LeftColor != item.Level.LeftColor || level.RightColor != item.Level.RightColor;
                    item.Level.UpdateLevel(level);
                    needsRecalculation |= changed;
                }
                if (settings.GetItemByName(this.Key(i, AlertKey)) is SettingItemFile file)
                {
                    needsRecalculation |= item.UseAlert != file.Checked;
                    item.UseAlert = file.Checked;
                    item.CustomAlertSoundPath = file.Value as string;
                }
            }
        }
    }
}

namespace 넎
{
    /// <summary>The colouring of values (volumes, trades, deltas): levels at 25, 50, 75 and 90 (of the maximum in percent
    /// level type).</summary>
    internal class VolumeProfileValuesColoring : 냣.VolumeProfileLevelsColoring
    {
        public VolumeProfileValuesColoring(string name)
            : base(name, 25, 50, 75, 90)
        {
        }
    }
}

namespace 냤
{
    /// <summary>The colouring of percent values: levels at 10, 30, 50 and 70.</summary>
    internal class VolumeProfilePercentColoring : 냣.VolumeProfileLevelsColoring
    {
        public VolumeProfilePercentColoring(string name)
            : base(name, 10, 30, 50, 70)
        {
        }
    }
}
