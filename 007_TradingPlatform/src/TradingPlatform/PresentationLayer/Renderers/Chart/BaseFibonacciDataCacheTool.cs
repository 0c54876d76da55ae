/*
 * Base for Fibonacci drawings: holds the per-level options array, a shared fill colour with its
 * brush, and the trend-line and fill-area switches, and turns them into pens, fonts and brushes
 * for drawing each level. Subclasses build levels through InitFibLines, which calls the
 * overridable CreateLevel for each value, and supply prices through CalculatePriceByLevel. The
 * Settings getter publishes cloned levels and the switches as editor items. The setter reads the
 * same names back and replaces the live state, so the names used in both directions must stay
 * equal.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.String;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public abstract class BaseFibonacciDataCacheTool : DataCacheTool
    {
        /// <summary>
        /// FillAreaBrush stays null when the four-argument constructor is used.
        /// </summary>
        public class FibLineStyle
        {
            public Pen LinePen { get; private set; }

            public Pen RayPen { get; private set; }

            public Font CaptionFont { get; private set; }

            public Color CaptionFontColor { get; private set; }

            public Brush FillAreaBrush { get; private set; }

            public FibLineStyle(Pen linePen, Font captionFont, Color captionFontColor, Pen rayPen)
            {
                LinePen = linePen;
                RayPen = rayPen;
                CaptionFont = captionFont;
                CaptionFontColor = captionFontColor;
            }

            public FibLineStyle(Pen linePen, Font captionFont, Color captionFontColor, Pen rayPen, Brush fillAreaBrush)
                : this(linePen, captionFont, captionFontColor, rayPen)
            {
                FillAreaBrush = fillAreaBrush;
            }
        }

        /// <summary>
        /// Alpha value, out of 255, used for both the shared and the per-level fill colours.
        /// </summary>
        private const int fillAreaTransparency = 50;

        private const string LOC_GROUP = "Platform.Drawings";

        private const string LEVELS_SETTING_NAME = "FibonacciLevels";

        private const string TREND_LINE_SETTING_NAME = "TrendLineShowed";

        private const string FILL_AREA_SETTING_NAME = "ShowFilledArea";

        private const string FILL_AREA_COLOR_SETTING_NAME = "FilledAreaColor";

        private const string FILL_AREA_GROUP_NAME = "FillArea";

        /// <summary>
        /// Starts empty rather than null so the Settings getter can select over it before any
        /// levels are built.
        /// </summary>
        public FibonacciLevelOptions[] levelsOptions = new FibonacciLevelOptions[0];

        public string[] fibLevelText;

        private Color commonFilledAreaStyle;

        private Brush filledAreaBrush;

        private bool showFilledArea;

        private bool trendLineShowed;

        /// <summary>
        /// Default level percentages, 11 values from 0 to 423.6, which subclasses can override.
        /// </summary>
        protected virtual double[] FibonacciLevels => new double[11]
        {
            0.0, 23.6, 38.2, 50.0, 61.8, 78.6, 100.0, 138.2, 161.8, 261.8,
            423.6
        };

        /// <summary>
        /// Assigning a colour equal to the current one is ignored. Any other value also replaces
        /// FilledAreaBrush with a new solid brush, which keeps the colour and the brush in step.
        /// </summary>
        public Color CommonFilledAreaStyle
        {
            get
            {
                return commonFilledAreaStyle;
            }
            set
            {
                if (!(commonFilledAreaStyle == value))
                {
                    commonFilledAreaStyle = value;
                    FilledAreaBrush = new SolidBrush(value);
                }
            }
        }

        internal Brush FilledAreaBrush
        {
            get
            {
                return filledAreaBrush;
            }
            private set
            {
                filledAreaBrush = value;
            }
        }

        internal bool ShowFilledArea
        {
            get
            {
                return showFilledArea;
            }
            private set
            {
                showFilledArea = value;
            }
        }

        internal bool TrendLineShowed
        {
            get
            {
                return trendLineShowed;
            }
            private set
            {
                trendLineShowed = value;
            }
        }

        protected BaseFibonacciDataCacheTool()
        {
        }

        /// <summary>
        /// The fill colour is the tool's Color with alpha 50, so the fill is a faint version of the
        /// line colour. The fill starts off and the trend line starts on.
        /// </summary>
        protected override void InitBlock()
        {
            base.InitBlock();
            CommonFilledAreaStyle = Color.FromArgb(fillAreaTransparency, Color);
            ShowFilledArea = false;
            TrendLineShowed = true;
        }

        /// <summary>
        /// Replaces the whole levels array with one entry per value. Each level gets the theme
        /// warning colour, a solid width-2 line and its own copy of the tool font, built from the
        /// font's name, size and unit.
        /// </summary>
        protected void InitFibLines(double[] lines)
        {
            levelsOptions = new FibonacciLevelOptions[lines.Length];
            for (int i = 0; i < lines.Length; i++)
            {
                FibonacciLevelOptions fibonacciLevelOptions = CreateLevel(lines[i]);
                fibonacciLevelOptions.Line = new ColorStyleWidth(Application.Instance.Themes.SelectedTheme.WarningColor, LineStyle.Solid, 2);
                fibonacciLevelOptions.CaptionFont = new System.Drawing.Font(Font.Name, Font.Size, Font.Unit);
                fibonacciLevelOptions.CaptionFontColor = Application.Instance.Themes.SelectedTheme.WarningColor;
                levelsOptions[i] = fibonacciLevelOptions;
            }
        }

        /// <summary>
        /// Hook for subclasses to build the level for a value; the base enables every level it
        /// creates.
        /// </summary>
        protected virtual FibonacciLevelOptions CreateLevel(double value)
        {
            FibonacciLevelOptions result = new FibonacciLevelOptions(value);
            result.IsEnabled = true;
            return result;
        }

        /// <summary>
        /// The level's own colours are used only when the options array, the entry at index and
        /// that entry's UseCustom flag all allow it. A null array or null entry falls back to the
        /// tool-wide pen, font, font colour and ray pen, with PenHighlight used when highlighted.
        /// In both cases a fill brush is returned only while ShowFilledArea is on.
        /// </summary>
        public FibLineStyle GetFibLineStyle(bool highlight, FibonacciLevelOptions[] options, int index)
        {
            if (options != null && options[index] != null && options[index].UseCustom)
            {
                // Highlighting lightens only the line pen; the ray pen below keeps the level's
                // plain colour.
                System.Drawing.Pen linePen = new System.Drawing.Pen(highlight ? DataCacheTool.GetLighterColor(options[index].Line.Color) : options[index].Line.Color, options[index].Line.Width);
                System.Drawing.Pen rayPen = Utils.ProcessPen(options[index].Line.Color, options[index].Line.Width, StyleRay);
                Utils.ProcessPen(linePen, options[index].Line.Style);
                // A custom level fills with its line colour at the fill transparency, and only
                // when ShowFilledArea is on.
                Brush customFillBrush = (ShowFilledArea ? new SolidBrush(Color.FromArgb(fillAreaTransparency, options[index].Line.Color)) : null);
                return new FibLineStyle(linePen, options[index].CaptionFont, options[index].CaptionFontColor, rayPen, customFillBrush);
            }
            Brush fillAreaBrush = (ShowFilledArea ? FilledAreaBrush : null);
            return new FibLineStyle(highlight ? PenHighlight : Pen, Font, FontColor, PenRay, fillAreaBrush);
        }

        /// <summary>
        /// Returns 0 unless a subclass overrides it.
        /// </summary>
        public virtual double CalculatePriceByLevel(double level, bool roundPrice = false)
        {
            return 0.0;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                // The levels are cloned so that edits in the settings editor leave the live levels
                // alone until the setter assigns them back.
                List<FibonacciLevelOptions> levels = levelsOptions.Select(option => option.Clone()).ToList();
                SettingItemFibonacciLevelOptions levelsItem = CreateFibonacciLevelsSettingItem(LEVELS_SETTING_NAME, levels);
                levelsItem.Text = loc._("LBL_LEVELS", null, LOC_GROUP);
                levelsItem.DefaultFont = Font;
                levelsItem.VisualGroup = new SettingItemVisualGroup(loc._("LBL_LEVELS_GROUP", null, LOC_GROUP), 10, null);
                settings.Add(levelsItem);
                settings.Add(new SettingItemBoolean(TREND_LINE_SETTING_NAME, TrendLineShowed, 2)
                {
                    Text = loc._("LBL_TREND_LINE", null, LOC_GROUP)
                });
                SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(FILL_AREA_GROUP_NAME, 30);
                settings.Add(new SettingItemBooleanSwitcher(FILL_AREA_SETTING_NAME, ShowFilledArea, 0)
                {
                    Text = loc._("LBL_FILL_AREA", null, LOC_GROUP),
                    SeparatorGroup = separatorGroup
                });
                // The Relation ties this item's enabled state to the fill switch holding true.
                settings.Add(new SettingItemColor(FILL_AREA_COLOR_SETTING_NAME, CommonFilledAreaStyle, fillAreaTransparency)
                {
                    Text = loc._("LBL_FILL_AREA_COLOR", null, LOC_GROUP),
                    ColorText = loc._("LBL_COLOR", null, LOC_GROUP),
                    SeparatorGroup = separatorGroup,
                    Relation = new SettingItemRelationEnability(FILL_AREA_SETTING_NAME, new object[] { true })
                });
                return settings;
            }
            set
            {
                // The base reads its own items first. Any name below that is missing leaves the
                // current value unchanged.
                base.Settings = value;
                SettingsHolder settingsHolder = new SettingsHolder(value);
                SettingItem value2;
                if (settingsHolder.TryGetValue(TREND_LINE_SETTING_NAME, out value2))
                {
                    TrendLineShowed = (bool)value2.Value;
                }
                if (settingsHolder.TryGetValue(LEVELS_SETTING_NAME, out value2))
                {
                    // The cast expects the List produced by the getter, and the array built from
                    // it becomes the live levels.
                    levelsOptions = ((List<FibonacciLevelOptions>)value2.Value).ToArray();
                }
                if (settingsHolder.TryGetValue(FILL_AREA_COLOR_SETTING_NAME, out value2))
                {
                    // Goes through the CommonFilledAreaStyle setter, so the fill brush is rebuilt
                    // when the colour changes.
                    CommonFilledAreaStyle = value2.GetValue<Color>();
                }
                if (settingsHolder.TryGetValue(FILL_AREA_SETTING_NAME, out value2))
                {
                    ShowFilledArea = value2.GetValue<bool>();
                }
            }
        }

        /// <summary>
        /// Overridable so a subclass can supply a different levels editor item for the same name
        /// and list.
        /// </summary>
        protected virtual SettingItemFibonacciLevelOptions CreateFibonacciLevelsSettingItem(string name, List<FibonacciLevelOptions> items)
        {
            return new SettingItemFibonacciLevelOptions(name, items, 0);
        }
    }
}
