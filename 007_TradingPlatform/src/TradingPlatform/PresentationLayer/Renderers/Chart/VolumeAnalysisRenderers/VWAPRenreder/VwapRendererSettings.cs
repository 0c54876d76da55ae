/*
 * Holds the configuration of a VWAP chart renderer: the period, data source, price type,
 * calculation mode, session, forward extensions, deviation levels, permissible deviation, label,
 * alerts, and the GDI pens and brushes derived from line styles. The constructor builds five
 * deviation levels and then calls SetDefaultValues, which calls SetStyles, so pens, brushes and
 * the font exist as soon as the object is created. The Settings getter builds setting items in
 * five groups. Its setter reads items back by name, applies only the values that changed, and at
 * the end raises either OnRequiredSettingsChanged for a full recalculation or
 * OnForwardExtensionSettingsChanged. ContextSettings exposes only the drawing mode and the three
 * VWAP line styles. Dispose releases the current GDI objects and each deviation.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer.Utils.Sounds;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder.Models;

    public partial class VwapRendererSettings : ICustomizable, IDisposable
    {
        #region Properties

        #region Base

        #region BasePeriod

        /// <summary>
        /// Rebuilt every time BasePeriod or PeriodValue is assigned, from both parts. Each setter
        /// reads the other part's backing field, so setting BasePeriod to Hour while periodValue is
        /// 4 yields Period(Hour, 4).
        /// </summary>
        internal Period Period { get; private set; }

        /// <summary>
        /// Replaces Period on every assignment, even when the value is unchanged.
        /// </summary>
        internal BasePeriod BasePeriod
        {
            get => this.basePeriod;
            set
            {
                this.basePeriod = value;
                // Reads PeriodValue, which is backed by periodValue. That field starts at 1, so
                // the first Period built during construction is Period(Minute, 1).
                this.Period = new Period(value, this.PeriodValue);
            }
        }

        /// <summary>
        /// Accepts any integer. The lower bound of 1 is enforced only by the setting item built in
        /// PeriodValueSI, not here.
        /// </summary>
        internal int PeriodValue
        {
            get => this.periodValue;
            set
            {
                this.periodValue = value;
                this.Period = new Period(this.basePeriod, value);
            }
        }

        #endregion BasePeriod

        /// <summary>
        /// Chosen between Tick and FromChartWindow in the base group. A change sets the
        /// full-recalculation flag in the Settings setter.
        /// </summary>
        internal VwapDataType DataType { get; private set; }

        internal VwapPriceType PriceType { get; private set; }

        internal VwapCalculationType VwapCalculationType { get; private set; }

        /// <summary>
        /// Stored whatever the calculation type is. The setting item is visible only when
        /// VwapCalculationType is Rolling. The default is 20.
        /// </summary>
        internal int VwapRollingPeriod { get; private set; }

        public bool ShowVwapForwardExtension
        {
            get => this.showVwapForwardExtension;
            set => this.showVwapForwardExtension = value;
        }

        /// <summary>
        /// Combined forward extension count. With the VWAP extension shown it is
        /// max(VwapForwardExtensions, STDForwardExtensions), otherwise STDForwardExtensions alone;
        /// for example 2 and 5 give 5. It is recomputed only in UpdateFwProperties and in the
        /// forward-extension branch of the Settings setter.
        /// </summary>
        public int ForwardExtensions { get; private set; }

        public bool ExtendUntilIntersections { get; private set; }

        /// <summary>
        /// Read back by casting the item values 0 and 1 from SuiVwapForwardExtensionGroup directly
        /// to this enum.
        /// </summary>
        public VwapForwardExtensionTypes ForwardExtensionsType { get; private set; }

        public int VwapForwardExtensions { get; private set; }

        /// <summary>
        /// Largest ForwardExtensions among enabled deviations that show forward extensions. Only
        /// UpdateFwProperties assigns it, and only while at least one deviation is enabled;
        /// otherwise its earlier value stays.
        /// </summary>
        public int STDForwardExtensions { get; private set; }

        /// <summary>
        /// Defaults to true in SetDefaultValues. After that, UpdateFwProperties overwrites it with
        /// whether any deviation is enabled.
        /// </summary>
        internal bool ShowStandardDeviation
        {
            get => this.showStandardDeviation;
            set => this.showStandardDeviation = value;
        }

        /// <summary>
        /// The selector offers "Standard deviation" as 0 and "Volume" as 1. Those numbers are cast
        /// straight to this enum when read back.
        /// </summary>
        internal VwapStdCalculationType StandardDeviationCalcualtionType { get; private set; }

        internal bool ShowPermissibleDeviation
        {
            get => this.showPermissibleDeviation;
            set => this.showPermissibleDeviation = value;
        }

        /// <summary>
        /// Default 2. The setting item limits input to at least 0.01, with a step of 0.01 and two
        /// decimal places.
        /// </summary>
        internal double MPDDeviationsValue { get; private set; }

        /// <summary>
        /// Created empty in the constructor and refilled only by UpdateFwProperties. It therefore
        /// reflects the deviation flags as of the last Settings assignment that reported a
        /// deviation change.
        /// </summary>
        internal List<Deviation> EnabledDeviations { get; private set; }

        /// <summary>
        /// Has no initializer and is not set in the constructor, so it stays null until
        /// UpdateFwProperties first runs.
        /// </summary>
        internal List<int> STDForwardExtensionsIds { get; private set; }

        /// <summary>
        /// Default false. UpdateFwProperties sets it to true when at least one enabled deviation
        /// has forward extensions.
        /// </summary>
        internal bool ShowDeviationsForwardExtensions { get; set; }

        internal bool ShowVwapLabel { get; private set; }

        /// <summary>
        /// Controls two things: whether the alert file item is built and read back, and what each
        /// Deviation receives in GetSettings and Validate. Set it before reading Settings so that
        /// the alert items are included.
        /// </summary>
        internal bool AllowAllerts { get; set; }

        public bool EnabledAlert { get; private set; }

        /// <summary>
        /// Taken from the alert SettingItemFile value. The default combines the sounds folder with
        /// the default alert file name from Sound.Defaults.
        /// </summary>
        public string AlertSoundPath { get; private set; }

        #endregion Base

        #region Custom VWAP Label

        /// <summary>
        /// Uses the custom label when it is neither null nor empty, and falls back to "VWAP"
        /// otherwise. For example, "" gives "VWAP" and "Daily" gives "Daily". A label of only
        /// spaces is not empty, so it is used as is.
        /// </summary>
        internal string VwapLabel => !string.IsNullOrEmpty(this.customVwapLabel) ? this.customVwapLabel : this.defaultVwapLabel;

        /// <summary>
        /// Each assignment creates a new SolidBrush for LabelVwapBrush. Writing the public
        /// labelVwapColor field directly bypasses this and leaves the brush unchanged.
        /// </summary>
        internal Color LabelVwapColor
        {
            get => this.labelVwapColor;
            set
            {
                this.labelVwapColor = value;
                this.LabelVwapBrush = new SolidBrush(this.labelVwapColor);
            }
        }

        /// <summary>
        /// Set to a 10 pt generic sans-serif font in SetStyles. The Settings setter can replace it
        /// with the Font carried by the FontVwapLabel item.
        /// </summary>
        internal Font LabelVwapFont { get; private set; }

        internal SolidBrush LabelVwapBrush { get; private set; }

        /// <summary>
        /// PriceLine makes the single VWAP line style item visible. FillSpace makes the positive
        /// and negative style items visible instead.
        /// </summary>
        internal VwapDrawingMode VwapLineDrawingMode { get; private set; }

        /// <summary>
        /// Assigning a style also derives a pen from its color, width and line style through
        /// Utils.ProcessPen, and a solid brush from its color. Always go through this property so
        /// that the GDI objects stay in step with the style.
        /// </summary>
        internal LineOptions VwapLineStyle
        {
            get => this.vwapLineStyle;
            private set
            {
                this.vwapLineStyle = value;
                this.VwapLinePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
                this.VwapLineBrush = new SolidBrush(value.Color);
            }
        }

        /// <summary>
        /// Derives only a pen; there is no brush for the forward extension.
        /// </summary>
        internal LineOptions VwapForwardExtensionStyle
        {
            get => this.vwapForwardExtensionStyle;
            private set
            {
                this.vwapForwardExtensionStyle = value;
                this.VwapForwardExtensionLinePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
            }
        }

        internal Pen VwapForwardExtensionLinePen { get; private set; }

        /// <summary>
        /// Same derivation as VwapLineStyle: a pen and a brush from the assigned style.
        /// </summary>
        internal LineOptions VwapPositiveLineStyle
        {
            get => this.vwapPositiveLineStyle;
            private set
            {
                this.vwapPositiveLineStyle = value;
                this.VwapPositiveLinePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
                this.VwapPositiveLineBrush = new SolidBrush(value.Color);
            }
        }

        /// <summary>
        /// Same derivation as VwapLineStyle. In SetStyles it uses the theme sell color, where the
        /// positive style uses the buy color.
        /// </summary>
        internal LineOptions VwapNegativeLineStyle
        {
            get => this.vwapNegativeLineStyle;
            private set
            {
                this.vwapNegativeLineStyle = value;
                this.VwapNegativeLinePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
                this.VwapNegativeLineBrush = new SolidBrush(value.Color);
            }
        }

        /// <summary>
        /// Derives only a pen, which is stored in MPDDeviationLinePen.
        /// </summary>
        internal LineOptions MPDDeviationLineStyle
        {
            get => this.mpdDeviationLineStyle;
            private set
            {
                this.mpdDeviationLineStyle = value;
                this.MPDDeviationLinePen = Utils.ProcessPen(value.Color, value.Width, value.LineStyle);
            }
        }

        #endregion Custom VWAP Label

        /// <summary>
        /// Null stands for the "None" session choice. It is replaced only when the looked-up
        /// container differs by reference from the current one.
        /// </summary>
        public CustomSessionsContainer CustomSessionTemplate { get; private set; }

        public bool ShowPriceMarker { get; private set; }

        public bool ShowDeviationsPriceMarkers { get; private set; }

        /// <summary>
        /// Not assigned in SetDefaultValues, so it keeps its default of false until the Settings
        /// setter reads MoveToBackground.
        /// </summary>
        public bool MoveToBackground { get; private set; }

        #region SettingItems

        /// <summary>
        /// Raised once at the end of a Settings assignment when any calculation input actually
        /// changed and its item reported the WithRecalculate reason.
        /// </summary>
        public event Action OnRequiredSettingsChanged;

        /// <summary>
        /// Raised only when no calculation input changed but a forward-extension value did, after
        /// ForwardExtensions has been recomputed.
        /// </summary>
        public event Action OnForwardExtensionSettingsChanged;

        /// <summary>
        /// Builds a new selector on every access. The current choice is passed as an item that
        /// carries only the numeric BasePeriod value with empty text.
        /// </summary>
        public SettingItemSelectorLocalized BasePeriodSI
        {
            get
            {
                var secondItem = new SelectItem("Second", (int)BasePeriod.Second);
                var minuteItem = new SelectItem("Minute", (int)BasePeriod.Minute);
                var hourItem = new SelectItem("Hour", (int)BasePeriod.Hour);
                var dayItem = new SelectItem("Day", (int)BasePeriod.Day);
                var weekItem = new SelectItem("Week", (int)BasePeriod.Week);
                var monthItem = new SelectItem("Month", (int)BasePeriod.Month);
                var selectItems = new List<SelectItem>
                {
                    secondItem,
                    minuteItem,
                    hourItem,
                    dayItem,
                    weekItem,
                    monthItem
                };
                // The item name "BasePeriod" must match the key read in the Settings setter and
                // SettingNames.BASE_PERIOD_SI.
                return new SettingItemSelectorLocalized("BasePeriod", new SelectItem(string.Empty, (int)this.BasePeriod), selectItems)
                {
                    Text = loc._("Period"),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate
                };
            }
        }

        /// <summary>
        /// Builds a new integer item on every access, with a minimum of 1, a step of 1 and
        /// recalculation behavior, so that edits set the full-recalculation flag.
        /// </summary>
        public SettingItemInteger PeriodValueSI
        {
            get
            {
                var result = new SettingItemInteger("PeriodValue", this.PeriodValue, 0)
                {
                    Text = loc._("Period value")
                };
                ((SettingItemNumber<int>)(SettingItem)result).Minimum = 1;
                ((SettingItemNumber<int>)(SettingItem)result).Increment = 1;
                ((SettingItem)result).ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate;
                return result;
            }
        }

        #endregion SettingItems
        #endregion Properties

        #region Fields
        /// <summary>
        /// The initializer of 1 matters because SetDefaultValues assigns BasePeriod before
        /// PeriodValue, and the BasePeriod setter reads this field.
        /// </summary>
        private int periodValue = 1;

        private BasePeriod basePeriod;

        private bool showVwapForwardExtension;

        private bool showStandardDeviation;

        private bool showPermissibleDeviation;

        /// <summary>
        /// Readonly, so it can be assigned only in the constructor. It is the fallback text for
        /// VwapLabel.
        /// </summary>
        private readonly string defaultVwapLabel;

        /// <summary>
        /// Null until the Settings setter writes it directly, bypassing any property.
        /// </summary>
        private string customVwapLabel;

        /// <summary>
        /// Public to the assembly. Writing it directly does not rebuild LabelVwapBrush; only the
        /// LabelVwapColor setter does.
        /// </summary>
        internal Color labelVwapColor;

        private LineOptions vwapLineStyle;

        private LineOptions vwapForwardExtensionStyle;

        private LineOptions vwapPositiveLineStyle;

        private LineOptions vwapNegativeLineStyle;

        private LineOptions mpdDeviationLineStyle;

        /// <summary>
        /// The five deviation levels are created in the constructor with ids 1 to 5 and second
        /// arguments 0.5 to 2.5, in steps of 0.5.
        /// </summary>
        private Deviation DeviationLevel05;

        private Deviation DeviationLevel1;

        private Deviation DeviationLevel15;

        private Deviation DeviationLevel2;

        private Deviation DeviationLevel25;

        /// <summary>
        /// Keyed by each deviation's Id. Every pass over the deviations goes through this
        /// dictionary: defaults, styles, Dispose, Validate, GetSettings and UpdateFwProperties. Two
        /// levels with the same Id would make the collection initializer throw.
        /// </summary>
        internal readonly Dictionary<int, Deviation> Deviations;

        /// <summary>
        /// Assigned only through the VwapLineStyle setter, and released in Dispose, like the other
        /// pens and brushes below.
        /// </summary>
        internal Pen VwapLinePen;

        internal SolidBrush VwapLineBrush;

        internal Pen VwapPositiveLinePen;

        internal SolidBrush VwapPositiveLineBrush;

        internal Pen VwapNegativeLinePen;

        internal SolidBrush VwapNegativeLineBrush;

        internal Pen MPDDeviationLinePen;

        #endregion Fields

        #region Constructor
        /// <summary>
        /// Deviations must exist before SetDefaultValues runs, because that method and SetStyles
        /// iterate over them.
        /// </summary>
        public VwapRendererSettings()
        {
            this.DeviationLevel05 = new Deviation(1, 0.5);
            this.DeviationLevel1 = new Deviation(2, 1);
            this.DeviationLevel15 = new Deviation(3, 1.5);
            this.DeviationLevel2 = new Deviation(4, 2);
            this.DeviationLevel25 = new Deviation(5, 2.5);
            this.Deviations = new System.Collections.Generic.Dictionary<int, Deviation>
            {
                { this.DeviationLevel05.Id, this.DeviationLevel05 },
                { this.DeviationLevel1.Id, this.DeviationLevel1 },
                { this.DeviationLevel15.Id, this.DeviationLevel15 },
                { this.DeviationLevel2.Id, this.DeviationLevel2 },
                { this.DeviationLevel25.Id, this.DeviationLevel25 },
            };

            // Starts empty so that readers never see null before UpdateFwProperties runs.
            this.EnabledDeviations = new List<Deviation>();
            this.defaultVwapLabel = "VWAP";
            #region Set Default Values

            // Also creates every pen, brush and the label font through SetStyles.
            this.SetDefaultValues();

            #endregion Set Default Values
        }

        /// <summary>
        /// Restores the scalar defaults and rebuilds styles and deviation defaults. It raises no
        /// events. It leaves CustomSessionTemplate, MoveToBackground, customVwapLabel,
        /// EnabledDeviations and the STD forward-extension values as they are.
        /// </summary>
        internal void SetDefaultValues()
        {
            // BasePeriod is set before PeriodValue, and both setters rebuild Period, so the final
            // Period is (Minute, 1).
            this.BasePeriod = BasePeriod.Minute;
            this.PeriodValue = 1;
            this.DataType = VwapDataType.FromChartWindow;
            this.PriceType = VwapPriceType.HLCC;
            this.VwapCalculationType = VwapCalculationType.Regular;
            this.VwapRollingPeriod = 20;
            this.ShowPriceMarker = true;
            this.ShowVwapLabel = false;
            this.ShowVwapForwardExtension = false;
            this.ShowDeviationsForwardExtensions = false;
            this.ExtendUntilIntersections = false;
            this.ForwardExtensionsType = VwapForwardExtensionTypes.VWAPOnly;
            // Assigned directly rather than derived. It agrees with the formula only while
            // VwapForwardExtensions is 1 and the VWAP extension is counted.
            this.ForwardExtensions = 1;
            this.VwapLineDrawingMode = VwapDrawingMode.PriceLine;
            this.ShowStandardDeviation = true;
            this.StandardDeviationCalcualtionType = VwapStdCalculationType.Volume;
            this.ShowPermissibleDeviation = false;
            this.MPDDeviationsValue = 2;
            this.VwapForwardExtensions = 1;
            // Resets all line styles and the label styles to theme defaults before each deviation
            // is reset.
            this.SetStyles();
            foreach (var item in this.Deviations.Values)
            {
                item.SetDefaultValues();
            }

            this.AllowAllerts = false;
            this.EnabledAlert = false;
            // Indexes Sound.Defaults by Sound.DefaultAlert and joins the result to the sounds
            // folder to form a full path.
            this.AlertSoundPath = Path.Combine(FilesHelper.SoundsFolder,
                            Sound.Defaults[Sound.DefaultAlert]);
        }

        /// <summary>
        /// Reads colors from the theme selected at the time of the call, so calling it again after
        /// a theme change picks up the new colors. Each assignment below goes through a property
        /// setter and builds new pens and brushes.
        /// </summary>
        internal void SetStyles()
        {
            foreach (var item in this.Deviations.Values)
            {
                item.SetStyles();
            }

            // The VWAP line, the forward extension and the label use the theme warning color. The
            // positive line and the permissible deviation use the buy color, and the negative line
            // uses the sell color.
            this.VwapLineStyle = new LineOptions
            {
                WithCheckBox = false,
                LineStyle = LineStyle.Solid,
                Width = 3,
                Color = Application.Instance.Themes.SelectedTheme.WarningColor,
            };
            // The only default style that is dashed and 1 pixel wide; it is also explicitly
            // enabled.
            this.MPDDeviationLineStyle = new LineOptions
            {
                WithCheckBox = false,
                Enabled = true,
                LineStyle = LineStyle.Dash,
                Width = 1,
                Color = Application.Instance.Themes.SelectedTheme.BuyColor,
            };
            this.VwapForwardExtensionStyle = new LineOptions
            {
                WithCheckBox = false,
                LineStyle = LineStyle.Solid,
                Width = 3,
                Color = Application.Instance.Themes.SelectedTheme.WarningColor,
            };
            this.VwapPositiveLineStyle = new LineOptions
            {
                WithCheckBox = false,
                LineStyle = LineStyle.Solid,
                Width = 3,
                Color = Application.Instance.Themes.SelectedTheme.BuyColor,
            };
            this.VwapNegativeLineStyle = new LineOptions
            {
                WithCheckBox = false,
                LineStyle = LineStyle.Solid,
                Width = 3,
                Color = Application.Instance.Themes.SelectedTheme.SellColor,
            };
            this.LabelVwapFont = new Font(FontFamily.GenericSansSerif, 10.0f, FontStyle.Regular, GraphicsUnit.Point);
            // Assigned through the property so that LabelVwapBrush is created.
            this.LabelVwapColor = Application.Instance.Themes.SelectedTheme.WarningColor;
        }

        #endregion Constructor

        #region Methods
        #region Public

        #region IDisposable implementation

        /// <summary>
        /// The null-conditional calls tolerate GDI objects that were never created. Subscribers to
        /// the two events are not detached here.
        /// </summary>
        public void Dispose()
        {
            this.VwapLinePen?.Dispose();
            this.VwapPositiveLinePen?.Dispose();
            this.VwapNegativeLinePen?.Dispose();
            this.MPDDeviationLinePen?.Dispose();
            this.VwapLineBrush?.Dispose();
            this.VwapPositiveLineBrush?.Dispose();
            this.VwapNegativeLineBrush?.Dispose();
            this.LabelVwapBrush?.Dispose();
            this.LabelVwapFont?.Dispose();
            this.VwapForwardExtensionLinePen?.Dispose();

            foreach (var item in this.Deviations.Values)
            {
                item.Dispose();
            }
        }
        #endregion IDisposable implementation

        #region ICustomizable implementation

        /// <summary>
        /// Short form for a context menu: the drawing mode and the three VWAP line styles, with
        /// sort indexes 10 to 40. Their visibility relations follow the same rules as in
        /// SuiVwapGroup.
        /// </summary>
        public IList<SettingItem> ContextSettings
        {
            get
            {
                var settings = new List<SettingItem>();
                var selectItems = new List<SelectItem>
                {
                    new SelectItem(VwapDrawingMode.PriceLine.GetDescription(), (int)VwapDrawingMode.PriceLine),
                    new SelectItem(VwapDrawingMode.FillSpace.GetDescription(), (int)VwapDrawingMode.FillSpace),
                };
                settings.Add(new SettingItemSelectorLocalized("VWAPLineMode", new SelectItem(string.Empty, (int)this.VwapLineDrawingMode), selectItems)
                {
                    SortIndex = 10,
                    Text = loc._("Drawing mode"),
                });

                // The VWAP line item is visible only for PriceLine. The relation reassigned below
                // makes the positive and negative items visible only for FillSpace.
                var itemRelation = new SettingItemRelationVisibility("VWAPLineMode", new object[]
                {
                    (int)VwapDrawingMode.PriceLine,
                });
                settings.Add(new SettingItemLineOptions("VWAPLineStyle", this.VwapLineStyle, 0)
                {
                    SortIndex = 20,
                    Text = loc._("VWAP line"),
                    Relation = itemRelation
                });

                itemRelation = new SettingItemRelationVisibility("VWAPLineMode", new object[]
                {
                    (int)VwapDrawingMode.FillSpace,
                });
                settings.Add(new SettingItemLineOptions("VWAPPositiveLineStyle", this.VwapPositiveLineStyle, 0)
                {
                    SortIndex = 30,
                    Text = loc._("Positive line"),
                    Relation = itemRelation
                });
                settings.Add(new SettingItemLineOptions("VWAPNegativeLineStyle", this.VwapNegativeLineStyle, 0)
                {
                    SortIndex = 40,
                    Text = loc._("Negative line"),
                    Relation = itemRelation
                });
                return settings;
            }

            set
            {
                // The holder is converted to a name-keyed dictionary. Each of the four keys is
                // optional, and absent keys leave the current value unchanged.
                var dictionary = (Dictionary<string, SettingItem>)new SettingsHolder(value);
                SettingItem value3;
                if (dictionary.TryGetValue("VWAPLineMode", out value3))
                {
                    // Applied without any change tracking or event, unlike the Settings setter.
                    this.VwapLineDrawingMode = (VwapDrawingMode)((SelectItem)value3.Value).Value;
                }

                if (dictionary.TryGetValue("VWAPLineStyle", out value3))
                {
                    this.VwapLineStyle = (LineOptions)value3.Value;
                }

                if (dictionary.TryGetValue("VWAPPositiveLineStyle", out value3))
                {
                    this.VwapPositiveLineStyle = (LineOptions)value3.Value;
                }

                if (dictionary.TryGetValue("VWAPNegativeLineStyle", out value3))
                {
                    this.VwapNegativeLineStyle = (LineOptions)value3.Value;
                }
            }
        }

        /// <summary>
        /// Concatenates the groups in display order: base, VWAP line, forward extensions, standard
        /// deviations, then permissible deviation.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var settingItemGroups = new List<SettingItem>();
                settingItemGroups.AddRange(this.SuiBaseGroup());
                settingItemGroups.AddRange(this.SuiVwapGroup());
                settingItemGroups.AddRange(this.SuiVwapForwardExtensionGroup());
                settingItemGroups.AddRange(this.SuiVwapDeviationsGroup());
                settingItemGroups.AddRange(this.SuiExtraSettingsGroup());
                return settingItemGroups;
            }

            // Tracks three flags: basePeriodCSW for a full recalculation, fwUpdateRequired for
            // forward-extension-only updates, and fwDeviationsUpdateRequired for deviation
            // changes. A flag is raised only when the value actually differs and the item's reason
            // is WithRecalculate. For example, PeriodValue going from 1 to 5 rebuilds Period and
            // raises OnRequiredSettingsChanged.
            set
            {
                var basePeriodCSW = false;
                var fwUpdateRequired = false;

                var r = new SettingsHolder(value);
                if (r.TryGetValue($"BasePeriod", out var setting))
                {
                    var basePeriod = (BasePeriod)((SelectItem)setting.Value).Value;
                    if (basePeriod != this.BasePeriod)
                    {
                        this.BasePeriod = basePeriod;
                        // The or-assignment keeps the flag true once any earlier setting has
                        // raised it.
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"PeriodValue", out setting))
                {
                    var val = (int)setting.Value;
                    if (this.PeriodValue != val)
                    {
                        this.PeriodValue = val;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"Data type", out setting))
                {
                    var dataType = (VwapDataType)((SelectItem)setting.Value).Value;
                    if (this.DataType != dataType)
                    {
                        this.DataType = dataType;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"Bar price type", out setting))
                {
                    var priceType = (VwapPriceType)((SelectItem)setting.Value).Value;
                    if (priceType != this.PriceType)
                    {
                        this.PriceType = priceType;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"VwapCalculationType", out setting))
                {
                    var priceType = (VwapCalculationType)((SelectItem)setting.Value).Value;
                    if (priceType != this.VwapCalculationType)
                    {
                        this.VwapCalculationType = priceType;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"VwapRollingCalculationPeriod", out setting))
                {
                    var vwapRollingPeriod = (int)setting.Value;
                    if (vwapRollingPeriod != this.VwapRollingPeriod)
                    {
                        this.VwapRollingPeriod = vwapRollingPeriod;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                // Skipped when the item is missing or its value is not a SelectItem.
                if (r.TryGetValue($"SessionSI", out setting)
                    && setting?.Value is SelectItem sessionSI)
                {
                    // The chosen item's value is turned into a string key for CustomSessions. The
                    // as cast leaves null when the lookup result is not a CustomSessionsContainer.
                    var sessionTemplate = Core.Instance.CustomSessions[sessionSI.Value?.ToString()] as CustomSessionsContainer;
                    // Compared by reference, so re-selecting the same container object is not
                    // treated as a change.
                    if (sessionTemplate != this.CustomSessionTemplate)
                    {
                        this.CustomSessionTemplate = sessionTemplate;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                // Forward extensions
                if (r.TryGetValue($"ShowForwardExtensions", out setting))
                {
                    // Changes to forward extensions below only raise fwUpdateRequired, so the
                    // forward-extension event can fire without a full recalculation.
                    var showVwapForwardExtension = (bool)setting.Value;
                    if (this.ShowVwapForwardExtension != showVwapForwardExtension)
                    {
                        this.ShowVwapForwardExtension = showVwapForwardExtension;
                        fwUpdateRequired |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"VwapForwardExtensions", out setting))
                {
                    var vwapForwardExtensions = (int)setting.Value;
                    if (this.VwapForwardExtensions != vwapForwardExtensions)
                    {
                        this.VwapForwardExtensions = vwapForwardExtensions;
                        fwUpdateRequired |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"ForwardExtensionType", out setting))
                {
                    var forwardExtensionType = (VwapForwardExtensionTypes)((SelectItem)setting.Value).Value;
                    if (this.ForwardExtensionsType != forwardExtensionType)
                    {
                        this.ForwardExtensionsType = forwardExtensionType;
                        fwUpdateRequired |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                // Style, mode, marker, label and background items below are applied without
                // setting any flag. Their pens and brushes update at once through the property
                // setters, but no event is raised for them.
                if (r.TryGetValue($"ForwardVwapExtensionLine", out setting))
                {
                    this.VwapForwardExtensionStyle = (LineOptions)setting.Value;
                }

                if (r.TryGetValue($"VWAPLineMode", out setting))
                {
                    this.VwapLineDrawingMode = (VwapDrawingMode)((SelectItem)setting.Value).Value;
                }

                if (r.TryGetValue($"VWAPLineStyle", out setting))
                {
                    this.VwapLineStyle = (LineOptions)setting.Value;
                }

                if (r.TryGetValue($"VWAPPositiveLineStyle", out setting))
                {
                    this.VwapPositiveLineStyle = (LineOptions)setting.Value;
                }

                if (r.TryGetValue($"VWAPNegativeLineStyle", out setting))
                {
                    this.VwapNegativeLineStyle = (LineOptions)setting.Value;
                }

                if (r.TryGetValue($"ShowPriceMarker", out setting))
                {
                    this.ShowPriceMarker = setting.GetValue<bool>();
                }

                if (r.TryGetValue($"ShowVwapLabel", out setting))
                {
                    this.ShowVwapLabel = (bool)setting.Value;
                }

                // Written straight to the field. A null or empty string makes VwapLabel fall back
                // to the default text.
                if (r.TryGetValue($"CustomVwapLabel", out setting))
                {
                    this.customVwapLabel = (string)setting.Value;
                }

                if (r.TryGetValue($"FontVwapLabel", out setting))
                {
                    this.LabelVwapFont = (Font)setting.Value;
                }

                if (r.TryGetValue($"ColorVwapLabel", out setting))
                {
                    // Assigned through the property so that LabelVwapBrush is rebuilt in the new
                    // color.
                    this.LabelVwapColor = (Color)setting.Value;
                }

                if (r.TryGetValue($"MoveToBackground", out setting))
                {
                    this.MoveToBackground = setting.GetValue<bool>();
                }

                if (r.TryGetValue($"Forward_until_intersection", out setting))
                {
                    var extendUntilIntersections = (bool)setting.Value;
                    if (extendUntilIntersections != this.ExtendUntilIntersections)
                    {
                        this.ExtendUntilIntersections = extendUntilIntersections;
                        fwUpdateRequired |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                // Each deviation validates the raw item list and may raise any of the three flags,
                // including the full-recalculation flag.
                var fwDeviationsUpdateRequired = false;
                foreach (var item in this.Deviations.Values)
                {
                    item.Validate(value, ref fwUpdateRequired, ref basePeriodCSW, ref fwDeviationsUpdateRequired, this.AllowAllerts);
                }

                if (r.TryGetValue($"STDCalcualtionType", out setting))
                {
                    var calculationType = (VwapStdCalculationType)((SelectItem)setting.Value).Value;
                    if (this.StandardDeviationCalcualtionType != calculationType)
                    {
                        this.StandardDeviationCalcualtionType = calculationType;
                        basePeriodCSW |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"ShowPermissibleDeviation", out setting))
                {
                    var val = (bool)setting.Value;
                    if (this.ShowPermissibleDeviation != val)
                    {
                        this.ShowPermissibleDeviation = val;
                        fwUpdateRequired |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"MpdDeviationsValue", out setting))
                {
                    var val = (double)setting.Value;
                    if (val != this.MPDDeviationsValue)
                    {
                        this.MPDDeviationsValue = val;
                        fwUpdateRequired |= setting.ValueChangingReason == SettingItemValueChangingReason.WithRecalculate;
                    }
                }

                if (r.TryGetValue($"mpdDeviationLineStyle", out setting))
                {
                    this.MPDDeviationLineStyle = (LineOptions)setting.Value;
                }

                // Read only while AllowAllerts is true and the item is a SettingItemFile. Its
                // checkbox becomes EnabledAlert and its value becomes the sound path.
                if (this.AllowAllerts && r.TryGetValue($"Settings_Alert", out setting)
                    && setting is SettingItemFile settingDimention)
                {
                    this.EnabledAlert = settingDimention.Checked;
                    this.AlertSoundPath = (string)setting.Value;
                }

                // Runs before the event choice so that ForwardExtensions and the enabled lists
                // already reflect new deviation flags when either event fires.
                if (fwDeviationsUpdateRequired)
                {
                    this.UpdateFwProperties();
                }

                // A full recalculation takes precedence. In that case the forward-extension event
                // is not raised, and ForwardExtensions is recomputed only if UpdateFwProperties
                // ran above.
                if (basePeriodCSW)
                {
                    this.OnRequiredSettingsChanged?.Invoke();
                }
                else if (fwUpdateRequired)
                {
                    // Same formula as in UpdateFwProperties. For example, with the VWAP extension
                    // shown, VwapForwardExtensions 2 and STDForwardExtensions 4 give 4; with it
                    // hidden, the result is 4 as well.
                    this.ForwardExtensions = this.ShowVwapForwardExtension ? Math.Max(this.VwapForwardExtensions, this.STDForwardExtensions) : this.STDForwardExtensions;
                    this.OnForwardExtensionSettingsChanged?.Invoke();
                }
            }
        }
        #endregion ICustomizable implementation

        #endregion Public

        #region Setting groups

        /// <summary>
        /// Calculation inputs, session, background and optional alert, all in one untitled
        /// separator group. Item names must match the keys read by the Settings setter.
        /// </summary>
        internal IList<SettingItem> SuiBaseGroup()
        {
            var settings = new List<SettingItem>();
            var separatorGroup = new SettingItemSeparatorGroup(string.Empty, 0);

            var tickDataItem = new SelectItem(VwapDataType.Tick.GetDescription(), (int)VwapDataType.Tick);
            var chartDataItem = new SelectItem(VwapDataType.FromChartWindow.GetDescription(), (int)VwapDataType.FromChartWindow);
            settings.Add(new SettingItemSelectorLocalized("Data type", new SelectItem(string.Empty, (int)this.DataType), new List<SelectItem> { tickDataItem, chartDataItem })
            {
                Text = loc._("Data type"),
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate,
                SeparatorGroup = separatorGroup
            });

            // Builds one choice per VwapPriceType member, so a new enum member appears in the list
            // automatically.
            var priceTypeItems = Enum.GetValues(typeof(VwapPriceType))
                .Cast<VwapPriceType>()
                .Select(priceType => new SelectItem(priceType.GetDescription(), (int)priceType))
                .ToList();
            // Visible only while the data type selector holds the chart-window item.
            settings.Add(new SettingItemSelectorLocalized("Bar price type", new SelectItem(string.Empty, (int)this.PriceType), priceTypeItems)
            {
                Text = loc._("Price type"),
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate,
                SeparatorGroup = separatorGroup,
                Relation = new SettingItemRelationVisibility("Data type", new object[] { chartDataItem })
            });

            var basePeriodSI = this.BasePeriodSI;
            basePeriodSI.SeparatorGroup = separatorGroup;
            settings.Add(basePeriodSI);

            var periodValueSI = this.PeriodValueSI;
            periodValueSI.SeparatorGroup = separatorGroup;
            settings.Add(periodValueSI);

            var calculationTypeItems = new List<SelectItem>
            {
                new SelectItem(VwapCalculationType.Regular.GetDescription(), (int)VwapCalculationType.Regular),
                new SelectItem(VwapCalculationType.Rolling.GetDescription(), (int)VwapCalculationType.Rolling),
            };
            settings.Add(new SettingItemSelectorLocalized("VwapCalculationType", new SelectItem(string.Empty, (int)this.VwapCalculationType), calculationTypeItems)
            {
                Text = loc._("Calculation type"),
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate,
                SeparatorGroup = separatorGroup
            });

            // Visible only when the calculation type is Rolling, with a minimum of 1 and a step of
            // 1.
            var rollingPeriodSI = new SettingItemInteger("VwapRollingCalculationPeriod", this.VwapRollingPeriod, 0)
            {
                Text = loc._("Rolling period"),
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate,
                SeparatorGroup = separatorGroup,
                Relation = new SettingItemRelationVisibility("VwapCalculationType", new object[] { (int)VwapCalculationType.Rolling })
            };
            rollingPeriodSI.Minimum = 1;
            rollingPeriodSI.Increment = 1;
            settings.Add(rollingPeriodSI);

            // "None" comes first with a null value, followed by each custom session as its name
            // and id.
            var defaultSessionItem = new SelectItem("None", (IComparable)null);
            var sessionItems = new List<SelectItem> { defaultSessionItem };
            sessionItems.AddRange(Core.Instance.CustomSessions.Select(session => new SelectItem(session.Name, session.Id)));
            var selectedSessionId = this.CustomSessionTemplate?.Id;
            // The static Equals treats two nulls as equal, so a null template selects "None". An
            // id that no longer appears in the list also falls back to the first item, "None".
            var selectedSessionItem = sessionItems.FirstOrDefault(item => Equals(item.Value, selectedSessionId)) ?? sessionItems.First();
            settings.Add(new SettingItemSelectorLocalized("SessionSI", selectedSessionItem, sessionItems)
            {
                Text = loc._("Session"),
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate,
                SeparatorGroup = separatorGroup
            });

            settings.Add(new SettingItemBoolean("MoveToBackground", this.MoveToBackground, 0)
            {
                Text = loc._("Move to background"),
                SeparatorGroup = separatorGroup
            });

            // The file item is built only when alerts are allowed, is limited to .wav files and
            // opens in the sounds folder.
            if (this.AllowAllerts)
            {
                settings.Add(new SettingItemFile("Settings_Alert", this.AlertSoundPath, "Sound files (*.wav)|*.wav", 0)
                {
                    Text = loc._("Alert"),
                    WithCheckBox = true,
                    Checked = this.EnabledAlert,
                    DefaultFolder = FilesHelper.SoundsFolder,
                    SeparatorGroup = separatorGroup
                });
            }

            return settings;
        }

        /// <summary>
        /// None of these items uses recalculation behavior, and the setter sets no flags for them,
        /// so edits only take effect through the property setters.
        /// </summary>
        internal IList<SettingItem> SuiVwapGroup()
        {
            var settings = new List<SettingItem>();
            var separatorGroup = new SettingItemSeparatorGroup(string.Empty, 0);

            var selectItems = new List<SelectItem>
            {
                new SelectItem(VwapDrawingMode.PriceLine.GetDescription(), (int)VwapDrawingMode.PriceLine),
                new SelectItem(VwapDrawingMode.FillSpace.GetDescription(), (int)VwapDrawingMode.FillSpace),
            };
            settings.Add(new SettingItemSelectorLocalized("VWAPLineMode", new SelectItem(string.Empty, (int)this.VwapLineDrawingMode), selectItems)
            {
                Text = loc._("VWAP drawing mode"),
                SeparatorGroup = separatorGroup
            });

            settings.Add(new SettingItemLineOptions("VWAPLineStyle", this.VwapLineStyle, 0)
            {
                Text = loc._("VWAP line"),
                SeparatorGroup = separatorGroup,
                Relation = new SettingItemRelationVisibility("VWAPLineMode", new object[] { (int)VwapDrawingMode.PriceLine })
            });

            // One relation object is shared by the positive and negative items; both are visible
            // only in FillSpace mode.
            var fillSpaceRelation = new SettingItemRelationVisibility("VWAPLineMode", new object[] { (int)VwapDrawingMode.FillSpace });
            settings.Add(new SettingItemLineOptions("VWAPPositiveLineStyle", this.VwapPositiveLineStyle, 0)
            {
                Text = loc._("Positive line"),
                SeparatorGroup = separatorGroup,
                Relation = fillSpaceRelation
            });
            settings.Add(new SettingItemLineOptions("VWAPNegativeLineStyle", this.VwapNegativeLineStyle, 0)
            {
                Text = loc._("Negative line"),
                SeparatorGroup = separatorGroup,
                Relation = fillSpaceRelation
            });

            settings.Add(new SettingItemBoolean("ShowPriceMarker", this.ShowPriceMarker, 0)
            {
                Text = loc._("Show price marker"),
                SeparatorGroup = separatorGroup
            });
            settings.Add(new SettingItemBoolean("ShowVwapLabel", this.ShowVwapLabel, 0)
            {
                Text = loc._("Show label"),
                SeparatorGroup = separatorGroup
            });

            // The custom label, font and color items are visible only while ShowVwapLabel is
            // checked.
            var labelRelation = new SettingItemRelationVisibility("ShowVwapLabel", new object[] { true });
            settings.Add(new SettingItemString("CustomVwapLabel", this.customVwapLabel, 0)
            {
                Text = loc._("Custom label"),
                SeparatorGroup = separatorGroup,
                Relation = labelRelation
            });
            settings.Add(new SettingItemFont("FontVwapLabel", this.LabelVwapFont, 0)
            {
                Text = loc._("Font"),
                SeparatorGroup = separatorGroup,
                Relation = labelRelation
            });
            settings.Add(new SettingItemColor("ColorVwapLabel", this.LabelVwapColor, 0)
            {
                Text = loc._("Label color"),
                SeparatorGroup = separatorGroup,
                Relation = labelRelation
            });

            return settings;
        }

        /// <summary>
        /// Forward extension items. Everything below the switcher is visible only while
        /// ShowForwardExtensions is on.
        /// </summary>
        internal IList<SettingItem> SuiVwapForwardExtensionGroup()
        {
            var settings = new List<SettingItem>();
            // The values 0 and 1 are cast straight to VwapForwardExtensionTypes when read back, so
            // they must stay aligned with that enum.
            var vwapOnlyItem = new SelectItem("VWAP only", 0);
            var vwapAndDeviationsItem = new SelectItem("VWAP and deviations", 1);
            var extensionTypeItems = new List<SelectItem> { vwapOnlyItem, vwapAndDeviationsItem };
            var separatorGroup = new SettingItemSeparatorGroup(loc._("Forward extensions"), 0);
            var forwardExtensionRelation = new SettingItemRelationVisibility("ShowForwardExtensions", new object[] { true });

            settings.Add(new SettingItemBooleanSwitcher("ShowForwardExtensions", this.ShowVwapForwardExtension, 0)
            {
                Text = loc._("Show forward extensions"),
                SeparatorGroup = separatorGroup
            });

            // The count has a minimum of 1 and a step of 1. Its recalculation behavior lets a
            // change raise fwUpdateRequired in the setter.
            var forwardExtensionsSI = new SettingItemInteger("VwapForwardExtensions", this.VwapForwardExtensions, 0)
            {
                SeparatorGroup = separatorGroup,
                Text = loc._("Extensions count"),
                Relation = forwardExtensionRelation,
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate
            };
            forwardExtensionsSI.Minimum = 1;
            forwardExtensionsSI.Increment = 1;
            settings.Add(forwardExtensionsSI);

            settings.Add(new SettingItemSelectorLocalized("ForwardExtensionType", new SelectItem(string.Empty, (int)this.ForwardExtensionsType), extensionTypeItems)
            {
                Text = loc._("Extension type"),
                SeparatorGroup = separatorGroup,
                Relation = forwardExtensionRelation
            });
            // Passes the backing field, which is the same object the VwapForwardExtensionStyle
            // property returns.
            settings.Add(new SettingItemLineOptions("ForwardVwapExtensionLine", this.vwapForwardExtensionStyle, 0)
            {
                Text = loc._("Forward extension line"),
                SeparatorGroup = separatorGroup,
                Relation = forwardExtensionRelation
            });
            settings.Add(new SettingItemBoolean("Forward_until_intersection", this.ExtendUntilIntersections, 0)
            {
                Text = loc._("Extend until intersection"),
                SeparatorGroup = separatorGroup,
                Relation = forwardExtensionRelation
            });

            return settings;
        }

        /// <summary>
        /// The calculation type item is followed by each deviation's own items, and every one of
        /// them is moved into this group's separator.
        /// </summary>
        internal IList<SettingItem> SuiVwapDeviationsGroup()
        {
            var settings = new List<SettingItem>();
            var separatorGroup = new SettingItemSeparatorGroup(loc._("Standard deviation"), 0);

            var calculationTypeItems = new List<SelectItem>
            {
                new SelectItem("Standard deviation", 0),
                new SelectItem("Volume", 1),
            };
            settings.Add(new SettingItemSelectorLocalized("STDCalcualtionType", new SelectItem(string.Empty, (int)this.StandardDeviationCalcualtionType), calculationTypeItems)
            {
                Text = loc._("Deviation calculation type"),
                SeparatorGroup = separatorGroup,
                ValueChangingBehavior = SettingItemValueChangingBehavior.WithRecalculate
            });

            foreach (var deviation in this.Deviations.Values)
            {
                // Passes AllowAllerts so that each deviation decides whether to include its alert
                // items.
                foreach (var item in deviation.GetSettings(this.AllowAllerts))
                {
                    item.SeparatorGroup = separatorGroup;
                    settings.Add(item);
                }
            }

            return settings;
        }

        /// <summary>
        /// Permissible deviation items, in a titled group with sort index 10. The value and line
        /// items are visible only while the switcher is on.
        /// </summary>
        internal IList<SettingItem> SuiExtraSettingsGroup()
        {
            var settings = new List<SettingItem>();
            var separatorGroup = new SettingItemSeparatorGroup(loc._("Permissible deviation"), 10);
            var permissibleDeviationRelation = new SettingItemRelationVisibility("ShowPermissibleDeviation", new object[] { true });

            settings.Add(new SettingItemBooleanSwitcher("ShowPermissibleDeviation", this.ShowPermissibleDeviation, 0)
            {
                Text = loc._("Show permissible deviation"),
                SeparatorGroup = separatorGroup
            });

            var deviationValueSI = new SettingItemDouble("MpdDeviationsValue", this.MPDDeviationsValue, 0)
            {
                Text = loc._("Deviation value")
            };
            // The minimum of 0.01 keeps the value positive in the UI; the setter accepts whatever
            // double arrives.
            deviationValueSI.Minimum = 0.01;
            deviationValueSI.Increment = 0.01;
            deviationValueSI.DecimalPlaces = 2;
            deviationValueSI.SeparatorGroup = separatorGroup;
            deviationValueSI.Relation = permissibleDeviationRelation;
            settings.Add(deviationValueSI);

            settings.Add(new SettingItemLineOptions("mpdDeviationLineStyle", this.MPDDeviationLineStyle, 0)
            {
                Text = loc._("Deviation line"),
                SeparatorGroup = separatorGroup,
                Relation = permissibleDeviationRelation
            });

            return settings;
        }

        #endregion Setting groups

        #region Private

        /// <summary>
        /// Derives the deviation-based state from each level's flags. For example, levels 2 and 4
        /// shown, with only level 4 extended by 3, and a VWAP extension of 2 that is shown, give
        /// EnabledDeviations [2, 4], STDForwardExtensionsIds [4], STDForwardExtensions 3 and
        /// ForwardExtensions max(2, 3) = 3.
        /// </summary>
        private void UpdateFwProperties()
        {
            this.EnabledDeviations = this.Deviations.Values.Where(deviation => deviation.Show).ToList();
            this.ShowDeviationsPriceMarkers = this.EnabledDeviations.Any(deviation => deviation.ShowPriceMarker);
            this.ShowStandardDeviation = this.EnabledDeviations.Count > 0;
            this.STDForwardExtensionsIds = this.EnabledDeviations
                .Where(deviation => deviation.ShowForwardExtensions)
                .Select(deviation => deviation.Id)
                .ToList();
            this.ShowDeviationsForwardExtensions = this.STDForwardExtensionsIds.Count > 0;

            // With no enabled deviation this block is skipped, and STDForwardExtensions keeps its
            // previous value.
            if (this.ShowStandardDeviation)
            {
                // The filter is evaluated twice, once by Any and once by Max; the Any check keeps
                // Max from running on an empty sequence.
                var extendedDeviations = this.EnabledDeviations.Where(deviation => deviation.ShowForwardExtensions);
                this.STDForwardExtensions = extendedDeviations.Any() ? extendedDeviations.Max(deviation => deviation.ForwardExtensions) : 0;
            }

            this.ForwardExtensions = this.ShowVwapForwardExtension ? Math.Max(this.VwapForwardExtensions, this.STDForwardExtensions) : this.STDForwardExtensions;
        }

        #endregion Private

        /// <summary>
        /// String constants for setting item names. The getters and the setter above use literal
        /// strings, so a change here does not change those keys; keep both sides matched.
        /// </summary>
        public class SettingNames
        {
            public const string VISIBILITY_SI = "Visibility";

            public const string BASE_PERIOD_SI = "BasePeriod";

            public const string DATA_TYPE_SI = "Data type";

            public const string BAR_PRICE_TYPE_SI = "Bar price type";

            public const string PERIOD_VALUE_SI = "PeriodValue";

            public const string VWAP_CALCULATION_TYPE_SI = "VwapCalculationType";

            public const string VWAP_ROLLING_CALCULATION_PERIOD_SI = "VwapRollingCalculationPeriod";

            public const string SHOW_FORWARD_EXTENSIONS = "ShowForwardExtensions";

            public const string VWAP_FORWARD_EXTENSIONS_SI = "VwapForwardExtensions";

            public const string FORWARD_EXTENSIONS_TYPE_SI = "ForwardExtensionType";

            public const string FORWARD_VWAP_EXTENSIONS_LINE_SI = "ForwardVwapExtensionLine";

            public const string FORWARD_UNTIL_INTERSECTION_SI = "Forward_until_intersection";

            public const string SESSION_SI = "SessionSI";

            public const string SHOW_STD_LINES_SI = "ShowStandardDeviation";

            public const string STD_CALCULATION_TYPE_SI = "STDCalcualtionType";

            public const string STD_VISUAL_MODE_SI = "StandardDeviationVisualMode";

            public const string STD_MULTIPLIER_SI = "StandardDeviationMultiplier";

            public const string SHOW_MPD_LINES_SI = "ShowPermissibleDeviation";

            public const string STD_DEVIATIONS_VALUE_SI = "DeviationsValue";

            public const string MPD_DEVIATIONS_VALUE_SI = "MpdDeviationsValue";

            public const string VWAP_LINE_SI = "VWAPLineStyle";

            public const string VWAP_LINE_MODE_SI = "VWAPLineMode";

            public const string VWAP_POSITIVE_LINE_SI = "VWAPPositiveLineStyle";

            public const string VWAP_NEGATIVE_LINE_SI = "VWAPNegativeLineStyle";

            public const string STD_DEVIATION_LINE_SI = "stdDeviationLineStyle";

            public const string MPD_DEVIATION_LINE_SI = "mpdDeviationLineStyle";

            public const string SESSION_TEMPLATE_SI = "SessionTemplate";

            public const string SHOW_PRICE_MARKER_SI = "ShowPriceMarker";

            public const string SHOW_VWAP_LABEL_SI = "ShowVwapLabel";

            public const string CUSTOM_VWAP_LABEL_SI = "CustomVwapLabel";

            public const string FONT_VWAP_LABEL_SI = "FontVwapLabel";

            public const string COLOR_VWAP_LABEL_SI = "ColorVwapLabel";
        }
        #endregion Methods
    }
}
