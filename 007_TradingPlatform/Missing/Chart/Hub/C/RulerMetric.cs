// Chart centre (h/chartC): the chart ruler's (냣내) pieces the repository lacks, written from their callers: the base of
// its metrics (냣냎, one label/value row of the ruler's table) and the ruler's own look (냣냶).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace 냣
{
    /// <summary>
    /// One row of the ruler's table: a label and the value the metric computes from the measured span. The value is
    /// recomputed on each measure (a failing or null value shows the fallback text); the row is shown when Visible.
    /// </summary>
    internal abstract class 냣냎 : ILocalizable
    {
        protected readonly 냣냶 tool;
        private string labelText;
        private string valueText;

        protected 냣냎(냣냶 tool)
        {
            this.tool = tool;
            this.Visible = true;
            this.Localize();
        }

        /// <summary>What a metric shows when it has nothing to measure (e.g. no risk limit set).</summary>
        protected static string EMPTY_VALUE => g.qf.낒낤();

        protected abstract string LabelText { get; }

        /// <summary>The metric's value for the measured span (null: nothing to show).</summary>
        protected abstract string 낿(너.MeasureData measure);

        public bool Visible { get; set; }

        internal int LabelLength => this.labelText?.Length ?? 0;

        internal int ValueLength => this.valueText?.Length ?? 0;

        // The key of the metric's visibility setting (the money metric stands twice, once per mode, with its own label).
        private string SettingName => this.GetType().Name + "." + this.LabelText;

        /// <summary>Recomputes the value from the measured span.</summary>
        internal void 낒(너.MeasureData measure)
        {
            string value = null;
            try
            {
                value = this.낿(measure);
            }
            finally
            {
                this.valueText = value ?? g.qf.낒낤();
            }
        }

        internal SizeF 낿(Graphics graphics) => graphics.MeasureString(this.labelText, this.tool.LabelsFont);

        internal SizeF 낒(Graphics graphics) => graphics.MeasureString(this.valueText, this.tool.ValuesFont);

        internal void 낿(Graphics graphics, Brush labelBrush, Brush valueBrush, int labelLeft, int valueLeft, int top)
        {
            graphics.DrawString(this.labelText, this.tool.LabelsFont, labelBrush, labelLeft, top);
            graphics.DrawString(this.valueText, this.tool.ValuesFont, valueBrush, valueLeft, top);
        }

        public void Localize() => this.labelText = loc._(this.LabelText);

        /// <summary>The metric's visibility; set takes the ruler's whole list and reads the metric's own item from it.</summary>
        public IList<SettingItem> Settings
        {
            get => new List<SettingItem> { new SettingItemBoolean(this.SettingName, this.Visible) { Text = this.labelText } };
            set
            {
                var item = value?.FirstOrDefault(x => x.Name == this.SettingName);
                if (item?.Value is bool visible)
                    this.Visible = visible;
            }
        }
    }

    /// <summary>
    /// The ruler's look: its line, the fill of the measured area and of the table, and the table's fonts and colours.
    /// Empty colours mean no fill. Colours and fonts follow the theme until set.
    /// </summary>
    internal class 냣냶 : IThemeChanged
    {
        private const string LineSettingsName = "RulerLine";
        private const string BackgroundColorName = "RulerBackgroundColor";
        private const string LabelsBackgroundColorName = "RulerLabelsBackgroundColor";
        private const string LabelsFontColorName = "RulerLabelsFontColor";
        private const string ValuesFontColorName = "RulerValuesFontColor";

        public LineOptions LineSettings { get; private set; } = new LineOptions { WithCheckBox = false };
        public Color BackgroundColor { get; set; }
        public Color LabelsBackgroundColor { get; set; }
        public Color LabelsFontColor { get; set; }
        public Color ValuesFontColor { get; set; }
        public Font LabelsFont { get; private set; }
        public Font ValuesFont { get; private set; }

        public 냣냶()
        {
            this.OnThemeChanged();
        }

        public void OnThemeChanged()
        {
            var theme = Application.Instance?.Themes?.SelectedTheme;
            this.LabelsFont = new Font(SystemFonts.DefaultFont.FontFamily, 9f, GraphicsUnit.Point);
            this.ValuesFont = new Font(SystemFonts.DefaultFont.FontFamily, 9f, FontStyle.Bold, GraphicsUnit.Point);
            if (theme == null)
                return;
            this.LineSettings.Color = theme.AccentColor;
            this.BackgroundColor = Color.FromArgb(40, theme.AccentColor);
            this.LabelsBackgroundColor = theme.SecondaryBackColor;
            this.LabelsFontColor = theme.SecondaryTextColor;
            this.ValuesFontColor = theme.PrimaryTextColor;
        }

        public IList<SettingItem> Settings
        {
            get => new List<SettingItem>
            {
                new SettingItemLineOptions(LineSettingsName, (LineOptions)this.LineSettings.Clone()) { Text = loc._(LineSettingsName) },
                new SettingItemColor(BackgroundColorName, this.BackgroundColor) { Text = loc._(BackgroundColorName) },
                new SettingItemColor(LabelsBackgroundColorName, this.LabelsBackgroundColor) { Text = loc._(LabelsBackgroundColorName) },
                new SettingItemColor(LabelsFontColorName, this.LabelsFontColor) { Text = loc._(LabelsFontColorName) },
                new SettingItemColor(ValuesFontColorName, this.ValuesFontColor) { Text = loc._(ValuesFontColorName) },
            };
            set
            {
                if (value == null)
                    return;
                foreach (var item in value)
                {
                    switch (item.Name)
                    {
                        case LineSettingsName when item.Value is LineOptions line:
                            this.LineSettings = line;
                            break;
                        case BackgroundColorName when item.Value is Color c:
                            this.BackgroundColor = c;
                            break;
                        case LabelsBackgroundColorName when item.Value is Color c:
                            this.LabelsBackgroundColor = c;
                            break;
                        case LabelsFontColorName when item.Value is Color c:
                            this.LabelsFontColor = c;
                            break;
                        case ValuesFontColorName when item.Value is Color c:
                            this.ValuesFontColor = c;
                            break;
                    }
                }
            }
        }
    }
}
