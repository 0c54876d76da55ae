/*
 * Chart drawing tool for Fibonacci levels that keeps two independent level sets, one horizontal
 * and one vertical, each seeded from the same ratios from 0 to 1. Both lists are exposed read-only
 * for rendering and pass through the Settings property: the getter hands them to level-editing
 * items, and the setter replaces them with copies of the edited lists. GetLinePen then chooses,
 * per level, either a pen built from that level's custom line or the tool's shared normal or
 * highlight pen.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class FibonacciLinesDataCacheTool : FillableDataCacheTool
    {
        public override DrawingType Type { get { return DrawingType.FibonacciLines; } }

        public IReadOnlyList<FibonacciLevelOptions> HorizontalLevels => horizontalLevels;

        public IReadOnlyList<FibonacciLevelOptions> VerticalLevels => verticalLevels;

        private List<FibonacciLevelOptions> horizontalLevels;

        private List<FibonacciLevelOptions> verticalLevels;

        public readonly double[] fibonacciLevels = new double[] { 0.0, 0.236, 0.382, 0.5, 0.618, 0.786, 1.0 };

        public FibonacciLinesDataCacheTool() : base()
        {
            InitPoints(4);

            var temp = new[] { 0.0, 0.236, 0.382, 0.5, 0.618, 0.786, 1.0 };

            // CreateDefaultLevels is enumerated separately for each list, so the horizontal and
            // vertical sets hold distinct option objects and editing one set leaves the other
            // unchanged.
            horizontalLevels = CreateDefaultLevels(temp).ToList();
            verticalLevels = CreateDefaultLevels(temp).ToList();
        }

        public override int MaxPointsCount { get { return 2; } }
        public override int MinPointsCount { get { return 2; } }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> result = base.Settings;

                result.Add(new SettingItemFont(DrawingResources.LabelFont, Font, 22) { Text = ResourceLoader.Get("Text") });
                result.Add(new SettingItemPairColor(DrawingResources.Colors, new PairColor(FontColor, BilletColor, ResourceLoader.Get("Color"), ResourceLoader.Get("BackgroundColor")), 32) { Text = ResourceLoader.Get("Colors") });

                // Level editors work to three decimals in steps of 0.001, which fits ratios such
                // as 0.236. The horizontal and vertical sets are shown in separate visual groups.
                result.Add(new SettingItemFibonacciLevelOptions(DrawingResources.HFibLevels, horizontalLevels, 0)
                {
                    VisualGroup = new SettingItemVisualGroup(ResourceLoader.Get("LevelsAndLines"), 10, null),
                    DecimalPlaces = 3,
                    Increment = 0.001m,
                });

                result.Add(new SettingItemFibonacciLevelOptions(DrawingResources.VFibLevels, verticalLevels, 0)
                {
                    VisualGroup = new SettingItemVisualGroup(ResourceLoader.Get("VerticalLinesAndLevels"), 20, null),
                    DecimalPlaces = 3,
                    Increment = 0.001m,
                });

                return result;
            }
            set
            {
                // Each key is optional. A missing entry leaves the current font, colours or levels
                // as they were, and a present one is cast to the type the getter stored under that
                // key.
                base.Settings = value;
                var items = new SettingsHolder(value);

                if (items.TryGetValue(DrawingResources.LabelFont, out var item))
                {
                    Font = (Font)item.Value;
                }

                if (items.TryGetValue(DrawingResources.Colors, out item))
                {
                    var color = (PairColor)item.Value;

                    FontColor = color.Color1;
                    BilletColor = color.Color2;
                }

                if (items.TryGetValue(DrawingResources.HFibLevels, out item))
                {
                    // ToList copies the edited list, so the tool does not keep a reference to the
                    // setting item's list.
                    horizontalLevels = item.GetValue<List<FibonacciLevelOptions>>().ToList();
                }

                if (items.TryGetValue(DrawingResources.VFibLevels, out item))
                {
                    verticalLevels = item.GetValue<List<FibonacciLevelOptions>>().ToList();
                }
            }
        }

        /// <summary>
        /// Lazily builds one enabled, non-custom level per ratio, with the theme's warning colour
        /// as a solid line of width 1. The tool's Font and FontColor are read at the moment of
        /// enumeration, and each level gets its own Font clone, so changing one level's caption
        /// font does not alter the tool's Font.
        /// </summary>
        private IEnumerable<FibonacciLevelOptions> CreateDefaultLevels(double[] values)
        {
            foreach (var level in values)
            {
                yield return new FibonacciLevelOptions(level)
                {
                    IsEnabled = true,
                    UseCustom = false,
                    Line = new ColorStyleWidth(Plugins.Application.Instance.Themes.SelectedTheme.WarningColor, LineStyle.Solid, 1),
                    CaptionFont = Font.Clone() as Font,
                    CaptionFontColor = FontColor
                };
            }
        }

        /// <summary>
        /// A custom level gets a new Pen built from its own colour, width and style, lightened when
        /// highlighted. Other levels get the tool's shared Pen or PenHighlight, so only the custom
        /// branch yields a pen created by this call.
        /// </summary>
        internal Pen GetLinePen(FibonacciLevelOptions fibLevel, bool highlight)
        {
            if (fibLevel.UseCustom)
            {
                var pen = new Pen(highlight ? GetLighterColor(fibLevel.Line.Color) : fibLevel.Line.Color, (float)fibLevel.Line.Width);
                Utils.ProcessPen(pen, fibLevel.Line.Style);
                return pen;
            }
            else if (!highlight)
            {
                return Pen;
            }
            else
            {
                return PenHighlight;
            }
        }
    }
}
