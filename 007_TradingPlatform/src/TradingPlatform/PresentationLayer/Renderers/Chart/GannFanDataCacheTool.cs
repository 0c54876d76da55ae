/*
 * Holds the setup of a Gann fan drawn between two anchor points. The setup has a translucent
 * shared fill colour, a fill visibility flag, a label data format and nine fan levels. Each level
 * has an angle ratio, a line pen, a lighter highlight pen, a fill brush and font settings.
 * InitBlock builds the default levels from the tool colour. The Settings getter turns the current
 * state into setting items, with the format, font colour pair and per-level controls in one group.
 * The Settings setter reads the same keys back, so every key built in the getter must match the
 * one read in the setter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using Color = System.Drawing.Color;
using Font = System.Drawing.Font;
using Brush = System.Drawing.Brush;
using Pen = System.Drawing.Pen;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class GannFanDataCacheTool : BaseGannDataCacheTool
    {
        /// <summary>
        /// Alpha for the default shared fill colour: 50 out of 255 makes the fill about 20% opaque.
        /// </summary>
        private const int START_ALPHA = 50;

        public override DrawingType Type { get { return DrawingType.GannFan; } }

        private Color commonFilledAreaStyle;
        /// <summary>
        /// Holds common filled area style value.
        /// </summary>
        public Color CommonFilledAreaStyle
        {
            get { return commonFilledAreaStyle; }
            set
            {
                // Assigning the same colour again returns early and makes no brush. A changed
                // colour replaces FilledAreaBrush with a solid brush of that colour, with its
                // alpha kept.
                if (commonFilledAreaStyle == value) return;
                commonFilledAreaStyle = value;
                FilledAreaBrush = new System.Drawing.SolidBrush(value);
            }
        }

        /// <summary>
        /// Replaced as a whole by the CommonFilledAreaStyle setter, never changed in place.
        /// </summary>
        private Brush filledAreaBrush;
        /// <summary>
        /// Holds filled area brush.
        /// </summary>
        internal Brush FilledAreaBrush
        {
            get { return filledAreaBrush; }
            private set { filledAreaBrush = value; }
        }

        /// <summary>
        /// The private setter means it is only written here, by InitBlock (false) and by the
        /// Settings setter.
        /// </summary>
        private bool showFilledArea;
        /// <summary>
        /// Holds filled area visibility value.
        /// </summary>
        internal bool ShowFilledArea
        {
            get { return showFilledArea; }
            private set { showFilledArea = value; }
        }

        /// <summary>
        /// Filled by InitBlock. The Settings getter and setter walk this array by index and find
        /// each level's items by its Name.
        /// </summary>
        private LevelOption[] levelOptions;
        public LevelOption[] LevelOptions
        {
            get { return levelOptions; }
            private set { levelOptions = value; }
        }

        /// <summary>
        /// One fan ray. Its name and angle ratio are fixed at construction. Setting Color, Width or
        /// Style changes both pens in place, and setting Color also makes a new fill brush.
        /// </summary>
        public class LevelOption
        {
            private double angleRatio;
            /// <summary>
            /// Holds angle ratio value.
            /// </summary>
            public double AngleRatio
            {
                get { return angleRatio; }
                private set { angleRatio = value; }
            }

            private string name;
            /// <summary>
            /// Holds name of a value.
            /// </summary>
            public string Name
            {
                get { return name; }
                private set { name = value; }
            }

            private Color color;
            /// <summary>
            /// Holds color of a line between two nearest coordinates defined by this angle ratio value.
            /// </summary>
            public Color Color
            {
                get { return color; }
                set
                {
                    color = value;

                    // Both pens follow the new colour. The highlight pen gets a lighter shade from
                    // GetLighterColor.
                    UpdatePen();
                    UpdatePenHighlight();

                    // A fresh brush is made on each colour change, so the level's fill matches its
                    // line colour, alpha included.
                    FilledAreaBrush = new System.Drawing.SolidBrush(color);
                }
            }

            private Brush filledAreaBrush;
            /// <summary>
            /// Holds filled area brush.
            /// </summary>
            public Brush FilledAreaBrush
            {
                get { return filledAreaBrush; }
                private set { filledAreaBrush = value; }
            }

            private int width;
            /// <summary>
            /// Holds width of a line between two nearest coordinates defined by this angle ratio value.
            /// </summary>
            public int Width
            {
                get { return width; }
                set
                {
                    // The pen updates already catch their own exceptions. This outer catch also
                    // covers the assignment, so setting Width does not throw.
                    try
                    {
                        width = value;

                        UpdatePen();
                        UpdatePenHighlight();
                    }
                    catch
                    { }
                }
            }

            private LineStyle style;
            /// <summary>
            /// Holds style of a line between two nearest coordinates defined by this angle ratio value.
            /// </summary>
            public LineStyle Style
            {
                get { return style; }
                set
                {
                    style = value;

                    // The style reaches both pens through Utils.ProcessPen inside the update
                    // methods.
                    UpdatePen();
                    UpdatePenHighlight();
                }
            }

            private bool enable;
            /// <summary>
            /// Holds enable state of a level.
            /// </summary>
            public bool Enable
            {
                get { return enable; }
                set { enable = value; }
            }

            private bool useCustom;
            /// <summary>
            /// The Settings getter uses this flag to enable the custom line item for the level.
            /// Together with the Angles format, it also enables the level's font and font colour
            /// items.
            /// </summary>
            public bool UseCustom
            {
                get { return useCustom; }
                set { useCustom = value; }
            }

            private Font font;
            public Font Font
            {
                get { return font; }
                set { font = value; }
            }

            private Color fontColor;
            public Color FontColor
            {
                get { return fontColor; }
                set { fontColor = value; }
            }

            private Pen pen;
            /// <summary>
            /// Holds pen of a line between two nearest coordinates defined by this angle ratio value.
            /// </summary>
            public Pen Pen
            {
                get { return pen; }
                private set { pen = value; }
            }

            private Pen penHighlight;
            /// <summary>
            /// Holds pen of a line between two nearest coordinates defined by this angle ratio value (highlighted).
            /// </summary>
            public Pen PenHighlight
            {
                get { return penHighlight; }
                private set { penHighlight = value; }
            }

            public LevelOption(string name, double angle, Color color)
            {
                Name = name;
                AngleRatio = angle;
                Enable = true;
                UseCustom = false;
                // The pens must exist before Color is assigned below, because the Color setter
                // changes the existing Pen and PenHighlight objects and does not create them.
                Pen = new Pen(Color.Empty);
                PenHighlight = new Pen(Color.Empty);

                // Each level gets its own 8-point font instance.
                Font = new Font(g.qf.낭냁(), 8f);
                // This goes through the Color setter, so both pens and the fill brush take this
                // colour. FontColor starts as the same colour.
                Color = color;
                FontColor = color;
                // Width is assigned last, so the pens already carry the colour when width 2 is
                // applied. Style keeps its default value until it is set.
                Width = 2;
            }

            /// <summary>
            /// Copies colour, width and style onto the existing Pen object, so anyone holding that
            /// Pen sees the change without needing a new instance.
            /// </summary>
            private void UpdatePen()
            {
                try
                {
                    Pen.Color = color;
                    Pen.Width = width;
                    Utils.ProcessPen(Pen, style);
                }
                catch
                { }
            }

            /// <summary>
            /// Same as UpdatePen, but applied to the highlight pen with a lighter version of the
            /// colour. The width and style stay the same.
            /// </summary>
            private void UpdatePenHighlight()
            {
                try
                {
                    PenHighlight.Color = GetLighterColor(color);
                    PenHighlight.Width = width;
                    Utils.ProcessPen(PenHighlight, style);
                }
                catch
                { }
            }
        }

        /// <summary>
        /// The choice of label format. A level's font and font colour items are enabled only while
        /// Angles is selected and that level's custom flag is on.
        /// </summary>
        public enum DataFormat
        {
            None,
            Angles
        }

        /// <summary>
        /// Specifies a data format used in calcutions.
        /// </summary>
        public DataFormat dataFormat = DataFormat.Angles;

        public GannFanDataCacheTool()
        {
            // A fan is defined by exactly two anchor points, which matches MinPointsCount and
            // MaxPointsCount.
            InitPoints(2);
        }

        protected override void InitBlock()
        {
            base.InitBlock();
            // Uses the tool's current Color with alpha 50. For example, opaque red (255,0,0)
            // becomes ARGB (50,255,0,0).
            CommonFilledAreaStyle = System.Drawing.Color.FromArgb(START_ALPHA, Color);
            ShowFilledArea = false;
            // Nine levels with ratios from 8 down to 0.125, in reciprocal pairs around 1: 8 and
            // 0.125, 4 and 0.25, 3 and 1/3, 2 and 0.5. Every level starts with the tool's current
            // colour.
            LevelOptions = new LevelOption[] {
      new LevelOption(g.qf.냮냰(), 8, Color),
                new LevelOption(g.qf.냮넆(), 4, Color),
                new LevelOption(g.qf.냮냨(), 3, Color),
                new LevelOption(g.qf.냮냺(), 2, Color),
                new LevelOption(g.qf.냮낳(), 1, Color),
                new LevelOption(g.qf.냮냈(), 0.5, Color),
                new LevelOption(g.qf.냮낛(), 1.0 / 3.0, Color),
                new LevelOption(g.qf.냮냫(), 0.25, Color),
                new LevelOption(g.qf.냮넀(), 0.125, Color)
            };
        }

        public override int MaxPointsCount { get { return 2; } }

        public override int MinPointsCount { get { return 2; } }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Starts from the base tool's items and adds to them. The mirrored flag is added
                // with sort index 1.
                IList<SettingItem> settings = base.Settings;
                settings.Add(new SettingItemBoolean(g.qf.냮냹(), mirrored, 1) { Text = loc._(g.qf.냮넉(), defValue: g.qf.냮낥()) });
                settings.GetItemByName(g.qf.낭넆()).VisibilityMode = VisibilityMode.DisplayOnly;

                SettingItemSeparatorGroup sV1 = new SettingItemSeparatorGroup(g.qf.낙낶(), sortIndex: 0);
                settings.Add(new SettingItemBooleanSwitcher(g.qf.낙낾(), showFilledArea, 0) { Text = loc._(g.qf.낙낓(), defValue: g.qf.냮낥()), SeparatorGroup = sV1 });
                // The fill switcher and fill colour share separator group sV1. The colour item is
                // enabled only while the switcher under the same key holds true.
                settings.Add(new SettingItemColor(g.qf.낙낻(), commonFilledAreaStyle, 0)
                {
                    Text = loc._(g.qf.낙냐(), defValue: g.qf.냮낥()),
                    ColorText = loc._(g.qf.넌낡(), defValue: g.qf.냮낥()),
                    SeparatorGroup = sV1,
                    Relation = new SettingItemRelationEnability(g.qf.낙낾(), new object[] { true })
                });

                // Each choice stores its DataFormat as an int, and the setter casts that int back
                // from SelectItem.Value.
                var items = new List<SelectItem> {
                    new SelectItem(loc._("None", defValue: g.qf.냮낥()), (int)DataFormat.None),
                    new SelectItem(loc._(g.qf.냮낼(), defValue: g.qf.냮낥()), (int)DataFormat.Angles)
                };
                _ = new SettingItemRelationEnability(g.qf.냮냥(), new object[] { items.First(a => (int)a.Value == (int)DataFormat.Angles) });

                // Items collected here go into one SettingItemGroup with sort index 10. The setter
                // reads them back from that group's value, not from the top-level list.
                List<SettingItem> iLocalization = new List<SettingItem>();
                iLocalization.Add(new SettingItemSelectorLocalized(g.qf.냮냥(), items.GetItemByValue((int)dataFormat), items, 0) { Text = loc._(g.qf.낗냣(), defValue: g.qf.냮낥()) });
                // One pair item carries both FontColor and BilletColor. The setter splits Color1
                // and Color2 back into them.
                iLocalization.Add(new SettingItemPairColor(g.qf.낙넏(), new PairColor(FontColor, BilletColor, loc._(g.qf.냔(), defValue: g.qf.냮낥()), loc._(g.qf.냦(), defValue: g.qf.냮낥())), 32) { Text = loc._(g.qf.낣냆(), defValue: g.qf.냮낥()) });

                for (int i = 0; i < LevelOptions.Length; i++)
                {
                    LevelOption level = LevelOptions[i];
                    // Each level gets its own separator group, ordered by its index in
                    // LevelOptions.
                    SettingItemSeparatorGroup sV2 = new SettingItemSeparatorGroup(g.qf.냐(), sortIndex: i);

                    // Keys are built as prefix + level.Name + suffix, so level names must differ
                    // for each level's items to have distinct keys. For a level named X, the
                    // switch key is g.qf.넌낞() + X + g.qf.냮냽().
                    iLocalization.Add(new SettingItemBooleanSwitcher(g.qf.넌낞() + level.Name + g.qf.냮냽(), level.Enable, 0) { Text = loc._(g.qf.냮낝() + level.Name, defValue: g.qf.냮낥()), SeparatorGroup = sV2 });
                    // Shared by the items below: they are visible only while this level's switch
                    // is true.
                    var useCustomRelation = new SettingItemRelationVisibility(g.qf.넌낞() + level.Name + g.qf.냮냽(), new object[] { true });
                    iLocalization.Add(new SettingItemBoolean(g.qf.넌낞() + level.Name + g.qf.냮낹(), level.UseCustom, 0) { Text = loc._(g.qf.냮내(), defValue: g.qf.냮낥()), SeparatorGroup = sV2, Relation = useCustomRelation });
                    var customRelation = new SettingItemRelationEnability(g.qf.넌낞() + level.Name + g.qf.냮낹(), new object[] { true });
                    // Colour, style and width are edited as one item. Two relations are combined:
                    // it is visible only while the level is switched on, and enabled only while
                    // its custom flag is true.
                    iLocalization.Add(new SettingItemLineOptions(g.qf.넌낞() + level.Name + g.qf.냮낯(), new LineOptions() { Color = level.Color, LineStyle = level.Style, Width = level.Width, WithCheckBox = false }, 0)
                    {
                        Text = loc._(g.qf.낭넆(), defValue: g.qf.냮낥()),
                        SeparatorGroup = sV2,
                        Relation = new SettingItemMultipleRelation(new SettingItemRelation[] { useCustomRelation, customRelation }),
                    });
                    // Enabled only when the data format is Angles and the level's custom flag is
                    // true (both conditions are joined with And). It is also visible only while
                    // the level is switched on.
                    iLocalization.Add(new SettingItemFont(g.qf.넌낞() + level.Name + g.qf.냎냵(), level.Font, 0)
                    {
                        Text = loc._(g.qf.낒냵(), defValue: g.qf.냮낥()),
                        SeparatorGroup = sV2,
                        Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                        {
                            new SettingItemRelationEnability(
                                new Dictionary<string, IEnumerable<object>>()
                                {
                                    {
                                        g.qf.냮냥(),
                                        new List<object>()
                                        {
                                            items.GetItemByValue((int)DataFormat.Angles)
                                        }
                                    },
                                    {
                                        g.qf.넌낞() + level.Name + g.qf.냮낹(),
                                        new List<object>()
                                        {
                                            true
                                        }
                                    }
                                })
                            {
                                MultipleRelationCondition = MultipleRelationCondition.And
                            },
                            useCustomRelation
                        }),
                    });
                    // Uses the same relation as the font item, so the font colour follows the same
                    // conditions.
                    iLocalization.Add(new SettingItemColor(g.qf.넌낞() + level.Name + g.qf.냮낪(), level.FontColor, 0)
                    {
                        Text = loc._(g.qf.냭냕(), defValue: g.qf.냮낥()),
                        ColorText = loc._(g.qf.냔(), defValue: g.qf.냮낥()),
                        SeparatorGroup = sV2,
                        Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                        {
                            new SettingItemRelationEnability(
                                new Dictionary<string, IEnumerable<object>>()
                                {
                                    {
                                        g.qf.냮냥(),
                                        new List<object>()
                                        {
                                            items.GetItemByValue((int)DataFormat.Angles)
                                        }
                                    },
                                    {
                                        g.qf.넌낞() + level.Name + g.qf.냮낹(),
                                        new List<object>()
                                        {
                                            true
                                        }
                                    }
                                })
                            {
                                MultipleRelationCondition = MultipleRelationCondition.And
                            },
                            useCustomRelation
                        }),
                    });
                }

                settings.Add(new SettingItemGroup(g.qf.냮낱(), iLocalization, 10));
                return settings;
            }
            set
            {
                // The base settings are applied first. Each key below is then read only if
                // present, so a missing key leaves the current value unchanged.
                base.Settings = value;
                var sH = new SettingsHolder(value);

                // mirrored is cast directly, so the value under this key must be a bool.
                if (sH.TryGetValue(g.qf.냮냹(), out SettingItem v))
                    mirrored = (bool)v.Value;

                // This is the tool-level Font, separate from each level's own Font.
                if (sH.TryGetValue(g.qf.낙냇(), out v))
                    Font = (Font)v.Value;

                if (sH.TryGetValue(g.qf.낙낾(), out v))
                    ShowFilledArea = v.GetValue<bool>();

                // This goes through CommonFilledAreaStyle, so the fill brush is rebuilt only when
                // the colour differs.
                if (sH.TryGetValue(g.qf.낙낻(), out v))
                    CommonFilledAreaStyle = (Color)v.Value;

                if (sH.TryGetValue(g.qf.냮낱(), out SettingItem group))
                {
                    // The per-level and label values live inside the group item. Its Value is
                    // expected to be the list of items the getter built.
                    var sH2 = new SettingsHolder(group.Value as IList<SettingItem>);

                    if (sH2.TryGetValue(g.qf.냮냥(), out v))
                        dataFormat = (DataFormat)((SelectItem)v.Value).Value;

                    if (sH2.TryGetValue(g.qf.낙넏(), out v))
                    {
                        var newValue = (PairColor)v.Value;
                        FontColor = newValue.Color1;
                        BilletColor = newValue.Color2;
                    }

                    // Levels are matched by Name, using the same keys the getter built. A level
                    // with no item in the group keeps its current values.
                    for (int i = 0; i < LevelOptions.Length; i++)
                    {
                        LevelOption level = LevelOptions[i];

                        if (sH2.TryGetValue(g.qf.넌낞() + level.Name + g.qf.냮냽(), out v))
                        {
                            // The pattern match skips values that are not bool instead of
                            // throwing.
                            if (v.Value is bool newValue)
                                level.Enable = newValue;
                        }
                        if (sH2.TryGetValue(g.qf.넌낞() + level.Name + g.qf.냮낹(), out v))
                        {
                            if (v.Value is bool newValue)
                                level.UseCustom = newValue;
                        }
                        if (sH2.TryGetValue(g.qf.넌낞() + level.Name + g.qf.냮낯(), out v))
                        {
                            var newValue = (LineOptions)v.Value;
                            // Color, Style and Width are assigned one after another, so the pens
                            // are rebuilt three times. The last rebuild has all three values.
                            level.Color = newValue.Color;
                            level.Style = newValue.LineStyle;
                            level.Width = newValue.Width;
                        }
                        if (sH2.TryGetValue(g.qf.넌낞() + level.Name + g.qf.냎냵(), out v))
                        {
                            level.Font = (Font)v.Value;
                        }
                        if (sH2.TryGetValue(g.qf.넌낞() + level.Name + g.qf.냮낪(), out v))
                        {
                            level.FontColor = (Color)v.Value;
                        }
                    }
                }
            }
        }
    }
}
