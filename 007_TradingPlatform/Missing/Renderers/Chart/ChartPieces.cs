// Chart centre: pieces the chart's renderers, tools and the volume-profile settings name and no file of
// the repository defines; written from their callers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A value alert of the time histogram: fires when a bar's value reaches <see cref="Value"/> (negative:
    /// falls to it), in the sessions given, with a sound.</summary>
    public class AlertSettings
    {
        public bool EnabledAlert { get; set; }

        public double Value { get; set; }

        public ISessionsContainer SessionsContainer { get; set; }

        public string CustomAlertSoundPath { get; set; } = string.Empty;
    }

    /// <summary>
    /// The largest positive and the smallest negative value of the histogram's field among the bars of the session
    /// (or, without sessions, the day in the chart's time zone) a time belongs to; the time histogram scales its bars by it.
    /// </summary>
    public class MaxValueProvider
    {
        private readonly Dictionary<(VolumeAnalysisField, DateTime), (double max, double min)> cache = new();

        public ISessionsContainer SessionContainer { get; set; }

        public TimeZone TimeZone { get; set; }

        public HistoricalData HistoricalData { get; set; }

        public VolumeAnalysisField[] DataSources { get; set; } = Array.Empty<VolumeAnalysisField>();

        /// <summary>No settings of its own (the histogram's list is kept as it is).</summary>
        public IList<SettingItem> Settings
        {
            get => new List<SettingItem>();
            set { }
        }

        /// <summary>A new chart (symbol, period): the values found are dropped.</summary>
        public void NewChart() => this.cache.Clear();

        /// <summary>The newest bar changed: its period is found again.</summary>
        public void ScrollToEnd()
        {
            var last = this.HistoricalData != null && this.HistoricalData.Count > 0 ? this.HistoricalData[0] : null;
            if (last == null)
                return;
            var day = this.PeriodOf(last.TicksLeft);
            foreach (var key in this.cache.Keys.Where(k => k.Item2 == day).ToList())
                this.cache.Remove(key);
        }

        public double GetMaxValueInPositiveRange(VolumeAnalysisField field, long ticks) => this.Find(field, ticks).max;

        public double GetMaxValueInNegativeRange(VolumeAnalysisField field, long ticks) => this.Find(field, ticks).min;

        private DateTime PeriodOf(long ticks)
        {
            var utc = new DateTime(ticks, DateTimeKind.Utc);
            var info = this.TimeZone?.TimeZoneInfo ?? TimeZoneInfo.Utc;
            return TimeZoneInfo.ConvertTimeFromUtc(utc, info).Date;
        }

        private (double max, double min) Find(VolumeAnalysisField field, long ticks)
        {
            var period = this.PeriodOf(ticks);
            if (this.cache.TryGetValue((field, period), out var found))
                return found;
            double max = 0, min = 0;
            if (this.HistoricalData != null)
            {
                for (int i = 0; i < this.HistoricalData.Count; i++)
                {
                    var item = this.HistoricalData[i, SeekOriginHistory.Begin];
                    if (item?.VolumeAnalysisData?.Total == null || this.PeriodOf(item.TicksLeft) != period)
                        continue;
                    if (this.SessionContainer != null && !this.SessionContainer.ContainsDate(item.TicksLeft))
                        continue;
                    double value = item.VolumeAnalysisData.Total.GetValue(field);
                    max = Math.Max(max, value);
                    min = Math.Min(min, value);
                }
            }
            return this.cache[(field, period)] = (max, min);
        }
    }

    /// <summary>A drop-down menu drawn on a tool (the POC line's field and range menus): a text plate that opens the
    /// items <see cref="InitItems"/> gives when clicked.</summary>
    public class HostingObject
    {
        private static readonly Font font = new Font(FontFamily.GenericSansSerif, 8f);
        private bool hovered;
        private bool pressed;

        public Func<List<NativeMenuItem>> InitItems { get; set; }

        public string Text { get; set; } = string.Empty;

        public Rectangle ClientRectangle { get; private set; }

        public Color BackColor { get; set; } = Color.FromArgb(60, 60, 60);

        public Color HoverBackColor { get; set; } = Color.FromArgb(90, 90, 90);

        public Color ForeColor { get; set; } = Color.White;

        /// <summary>The menu the last click opened (null: none).</summary>
        public NativeContextMenu OpenedMenu { get; private set; }

        public void Draw(Graphics gr, int x, int y)
        {
            var size = gr.MeasureString(this.Text ?? string.Empty, font).ToSize();
            this.ClientRectangle = new Rectangle(x, y, size.Width + 8, size.Height + 4);
            using var back = new SolidBrush(this.hovered ? this.HoverBackColor : this.BackColor);
            using var fore = new SolidBrush(this.ForeColor);
            gr.FillRectangle(back, this.ClientRectangle);
            gr.DrawString(this.Text ?? string.Empty, font, fore, x + 4, y + 2);
        }

        public void ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            bool over = this.ClientRectangle.Contains(e.Location);
            if (over != this.hovered)
                e.NeedRedraw = true;
            this.hovered = over;
        }

        public void ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            this.pressed = this.ClientRectangle.Contains(e.Location);
            if (this.pressed)
                e.Handled = true;
        }

        public void ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            if (this.pressed && this.ClientRectangle.Contains(e.Location) && this.InitItems != null)
            {
                var menu = new NativeContextMenu();
                foreach (var item in this.InitItems())
                    menu.Items.Add(item);
                this.OpenedMenu = menu;
                e.Handled = true;
            }
            this.pressed = false;
        }

        public void ThemeChanged()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            if (theme == null)
                return;
            this.BackColor = theme.SecondaryBackColor;
            this.HoverBackColor = theme.AccentColor;
        }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    /// <summary>Which side of a field pair a bar statistic's colour is for (ChartBarStatisticRenderer).</summary>
    public enum VolumeProfileSource
    {
        first,
        second,
        firstSecond
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    /// <summary>Base of the profile's accumulated level items (VolumeProfileItem, VolumeProfilePairItem).</summary>
    internal abstract class VolumeProfileItemBase
    {
    }

    /// <summary>The extra settings a profile content carries (the cluster's extension lines): on/off, the field they
    /// follow and their own setting items.</summary>
    internal abstract class VolumeProfileMiscSettings
    {
        public bool Enabled { get; set; }

        public VolumeAnalysisField Field { get; set; }

        public abstract IList<SettingItem> CreateSettings(SettingItemRelationVisibility srPOC, SettingItemRelationVisibility generalPOC);
    }
}
