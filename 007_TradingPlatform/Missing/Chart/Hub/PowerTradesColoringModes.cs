// Chart centre (h/charta): the two power-trades colouring modes the item settings create beside the delta mode (which
// is in the repository and is their model): one colour for every zone, and a colour by the zone's volume against a
// filter. Absent from the repository; written from the item settings' calls and the IPowerTradesColoringMode contract.
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.ColoringModes
{
    /// <summary>Every zone in one colour (the selected one in the highlight colour), one alert sound.</summary>
    internal class PowerTradesDefaultColoringMode : IPowerTradesColoringMode
    {
        private const int transparency = 76;
        private const string ColorName = "PowerTradesDefaultColor";
        private const string HighlightName = "PowerTradesDefaultHighlightColor";
        private const string SoundName = "PowerTradesDefaultSound";
        private const string TelegramName = "PowerTradesDefaultTelegram";

        private Pen pen, highlightPen;
        private SolidBrush brush, highlightBrush;
        private Color color, highlightColor;
        private bool allowSound = true;

        public PowerTradesDefaultColoringMode()
        {
            this.Color = Color.FromArgb(41, 98, 255);
            this.HighlightColor = Color.Orange;
            this.ResetSoundToDefault();
        }

        internal Color Color
        {
            get => this.color;
            private set
            {
                this.color = value;
                this.pen = new Pen(value);
                this.brush = new SolidBrush(Color.FromArgb(transparency, value));
            }
        }

        internal Color HighlightColor
        {
            get => this.highlightColor;
            private set
            {
                this.highlightColor = value;
                this.highlightPen = new Pen(value);
                this.highlightBrush = new SolidBrush(Color.FromArgb(transparency, value));
            }
        }

        public string SoundPath { get; private set; }

        public PowerTradesColoringMode ColoringMode => PowerTradesColoringMode.Default;

        public bool AllowPlayAlertSound => this.allowSound;

        public bool AllowSendToTelegram { get; private set; }

        public IList<SettingItem> Settings
        {
            get => new List<SettingItem>
            {
                new SettingItemFile(SoundName, this.SoundPath) { Checked = this.allowSound, WithCheckBox = true, DefaultFolder = FilesHelper.SoundsFolder },
                new SettingItemBoolean(TelegramName, this.AllowSendToTelegram),
                new SettingItemColor(ColorName, this.Color),
                new SettingItemColor(HighlightName, this.HighlightColor)
            };
            set
            {
                var holder = new SettingsHolder(value);
                if (holder.TryGetValue(SoundName, out var sound) && sound is SettingItemFile file)
                {
                    this.allowSound = file.Checked;
                    this.SoundPath = (string)file.Value;
                }
                if (holder.TryGetValue(TelegramName, out var telegram))
                    this.AllowSendToTelegram = (bool)telegram.Value;
                if (holder.TryGetValue(ColorName, out var c))
                    this.Color = (Color)c.Value;
                if (holder.TryGetValue(HighlightName, out var h))
                    this.HighlightColor = (Color)h.Value;
            }
        }

        public (Pen, Brush) GetStyle(PowerTradesArea area) => area.IsSelected ? (this.highlightPen, this.highlightBrush) : (this.pen, this.brush);

        public void ResetSoundToDefault()
        {
            this.allowSound = true;
            this.SoundPath = Path.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.DefaultAlert]);
        }

        public string GetSoundFilePath(PowerTradesArea area) => this.SoundPath;

        public void OnThemeChanged()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            if (theme == null)
                return;
            this.Color = theme.AccentColor;
            this.HighlightColor = theme.AccentTextColor;
        }
    }

    /// <summary>Zones whose volume reaches <see cref="FilterVolume"/> in the filtered colour, the others in the
    /// ordinary colour; the alert sound only for the filtered ones.</summary>
    internal class PowerTradesFilteringColoringMode : IPowerTradesColoringMode
    {
        private const int transparency = 76;
        private const string FilterName = "PowerTradesFilterVolume";
        private const string ColorsName = "PowerTradesFilterColors";
        private const string SoundName = "PowerTradesFilterSound";
        private const string TelegramName = "PowerTradesFilterTelegram";

        private Pen filteredPen, otherPen, highlightPen;
        private SolidBrush filteredBrush, otherBrush, highlightBrush;
        private Color filteredColor, otherColor;
        private bool allowSound = true;

        public PowerTradesFilteringColoringMode()
        {
            this.SetColors(Color.Gold, Color.Gray);
            this.highlightPen = new Pen(Color.Orange);
            this.highlightBrush = new SolidBrush(Color.FromArgb(transparency, Color.Orange));
            this.ResetSoundToDefault();
        }

        public double FilterVolume { get; private set; } = 1000;

        public string SoundPath { get; private set; }

        public PowerTradesColoringMode ColoringMode => PowerTradesColoringMode.ByFilteredVolume;

        public bool AllowPlayAlertSound => this.allowSound;

        public bool AllowSendToTelegram { get; private set; }

        private void SetColors(Color filtered, Color other)
        {
            this.filteredColor = filtered;
            this.otherColor = other;
            this.filteredPen = new Pen(filtered);
            this.filteredBrush = new SolidBrush(Color.FromArgb(transparency, filtered));
            this.otherPen = new Pen(other);
            this.otherBrush = new SolidBrush(Color.FromArgb(transparency, other));
        }

        private bool IsFiltered(PowerTradesArea area) => area.Data != null && area.Data.CumulativeVolume >= this.FilterVolume;

        public IList<SettingItem> Settings
        {
            get => new List<SettingItem>
            {
                new SettingItemDouble(FilterName, this.FilterVolume),
                new SettingItemPairColor(ColorsName, new PairColor(this.filteredColor, this.otherColor, string.Empty, string.Empty)),
                new SettingItemFile(SoundName, this.SoundPath) { Checked = this.allowSound, WithCheckBox = true, DefaultFolder = FilesHelper.SoundsFolder },
                new SettingItemBoolean(TelegramName, this.AllowSendToTelegram)
            };
            set
            {
                var holder = new SettingsHolder(value);
                if (holder.TryGetValue(FilterName, out var filter))
                    this.FilterVolume = (double)filter.Value;
                if (holder.TryGetValue(ColorsName, out var colors) && colors.Value is PairColor pair)
                    this.SetColors(pair.Color1, pair.Color2);
                if (holder.TryGetValue(SoundName, out var sound) && sound is SettingItemFile file)
                {
                    this.allowSound = file.Checked;
                    this.SoundPath = (string)file.Value;
                }
                if (holder.TryGetValue(TelegramName, out var telegram))
                    this.AllowSendToTelegram = (bool)telegram.Value;
            }
        }

        public (Pen, Brush) GetStyle(PowerTradesArea area)
        {
            if (area.IsSelected)
                return (this.highlightPen, this.highlightBrush);
            return this.IsFiltered(area) ? (this.filteredPen, this.filteredBrush) : (this.otherPen, this.otherBrush);
        }

        public void ResetSoundToDefault()
        {
            this.allowSound = true;
            this.SoundPath = Path.Combine(FilesHelper.SoundsFolder, Sound.Defaults[Sound.DefaultAlert]);
        }

        public string GetSoundFilePath(PowerTradesArea area) => this.IsFiltered(area) ? this.SoundPath : null;

        public void OnThemeChanged()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            if (theme == null)
                return;
            this.SetColors(theme.BuyColor, theme.SecondaryBackColor);
        }
    }
}
