// Chart centre: the level-colouring framework of the volume profile, the cluster cells and the time
// histogram (ColoringManager, InfoLevel*ColoringSetting are in the repository and stand on it; the profile's and
// cluster cells' CustomColoringManager is the repository's VolumeProfileColoring: Missing/VolumeProfile); absent from the repository, written from those callers. A colouring setting holds
// value levels, each with a colour and an optional alert; a value takes the colour of the highest level it reaches
// (levels in percent of the range's maximum).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring
{
    /// <summary>A colouring level of a setting: the core's level (threshold in percent of the total, colours), the
    /// sessions it holds in (null: all) and its alert.</summary>
    internal class CustomLevelEntry
    {
        public CustomLevelEntry(double value, Color color)
        {
            this.Level = new VolumeProfileCustomColoringLevel { IsChecked = true, Value = value, LeftColor = color, RightColor = Color.White };
        }

        public VolumeProfileCustomColoringLevel Level { get; }

        public ISessionsContainer SessionsContainer { get; set; }

        public AlertSettings Alert { get; } = new AlertSettings();
    }

    /// <summary>A named set of colouring levels (positive values; the delta setting adds negative ones) and its
    /// setting items. A value takes the checked level with the highest threshold it reaches.</summary>
    internal abstract class ColoringSettingBase : IDisposable
    {
        public const string SETTING_COLOR_ID = "_Color";
        protected const string SETTING_LEVELS_ID = "_Levels";
        protected const string SETTING_ALERT_ID = "_Alert";
        protected const string CustomLevelSelectorTypePositive = "Positive";
        protected const string CustomLevelSelectorTypeNegative = "Negative";

        protected readonly Dictionary<string, List<CustomLevelEntry>> _customLevels = new Dictionary<string, List<CustomLevelEntry>>();

        protected ColoringSettingBase(string id)
        {
            this.Id = id;
            this._customLevels[CustomLevelSelectorTypePositive] = new List<CustomLevelEntry>
            {
                new CustomLevelEntry(0, Color.FromArgb(60, 60, 60)),
                new CustomLevelEntry(50, Color.FromArgb(41, 98, 255)),
                new CustomLevelEntry(90, Color.FromArgb(239, 83, 80))
            };
            this._customLevels[CustomLevelSelectorTypeNegative] = new List<CustomLevelEntry>
            {
                new CustomLevelEntry(0, Color.FromArgb(120, 40, 40)),
                new CustomLevelEntry(50, Color.FromArgb(239, 83, 80))
            };
        }

        public string Id { get; }

        public SettingItemRelation Relation { get; set; }

        public SettingItemSeparatorGroup SeparatorGroup { get; set; }

        public int NumericPrecision { get; set; }

        public IEnumerable<CustomLevelEntry> AllLevels => this._customLevels.Values.SelectMany(l => l);

        /// <summary>A level's threshold as a value: its percent of the total.</summary>
        protected double GetCalculatedValue(VolumeProfileCustomColoringLevel level, double totalValue) => Math.Abs(totalValue) * level.Value / 100.0;

        /// <summary>The checked level (of the sessions holding <paramref name="time"/>) with the highest threshold the
        /// value reaches; null below all. The base looks at the positive levels with the value's magnitude.</summary>
        internal virtual VolumeProfileCustomColoringLevel GetCustomLevel(long time, double actualValue, double totalValue, int deltaValue)
        {
            VolumeProfileCustomColoringLevel result = null;
            foreach (var entry in this._customLevels[CustomLevelSelectorTypePositive])
            {
                if (!entry.Level.IsChecked || entry.SessionsContainer != null && !entry.SessionsContainer.ContainsDate(time))
                    continue;
                if (Math.Abs(actualValue) >= this.GetCalculatedValue(entry.Level, totalValue) && (result == null || result.Value < entry.Level.Value))
                    result = entry.Level;
            }
            return result;
        }

        public virtual IList<SettingItem> Settings
        {
            get
            {
                var items = new List<SettingItem>();
                foreach (var pair in this._customLevels)
                {
                    for (int i = 0; i < pair.Value.Count; i++)
                    {
                        var entry = pair.Value[i];
                        string key = this.Id + pair.Key + i;
                        items.Add(new SettingItemDouble(key + SETTING_LEVELS_ID, entry.Level.Value) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup, DecimalPlaces = this.NumericPrecision });
                        items.Add(new SettingItemPairColor(key + SETTING_COLOR_ID, new PairColor(entry.Level.LeftColor, entry.Level.RightColor, string.Empty, string.Empty)) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup });
                        items.Add(new SettingItemBoolean(key + SETTING_ALERT_ID, entry.Alert.EnabledAlert) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup });
                    }
                }
                if (this._customLevels[CustomLevelSelectorTypePositive].Count > 0)
                    items.Add(new SettingItemPairColor(this.Id + SETTING_COLOR_ID, new PairColor(this._customLevels[CustomLevelSelectorTypeNegative][^1].Level.LeftColor, this._customLevels[CustomLevelSelectorTypePositive][^1].Level.LeftColor, string.Empty, string.Empty)) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup });
                return items;
            }
            set
            {
                var holder = new SettingsHolder(value);
                foreach (var pair in this._customLevels)
                {
                    for (int i = 0; i < pair.Value.Count; i++)
                    {
                        var entry = pair.Value[i];
                        string key = this.Id + pair.Key + i;
                        if (holder.TryGetValue(key + SETTING_LEVELS_ID, out var v))
                            entry.Level.Value = Convert.ToDouble(v.Value);
                        if (holder.TryGetValue(key + SETTING_COLOR_ID, out var c) && c.Value is PairColor colors)
                        {
                            entry.Level.LeftColor = colors.Color1;
                            entry.Level.RightColor = colors.Color2;
                        }
                        if (holder.TryGetValue(key + SETTING_ALERT_ID, out var a))
                            entry.Alert.EnabledAlert = (bool)a.Value;
                        entry.Alert.Value = pair.Key == CustomLevelSelectorTypeNegative ? -entry.Level.Value : entry.Level.Value;
                        entry.Alert.SessionsContainer = entry.SessionsContainer;
                    }
                }
            }
        }

        public virtual void OnThemeChanged()
        {
        }

        public void Dispose()
        {
        }
    }

    /// <summary>Levels over the absolute value (volumes, trades).</summary>
    internal class VPLevelColoringSetting : ColoringSettingBase
    {
        public VPLevelColoringSetting(string id)
            : base(id)
        {
        }
    }

    /// <summary>Levels kept apart for negative and positive values (deltas).</summary>
    internal class VPLevelDeltaPositivityColoringSetting : ColoringSettingBase
    {
        public VPLevelDeltaPositivityColoringSetting(string id)
            : base(id)
        {
        }

        protected virtual string FirstGroupSeparatorText => string.Empty;

        protected virtual string SecondGroupSeparatorText => string.Empty;

        internal override VolumeProfileCustomColoringLevel GetCustomLevel(long time, double actualValue, double totalValue, int deltaValue)
        {
            var key = actualValue < 0 ? CustomLevelSelectorTypeNegative : CustomLevelSelectorTypePositive;
            VolumeProfileCustomColoringLevel result = null;
            foreach (var entry in this._customLevels[key])
            {
                if (!entry.Level.IsChecked || entry.SessionsContainer != null && !entry.SessionsContainer.ContainsDate(time))
                    continue;
                if (Math.Abs(actualValue) >= this.GetCalculatedValue(entry.Level, totalValue) && (result == null || result.Value < entry.Level.Value))
                    result = entry.Level;
            }
            return result;
        }
    }

    /// <summary>Chooses the colouring setting of a field and answers colours and alerts of values.</summary>
    internal abstract class ColoringManagerBase : IDisposable
    {
        protected readonly List<ColoringSettingBase> _customizableSettingsCombined = new List<ColoringSettingBase>();
        private readonly VPLevelColoringSetting volumeColoringSetting;
        private readonly VPLevelDeltaPositivityColoringSetting deltaColoringSetting;

        protected ColoringManagerBase()
        {
            this._customizableSettingsCombined.Add(this.volumeColoringSetting = new VPLevelColoringSetting("Volume for each node"));
            this._customizableSettingsCombined.Add(this.deltaColoringSetting = new VPLevelDeltaPositivityColoringSetting("Delta for each node"));
        }

        /// <summary>Whether colours are interpolated between levels (otherwise each level is one colour).</summary>
        protected virtual bool AllowGradientMode { get; } = true;

        public VolumeAnalysisField DataSource { get; set; }

        protected virtual ColoringSettingBase GetColoringSetting(VolumeAnalysisField field)
        {
            return field.ToString().Contains("Delta", StringComparison.Ordinal) ? this.deltaColoringSetting : this.volumeColoringSetting;
        }

        public List<SettingItem> GetTypedSettings(SettingItemRelation volumeRelation, SettingItemRelation deltaRelation, SettingItemRelation none, SettingItemSeparatorGroup separatorGroup)
        {
            this.volumeColoringSetting.Relation = volumeRelation;
            this.volumeColoringSetting.SeparatorGroup = separatorGroup;
            this.deltaColoringSetting.Relation = deltaRelation;
            this.deltaColoringSetting.SeparatorGroup = separatorGroup;
            var result = new List<SettingItem>();
            result.AddRange(this.volumeColoringSetting.Settings);
            result.AddRange(this.deltaColoringSetting.Settings);
            return result;
        }

        /// <summary>Reads the settings back; tells whether an alert changed.</summary>
        public void UpdateSettings(IList<SettingItem> value, out bool alertsChanged)
        {
            var before = this.GetSettings().Select(a => (a.EnabledAlert, a.Value)).ToList();
            foreach (var setting in this._customizableSettingsCombined)
                setting.Settings = value;
            var after = this.GetSettings().Select(a => (a.EnabledAlert, a.Value)).ToList();
            alertsChanged = !before.SequenceEqual(after);
        }

        /// <summary>The enabled and disabled alerts of the current field's levels.</summary>
        public IEnumerable<AlertSettings> GetSettings() => this.GetColoringSetting(this.DataSource).AllLevels.Select(l => l.Alert);

        /// <summary>The level of a value (side 1: the negative side).</summary>
        protected VolumeProfileCustomColoringLevel GetLevel(long ticks, double value, double max, int side)
            => this.GetColoringSetting(this.DataSource).GetCustomLevel(ticks, side == 1 ? -Math.Abs(value) : value, max, side);

        protected Color GetColor(long ticks, double value, double max, int side) => this.GetLevel(ticks, value, max, side)?.LeftColor ?? Color.Empty;

        public Brush GetBrush(long ticks, double value, double max, int side) => new SolidBrush(this.GetColor(ticks, value, max, side));

        public Brush GetStringBrush(long ticks, double value, double max, int side) => new SolidBrush(this.GetLevel(ticks, value, max, side)?.RightColor ?? Color.White);

        /// <summary>The level bands as rectangles of the unit range (for the settings' preview).</summary>
        public IEnumerable<BinnedRectangle> GetBinnedRectangles()
        {
            var levels = this.GetColoringSetting(this.DataSource).AllLevels.Select(e => e.Level).Where(l => l.IsChecked).OrderBy(l => l.Value).ToList();
            for (int i = 0; i < levels.Count; i++)
            {
                double from = levels[i].Value;
                double to = i + 1 < levels.Count ? levels[i + 1].Value : 100;
                yield return new BinnedRectangle(from, to, levels[i].LeftColor);
            }
        }

        public virtual void OnThemeChanged()
        {
            foreach (var setting in this._customizableSettingsCombined)
                setting.OnThemeChanged();
        }

        public void Dispose()
        {
            foreach (var setting in this._customizableSettingsCombined)
                setting.Dispose();
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    /// <summary>A band of a colouring: from/to in percent of the maximum, and its colour.</summary>
    internal class BinnedRectangle
    {
        public BinnedRectangle(double from, double to, Color color)
        {
            this.From = from;
            this.To = to;
            this.Color = color;
        }

        public double From { get; }

        public double To { get; }

        public Color Color { get; }
    }

}
