// Chart centre (h/charta): the level-colouring framework of the volume profile, the cluster cells and the time
// histogram (ColoringManager, InfoLevel*ColoringSetting and VolumeValueInfo.CustomColoringManager are in the
// repository and stand on it); absent from the repository, written from those callers. A colouring setting holds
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
    /// <summary>One colouring level: from <see cref="Value"/> percent of the maximum up, the level's colour; with an
    /// alert, a value reaching <see cref="AlertValue"/> is told.</summary>
    internal class ColoringLevel
    {
        public double Value { get; set; }

        public Color Color { get; set; }

        public Color TextColor { get; set; } = Color.White;

        public AlertSettings Alert { get; } = new AlertSettings();
    }

    /// <summary>A named set of colouring levels and its setting items.</summary>
    internal abstract class ColoringSettingBase : IDisposable
    {
        public const string SETTING_COLOR_ID = "_Color";
        protected const string SETTING_LEVELS_ID = "_Levels";
        protected const string SETTING_ALERT_ID = "_Alert";

        protected ColoringSettingBase(string id)
        {
            this.Id = id;
            this.Levels = new List<ColoringLevel>
            {
                new ColoringLevel { Value = 0, Color = Color.FromArgb(60, 60, 60) },
                new ColoringLevel { Value = 50, Color = Color.FromArgb(41, 98, 255) },
                new ColoringLevel { Value = 90, Color = Color.FromArgb(239, 83, 80) }
            };
        }

        public string Id { get; }

        public SettingItemRelationVisibility Relation { get; set; }

        public SettingItemSeparatorGroup SeparatorGroup { get; set; }

        public int NumericPrecision { get; set; }

        public List<ColoringLevel> Levels { get; }

        /// <summary>The level a value reaches (in percent of <paramref name="max"/>), or null below the first.</summary>
        public virtual ColoringLevel GetLevel(double value, double max)
        {
            double percent = max == 0 ? 0 : Math.Abs(value) * 100.0 / Math.Abs(max);
            return this.Levels.Where(l => percent >= l.Value).OrderByDescending(l => l.Value).FirstOrDefault();
        }

        public virtual IList<SettingItem> Settings
        {
            get
            {
                var items = new List<SettingItem>();
                for (int i = 0; i < this.Levels.Count; i++)
                {
                    var level = this.Levels[i];
                    items.Add(new SettingItemDouble(this.Id + SETTING_LEVELS_ID + i, level.Value) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup, DecimalPlaces = this.NumericPrecision });
                    items.Add(new SettingItemPairColor(this.Id + SETTING_COLOR_ID + i, new PairColor(level.Color, level.TextColor, string.Empty, string.Empty)) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup });
                    items.Add(new SettingItemBoolean(this.Id + SETTING_ALERT_ID + i, level.Alert.EnabledAlert) { Relation = this.Relation, SeparatorGroup = this.SeparatorGroup });
                }
                return items;
            }
            set
            {
                var holder = new SettingsHolder(value);
                for (int i = 0; i < this.Levels.Count; i++)
                {
                    var level = this.Levels[i];
                    if (holder.TryGetValue(this.Id + SETTING_LEVELS_ID + i, out var v))
                        level.Value = Convert.ToDouble(v.Value);
                    if (holder.TryGetValue(this.Id + SETTING_COLOR_ID + i, out var c) && c.Value is PairColor pair)
                    {
                        level.Color = pair.Color1;
                        level.TextColor = pair.Color2;
                    }
                    if (holder.TryGetValue(this.Id + SETTING_ALERT_ID + i, out var a))
                        level.Alert.EnabledAlert = (bool)a.Value;
                    level.Alert.Value = level.Value;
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

    /// <summary>Levels kept apart for negative and positive values (deltas): the first levels for the negative zone,
    /// the second for the positive one.</summary>
    internal class VPLevelDeltaPositivityColoringSetting : ColoringSettingBase
    {
        public VPLevelDeltaPositivityColoringSetting(string id)
            : base(id)
        {
            this.NegativeLevels = new List<ColoringLevel>
            {
                new ColoringLevel { Value = 0, Color = Color.FromArgb(120, 40, 40) },
                new ColoringLevel { Value = 50, Color = Color.FromArgb(239, 83, 80) }
            };
        }

        protected virtual string FirstGroupSeparatorText => string.Empty;

        protected virtual string SecondGroupSeparatorText => string.Empty;

        public List<ColoringLevel> NegativeLevels { get; }

        public override ColoringLevel GetLevel(double value, double max)
        {
            if (value >= 0)
                return base.GetLevel(value, max);
            double percent = max == 0 ? 0 : Math.Abs(value) * 100.0 / Math.Abs(max);
            return this.NegativeLevels.Where(l => percent >= l.Value).OrderByDescending(l => l.Value).FirstOrDefault();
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

        public List<SettingItem> GetTypedSettings(SettingItemRelationVisibility volumeRelation, SettingItemRelationVisibility deltaRelation, SettingItemRelationVisibility none, SettingItemSeparatorGroup separatorGroup)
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
        public IEnumerable<AlertSettings> GetSettings() => this.GetColoringSetting(this.DataSource).Levels.Select(l => l.Alert);

        protected Color GetColor(double value, double max, int side)
        {
            var level = this.GetColoringSetting(this.DataSource).GetLevel(side == 1 ? -Math.Abs(value) : value, max);
            return level?.Color ?? Color.Empty;
        }

        public Brush GetBrush(long ticks, double value, double max, int side) => new SolidBrush(this.GetColor(value, max, side));

        public Brush GetStringBrush(long ticks, double value, double max, int side)
        {
            var level = this.GetColoringSetting(this.DataSource).GetLevel(side == 1 ? -Math.Abs(value) : value, max);
            return new SolidBrush(level?.TextColor ?? Color.White);
        }

        /// <summary>The level bands as rectangles of the unit range (for the settings' preview).</summary>
        public IEnumerable<BinnedRectangle> GetBinnedRectangles()
        {
            var levels = this.GetColoringSetting(this.DataSource).Levels.OrderBy(l => l.Value).ToList();
            for (int i = 0; i < levels.Count; i++)
            {
                double from = levels[i].Value;
                double to = i + 1 < levels.Count ? levels[i + 1].Value : 100;
                yield return new BinnedRectangle(from, to, levels[i].Color);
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

    /// <summary>The user's custom level colouring of a profile content or of cluster cells.</summary>
    internal class CustomColoringManager : ColoringManagerBase
    {
        public List<SettingItem> CreateSettings(SettingItemRelationVisibility valueRelation, SettingItemRelationVisibility deltaRelation, SettingItemRelationVisibility none, SettingItemSeparatorGroup separatorGroup)
            => this.GetTypedSettings(valueRelation, deltaRelation, none, separatorGroup);

        public void ApplySettings(IList<SettingItem> value, out bool alertsChanged) => this.UpdateSettings(value, out alertsChanged);

        /// <summary>The percent of <paramref name="max"/> of the level a value reaches (0 below the first).</summary>
        public double GetCustomColoringLevel(long time, double value, double max, int side)
            => this.GetColoringSetting(this.DataSource).GetLevel(side == 1 ? -Math.Abs(value) : value, max)?.Value ?? 0;

        public Color GetLevelColor(long time, double value, double max, int side) => this.GetColor(value, max, side);

        public SolidBrush GetTextColor(long time, double value, double max, int side) => (SolidBrush)this.GetStringBrush(time, value, max, side);
    }
}
