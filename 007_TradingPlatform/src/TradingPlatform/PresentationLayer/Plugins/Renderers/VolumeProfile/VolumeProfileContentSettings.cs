/*
 * Holds the display options of one volume-profile layer and turns colour and line choices into
 * GDI+ pens, brushes and a string format as soon as they are set, so painting code can read ready
 * drawing objects. The Settings getter builds an editable SettingItem list from the current values
 * and wires relations that show, hide, enable or disable dependent items as their parent items
 * change. ApplySettings, also used by the Settings setter, reads edited items back by name and
 * reports through ref flags whether sessions, painting variables or the chart must be reloaded.
 * The constructor sets defaults and ends with OnThemeChanged, which assigns theme colours and so
 * creates the drawing objects. Enabled and Field changes are forwarded to the optional misc
 * settings and to the coloring manager, and Dispose releases both along with the two font
 * managers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Painting;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    public partial class VolumeProfileContentSettings : ICustomizable, IThemeChanged, IDisposable
    {
        private bool _enabled;
        private VolumeAnalysisField _field;
        private HistogramPosition _position;
        private LabelPosition _labelPosition;
        private LabelToBarPosition _labelToBarPosition;
        private VolumeProfileColoringMode _coloringMode;
        private VolumeProfileVisualizationMode _visualizationMode;
        private VolumeProfileVisualizationFillType _visualizationFillType;
        private int _widthOfHistogramPercent;
        private bool _isRectangleNormalizedToWidthOfHistogramPercent;
        private bool _applyColoringFiltersForAbbreviateValues;
        private bool _showLabel;
        private bool _showValue;
        private bool _useScalingFont;
        /// <summary>
        /// Font managers for ordinary cell values and for the POC value. Both are created in the
        /// constructor; the Settings getter reads their RawFont into the font items, and
        /// ApplySettings writes the chosen fonts back into the same manager objects.
        /// </summary>
        private ScalableFontManager _valueFontManager;
        private ScalableFontManager _maxValueFontManager;
        private NativeAlignment _valueAligment;
        /// <summary>
        /// Built only by the ValueAligment setter, so the format and the alignment setting cannot
        /// drift apart.
        /// </summary>
        private StringFormat _stringFormat;
        private float _labelOffset;
        private bool _showSideLine;
        private bool _showTotalInfo;
        /// <summary>
        /// Starts true, while the other show flags declared in this list start false.
        /// </summary>
        private bool _showDataTypeLabel = true;
        private Font _totalFont;
        private bool _useCustomTotalFontColor;
        private bool _useCustomTotalBackColor;
        private bool _useCustomPositiveTotalFontColor;
        private bool _useCustomPositiveTotalBackColor;
        private bool _useCustomNegativeTotalFontColor;
        private bool _useCustomNegativeTotalBackColor;
        /// <summary>
        /// ApplySettings fills this flag and _customMaxValue from one item: the number from its
        /// Value and the flag from its enability toggler.
        /// </summary>
        private bool _useCustomMaxValue;
        private double _customMaxValue;
        /// <summary>
        /// Each total colour field below is paired with a SolidBrush that the colour's setter
        /// recreates when the colour changes.
        /// </summary>
        private Color _totalFontColor;
        private SolidBrush _totalFontBrush;
        private Color _totalPositiveFontColor;
        private SolidBrush _totalPositiveFontBrush;
        private Color _totalNegativeFontColor;
        private SolidBrush _totalNegativeFontBrush;
        private Color _totalBackColor;
        private SolidBrush _totalBackBrush;
        private bool _highlightPOCValue;
        private bool _highlightPOCValue2;
        private bool _useHighlightPOCValueTextColor;
        private bool _useHighlightPOCValueBackColor;
        private bool _useHighlightPOCValueTextColor2;
        private bool _useHighlightPOCValueBackColor2;
        private bool _drawGrid;
        private double _valueAreaPerc;
        private bool _showValueArea;
        private VolumeProfileValueAreaView _valueAreaView;
        private LineOptions _valueAreaVAHLineOptions;
        private LineOptions _valueAreaVALLineOptions;
        private Color _pocTextColor;
        private Color _pocBackColor;
        private Color _pocTextColor2;
        private Color _pocBackColor2;
        private Color _deltaPositiveColor;
        private Color _deltaNegativeColor;
        private Color _volumeColor;
        private Color _tradeColor;
        private LineOptions _borderLineOptions;
        private LineOptions _pocBorderLineOptions;
        private LineOptions _pocBorderLineOptions2;
        private Color _valueFontColor;
        /// <summary>
        /// The pens and brushes from here on are derived objects: each is recreated by the setter
        /// of its source colour or LineOptions and exposed through an internal property with a
        /// private setter.
        /// </summary>
        private Pen _pocTextPen;
        private Pen _maxBackPen;
        private Pen _pocTextPen2;
        private Pen _pocBackPen2;
        private SolidBrush _pocBackBrush;
        private SolidBrush _pocBackBrush2;
        private Pen _deltaPositivePen;
        private Pen _deltaNegativPen;
        private Pen _deltaDefaultPen;
        private Pen _volumePen;
        private Pen _tradePen;
        private Pen _valueAreaVAHPen;
        private Pen _valueAreaVALPen;
        private Pen _customPen;
        private SolidBrush _customBrush;
        private SolidBrush _valueAreaVAHSolidBrush;
        private Pen _valueAreaVAHBordersPen;
        private SolidBrush _valueAreaVALSolidBrush;
        private Pen _valueAreaVALBordersPen;
        private Brush _fontBrush;
        private Pen _borderPen;
        private Pen _pocBorderPen;
        private Pen _pocBorderPen2;

        /// <summary>
        /// May be null, because the public constructor passes null. Each use in this class checks
        /// for null first, so Enabled, Field, Settings, ApplySettings and Dispose all work without
        /// it.
        /// </summary>
        internal readonly VolumeProfileMiscSettings miscSettings;
        /// <summary>
        /// Created in the constructor before Field is assigned, so the Field setter can push the
        /// data source into it; its own settings join the list only when AllowCustomColoringManager
        /// is true.
        /// </summary>
        internal readonly CustomColoringManager coloringManager;

        /// <summary>
        /// Setting name corresponding to layer index
        /// </summary>
        public int Index { get; private set; }

        /// <summary>
        /// Enabled setting value
        /// </summary>
        public bool Enabled
        {
            get => _enabled;
            set
            {
                // Every assignment mirrors the value into miscSettings and raises EnableChanged,
                // even when the value is the same as before; Field, by contrast, reacts only to a
                // real change.
                _enabled = value;
                if (miscSettings != null)
                {
                    miscSettings.Enabled = value;
                }
                EnableChanged?.Invoke();
            }
        }
        /// <summary>
        /// Raised after each assignment to Enabled, including repeats of the same value, so
        /// subscribers should tolerate duplicate calls.
        /// </summary>
        public Action EnableChanged;

        /// <summary>
        /// Field setting value
        /// </summary>
        public VolumeAnalysisField Field
        {
            get => _field;
            set
            {
                // The equality guard means the coloring manager, misc settings and FieldChanged
                // are touched only on a real change; in the constructor this also means nothing is
                // forwarded if Volume equals the field's default value.
                if (_field != value)
                {
                    _field = value;
                    if (coloringManager != null)
                    {
                        // Keeps the coloring manager's data source matched to the field this layer
                        // displays.
                        coloringManager.DataSource = value;
                    }
                    if (miscSettings != null)
                    {
                        miscSettings.Field = value;
                    }
                    // Raised only after coloringManager and miscSettings have already received the
                    // new field, so handlers see consistent state.
                    FieldChanged?.Invoke();
                }
            }
        }
        public Action FieldChanged;

        public HistogramPosition Position
        {
            get => _position;
            set => _position = value;
        }

        public LabelPosition LabelPosition
        {
            get => _labelPosition;
            set => _labelPosition = value;
        }

        /// <summary>
        /// Position of label to histogram
        /// </summary>
        public LabelToBarPosition LabelToBarPosition
        {
            get => _labelToBarPosition;
            set => _labelToBarPosition = value;
        }

        /// <summary>
        /// Coloring mode setting value
        /// </summary>
        public VolumeProfileColoringMode ColoringMode
        {
            get => _coloringMode;
            set => _coloringMode = value;
        }

        /// <summary>
        /// Visualization mode setting value
        /// </summary>
        public VolumeProfileVisualizationMode VisualizationMode
        {
            get => _visualizationMode;
            set => _visualizationMode = value;
        }

        /// <summary>
        /// Visualization fill type setting value
        /// </summary>
        public VolumeProfileVisualizationFillType VisualizationFillType
        {
            get => _visualizationFillType;
            set => _visualizationFillType = value;
        }

        /// <summary>
        /// WidthOfHistogramPercent setting
        /// </summary>
        public int WidthOfHistogramPercent
        {
            get => _widthOfHistogramPercent;
            // The settings editor limits this to 5 through 100 in steps of 1, but the setter
            // itself accepts any int.
            set => _widthOfHistogramPercent = value;
        }

        /// <summary>
        /// Indicates whether histogram rectangle is normalized to <see cref="WidthOfHistogramPercent"/> or not
        /// </summary>
        internal bool IsRectangleNormalizedToWidthOfHistogramPercent
        {
            // Kept false by the constructor and not edited by any item in the Settings list.
            get => _isRectangleNormalizedToWidthOfHistogramPercent;
            set => _isRectangleNormalizedToWidthOfHistogramPercent = value;
        }

        /// <summary>
        /// Indicates whether to apply filters for red/green colored candles (for abbreviate coloring for volume)
        /// </summary>
        internal bool ApplyColoringFiltersForAbbreviateValues
        {
            // Read back from the APPLY_COLORING_FILTERS_FOR_ABBREVIATE_VALUES item, which Impl4
            // shows only while ColoringMode is Custom.
            get => _applyColoringFiltersForAbbreviateValues;
            set => _applyColoringFiltersForAbbreviateValues = value;
        }

        public bool ShowLabel
        {
            get => _showLabel;
            set => _showLabel = value;
        }

        /// <summary>
        /// ShowValue setting
        /// </summary>
        public bool ShowValue
        {
            get => _showValue;
            set => _showValue = value;
        }

        /// <summary>
        /// UseScalingFont setting
        /// </summary>
        public bool UseScalingFont
        {
            get => _useScalingFont;
            set => _useScalingFont = value;
        }

        internal ScalableFontManager valueFontManager
        {
            get => _valueFontManager;
            set => _valueFontManager = value;
        }

        internal ScalableFontManager maxValueFontManager
        {
            get => _maxValueFontManager;
            set => _maxValueFontManager = value;
        }

        /// <summary>
        /// Setting value ValueAligment
        /// </summary>
        public TradingPlatform.BusinessLayer.NativeAlignment ValueAligment
        {
            get => _valueAligment;
            set
            {
                _valueAligment = value;
                // A fresh StringFormat maps the alignment: Center to Center, Left to Near and
                // every other value, for example Right, to Far. Text is always centred vertically,
                // kept on one line and trimmed with an ellipsis when it does not fit.
                StringFormat = new()
                {
                    Alignment = _valueAligment == NativeAlignment.Center ? StringAlignment.Center : _valueAligment == NativeAlignment.Left ? StringAlignment.Near : StringAlignment.Far,
                    LineAlignment = StringAlignment.Center,
                    Trimming = StringTrimming.EllipsisCharacter,
                    FormatFlags = StringFormatFlags.NoWrap
                };
            }
        }

        /// <summary>
        /// StringFormat
        /// </summary>
        internal StringFormat StringFormat
        {
            get => _stringFormat;
            // Private setter: the format can only change through ValueAligment.
            private set => _stringFormat = value;
        }

        public float LabelOffset
        {
            get => _labelOffset;
            set => _labelOffset = value;
        }

        public bool ShowSideLine
        {
            get => _showSideLine;
            set => _showSideLine = value;
        }

        public bool ShowTotalInfo
        {
            get => _showTotalInfo;
            set => _showTotalInfo = value;
        }

        public bool ShowDataTypeLabel
        {
            get => _showDataTypeLabel;
            set => _showDataTypeLabel = value;
        }

        public Font TotalFont
        {
            get => _totalFont;
            set => _totalFont = value;
        }

        /// <summary>
        /// These Use flags have private setters and are derived in ApplySettings from whether the
        /// matching chosen colour differs from Color.Empty, so an emptied colour switches its
        /// custom flag off.
        /// </summary>
        internal bool UseCustomTotalFontColor
        {
            get => _useCustomTotalFontColor;
            private set => _useCustomTotalFontColor = value;
        }

        internal bool UseCustomTotalBackColor
        {
            get => _useCustomTotalBackColor;
            private set => _useCustomTotalBackColor = value;
        }
        internal bool UseCustomPositiveTotalFontColor
        {
            get => _useCustomPositiveTotalFontColor;
            private set => _useCustomPositiveTotalFontColor = value;
        }

        internal bool UseCustomPositiveTotalBackColor
        {
            get => _useCustomPositiveTotalBackColor;
            private set => _useCustomPositiveTotalBackColor = value;
        }

        internal bool UseCustomNegativeTotalFontColor
        {
            get => _useCustomNegativeTotalFontColor;
            private set => _useCustomNegativeTotalFontColor = value;
        }

        internal bool UseCustomNegativeTotalBackColor
        {
            get => _useCustomNegativeTotalBackColor;
            private set => _useCustomNegativeTotalBackColor = value;
        }
        public bool UseCustomMaxValue
        {
            get => _useCustomMaxValue;
            set => _useCustomMaxValue = value;
        }

        internal double CustomMaxValue
        {
            get => _customMaxValue;
            set => _customMaxValue = value;
        }

        public Color TotalFontColor
        {
            get => _totalFontColor;
            set
            {
                // The brush is rebuilt only when the colour differs from the stored one, so
                // reassigning the same colour keeps the existing brush object; the other total
                // colour setters follow the same rule.
                if (_totalFontColor != value)
                {
                    _totalFontColor = value;
                    TotalFontBrush = new(value);
                }
            }
        }

        internal SolidBrush TotalFontBrush
        {
            get => _totalFontBrush;
            private set => _totalFontBrush = value;
        }

        public Color TotalPositiveFontColor
        {
            get => _totalPositiveFontColor;
            set
            {
                if (_totalPositiveFontColor != value)
                {
                    _totalPositiveFontColor = value;
                    TotalPositiveFontBrush = new(value);
                }
            }
        }

        internal SolidBrush TotalPositiveFontBrush
        {
            get => _totalPositiveFontBrush;
            private set => _totalPositiveFontBrush = value;
        }

        public Color TotalNegativeFontColor
        {
            get => _totalNegativeFontColor;
            set
            {
                if (_totalNegativeFontColor != value)
                {
                    _totalNegativeFontColor = value;
                    TotalNegativeFontBrush = new(value);
                }
            }
        }

        internal SolidBrush TotalNegativeFontBrush
        {
            get => _totalNegativeFontBrush;
            private set => _totalNegativeFontBrush = value;
        }

        public Color TotalBackColor
        {
            get => _totalBackColor;
            set
            {
                if (_totalBackColor != value)
                {
                    _totalBackColor = value;
                    TotalBackBrush = new(value);
                }
            }
        }

        internal SolidBrush TotalBackBrush
        {
            get => _totalBackBrush;
            private set => _totalBackBrush = value;
        }

        private Color _totalPositiveBackColor;
        private SolidBrush _totalPositiveBackBrush;
        /// <summary>
        /// Private: it is set only inside this class, from ApplySettings and OnThemeChanged, and
        /// read by the Settings getter; its brush is exposed through TotalPositiveBackBrush.
        /// </summary>
        private Color TotalPositiveBackColor
        {
            get => _totalPositiveBackColor;
            set
            {
                if (_totalPositiveBackColor != value)
                {
                    _totalPositiveBackColor = value;
                    TotalPositiveBackBrush = new(value);
                }
            }
        }

        internal SolidBrush TotalPositiveBackBrush
        {
            get => _totalPositiveBackBrush;
            private set => _totalPositiveBackBrush = value;
        }

        private Color _totalNegativeBackColor;
        private SolidBrush _totalNegativeBackBrush;
        public Color TotalNegativeBackColor
        {
            get => _totalNegativeBackColor;
            set
            {
                if (_totalNegativeBackColor != value)
                {
                    _totalNegativeBackColor = value;
                    TotalNegativeBackBrush = new(value);
                }
            }
        }

        internal SolidBrush TotalNegativeBackBrush
        {
            get => _totalNegativeBackBrush;
            private set => _totalNegativeBackBrush = value;
        }

        public bool HighlightPOCValue
        {
            get => _highlightPOCValue;
            set => _highlightPOCValue = value;
        }

        public bool HighlightPOCValue2
        {
            get => _highlightPOCValue2;
            set => _highlightPOCValue2 = value;
        }

        internal bool UseHighlightPOCValueTextColor
        {
            get => _useHighlightPOCValueTextColor;
            set => _useHighlightPOCValueTextColor = value;
        }

        internal bool UseHighlightPOCValueBackColor
        {
            get => _useHighlightPOCValueBackColor;
            set => _useHighlightPOCValueBackColor = value;
        }

        internal bool UseHighlightPOCValueTextColor2
        {
            get => _useHighlightPOCValueTextColor2;
            set => _useHighlightPOCValueTextColor2 = value;
        }

        internal bool UseHighlightPOCValueBackColor2
        {
            get => _useHighlightPOCValueBackColor2;
            set => _useHighlightPOCValueBackColor2 = value;
        }

        /// <summary>
        /// Defaults are a 100 per cent maximum allowed deviation and a 1-tick minimum shift; the
        /// editor limits the first to 0 through 100 and the second to at least 1.
        /// </summary>
        private int _maximumAllowedDeviationFromPOCPercent = 100;
        public int MaximumAllowedDeviationFromPOCPercent
        {
            get => _maximumAllowedDeviationFromPOCPercent;
            set => _maximumAllowedDeviationFromPOCPercent = value;
        }

        private int _minimumDeviationPOCTicks = 1;
        public int MinimumDeviationPOCTicks
        {
            get => _minimumDeviationPOCTicks;
            set => _minimumDeviationPOCTicks = value;
        }

        private bool _enabledPOCAndVAIntersectionInfo = true;
        public bool EnabledPOCAndVAIntersectionInfo
        {
            get => _enabledPOCAndVAIntersectionInfo;
            set => _enabledPOCAndVAIntersectionInfo = value;
        }

        public bool DrawGrid
        {
            get => _drawGrid;
            set => _drawGrid = value;
        }

        private Color _gridColor;
        public Color GridColor
        {
            get => _gridColor;
            set
            {
                // Each of the three grid setters rebuilds gridPen, so the pen follows the latest
                // colour, style and width whichever one changed.
                _gridColor = value;
                UpdateGridPen();
            }
        }

        private LineStyle _gridStyle;
        public LineStyle GridStyle
        {
            get => _gridStyle;
            set
            {
                _gridStyle = value;
                UpdateGridPen();
            }
        }

        private int _gridWidth = 1;
        public int GridWidth
        {
            get => _gridWidth;
            set
            {
                _gridWidth = value;
                UpdateGridPen();
            }
        }
        /// <summary>
        /// Replaced, not mutated, on every change of GridColor, GridStyle or GridWidth; it stays
        /// null until one of those setters runs, which OnThemeChanged does through GridColor.
        /// </summary>
        internal Pen gridPen;

        private void UpdateGridPen()
        {
            // Width comes from _gridWidth, which starts at 1; ProcessPen then applies the chosen
            // line style to the new pen.
            gridPen = new(_gridColor, _gridWidth);
            TradingPlatform.PresentationLayer.Renderers.Chart.Utils.ProcessPen(gridPen, GridStyle);
        }

        public double ValueAreaPerc
        {
            get => _valueAreaPerc;
            set => _valueAreaPerc = value;
        }

        /// <summary>
        /// Value area filled rectangle visibility setting value
        /// </summary>
        public bool ShowValueArea
        {
            get => _showValueArea;
            set => _showValueArea = value;
        }

        /// <summary>
        /// Derived, not stored: borders count as shown for BordersOnly and FullView, so AreaOnly,
        /// the remaining view listed in the editor, hides them.
        /// </summary>
        public bool ShowValueAreaBorders => ValueAreaView == VolumeProfileValueAreaView.BordersOnly || ValueAreaView == VolumeProfileValueAreaView.FullView;

        public VolumeProfileValueAreaView ValueAreaView
        {
            get => _valueAreaView;
            set => _valueAreaView = value;
        }

        /// <summary>
        /// Shadow is the default; in the editor it is the entry labelled None.
        /// </summary>
        private VolumeProfileOutOfValueAreaColoringMode _outOfValueAreaColoringMode = VolumeProfileOutOfValueAreaColoringMode.Shadow;
        public VolumeProfileOutOfValueAreaColoringMode OutOfValueAreaColoringMode
        {
            get => _outOfValueAreaColoringMode;
            set => _outOfValueAreaColoringMode = value;
        }

        /// <summary>
        /// The two ColorResource objects are created once and then changed in place through their
        /// Color property by OnThemeChanged and ApplySettings, rather than replaced.
        /// </summary>
        private ColorResource _outOfValueAreaCustomTextColor = new();
        public ColorResource OutOfValueAreaCustomTextColor
        {
            get => _outOfValueAreaCustomTextColor;
            set => _outOfValueAreaCustomTextColor = value;
        }

        private ColorResource _outOfValueAreaCustomBackColor = new();
        public ColorResource OutOfValueAreaCustomBackColor
        {
            get => _outOfValueAreaCustomBackColor;
            set => _outOfValueAreaCustomBackColor = value;
        }

        public LineOptions ValueAreaVAHLineOptions
        {
            get => _valueAreaVAHLineOptions;
            set
            {
                // One LineOptions value feeds three objects: a plain pen of its colour, a border
                // pen with its width and dash style, and a solid brush of the colour. The setter
                // reads members of value, so assigning null throws.
                _valueAreaVAHLineOptions = value;
                ValueAreaVAHPen = new(value.Color);
                ValueAreaVAHBordersPen = new(value.Color, value.Width) { DashStyle = value.LineStyle.ToDashStyle() };
                ValueAreaVAHSolidBrush = new(value.Color);
            }
        }

        public LineOptions ValueAreaVALLineOptions
        {
            get => _valueAreaVALLineOptions;
            set
            {
                // Same three derived objects as the VAH setter, built for the low edge of the
                // value area.
                _valueAreaVALLineOptions = value;
                ValueAreaVALPen = new(value.Color);
                ValueAreaVALBordersPen = new(value.Color, value.Width) { DashStyle = value.LineStyle.ToDashStyle() };
                ValueAreaVALSolidBrush = new(value.Color);
            }
        }

        public Color POCTextColor
        {
            get => _pocTextColor;
            set
            {
                _pocTextColor = value;
                // The pen is always recreated; the highlight flag follows whether the colour is
                // empty, so assigning Color.Empty turns POC text highlighting off while still
                // leaving a pen in place.
                POCTextPen = new(_pocTextColor);
                UseHighlightPOCValueTextColor = !value.IsEmpty;
            }
        }

        public Color POCBackColor
        {
            get => _pocBackColor;
            set
            {
                _pocBackColor = value;
                // The pen is built first and the fill brush is taken from it, so the background
                // pen and brush share one colour; an empty colour clears
                // UseHighlightPOCValueBackColor.
                MaxBackPen = new(_pocBackColor);
                POCBackBrush = MaxBackPen.Brush as SolidBrush;
                UseHighlightPOCValueBackColor = !value.IsEmpty;
            }
        }

        public Color POCTextColor2
        {
            get => _pocTextColor2;
            set
            {
                // Second-POC counterpart of POCTextColor, with the same empty-colour rule for its
                // highlight flag.
                _pocTextColor2 = value;
                POCTextPen2 = new(_pocTextColor2);
                UseHighlightPOCValueTextColor2 = !value.IsEmpty;
            }
        }

        public Color POCBackColor2
        {
            get => _pocBackColor2;
            set
            {
                _pocBackColor2 = value;
                POCBackPen2 = new(_pocBackColor2);
                // As for the first POC, the back brush is taken from the freshly built pen.
                POCBackBrush2 = POCBackPen2.Brush as SolidBrush;
                UseHighlightPOCValueBackColor2 = !value.IsEmpty;
            }
        }

        public Color DeltaPositiveColor
        {
            get => _deltaPositiveColor;
            set
            {
                // The delta, volume and trade setters replace their pen on every assignment,
                // unlike the total colour setters, which skip an unchanged value.
                _deltaPositiveColor = value;
                DeltaPositivePen = new(_deltaPositiveColor);
            }
        }

        public Color DeltaNegativeColor
        {
            get => _deltaNegativeColor;
            set
            {
                _deltaNegativeColor = value;
                DeltaNegativPen = new(_deltaNegativeColor);
            }
        }

        public Color VolumeColor
        {
            get => _volumeColor;
            set
            {
                _volumeColor = value;
                VolumePen = new(_volumeColor);
            }
        }

        public Color TradeColor
        {
            get => _tradeColor;
            set
            {
                _tradeColor = value;
                TradePen = new(_tradeColor);
            }
        }

        public LineOptions BorderLineOptions
        {
            get => _borderLineOptions;
            set
            {
                _borderLineOptions = value;
                // Only colour, width and line style are read from the options to build the cell
                // border pen; the POC border setters below do the same.
                BorderPen = new(value.Color, value.Width) { DashStyle = value.LineStyle.ToDashStyle() };
            }
        }

        public LineOptions POCBorderLineOptions
        {
            get => _pocBorderLineOptions;
            set
            {
                _pocBorderLineOptions = value;
                PocBorderPen = new(value.Color, value.Width) { DashStyle = value.LineStyle.ToDashStyle() };
            }
        }

        public LineOptions POCBorderLineOptions2
        {
            get => _pocBorderLineOptions2;
            set
            {
                _pocBorderLineOptions2 = value;
                PocBorderPen2 = new(value.Color, value.Width) { DashStyle = value.LineStyle.ToDashStyle() };
            }
        }

        public Color ValueFontColor
        {
            get => _valueFontColor;
            set
            {
                _valueFontColor = value;
                // FontBrush is typed as Brush, but this setter is the only place that assigns it
                // and it always stores a SolidBrush of the value colour.
                FontBrush = new SolidBrush(_valueFontColor);
            }
        }

        internal Pen POCTextPen
        {
            get => _pocTextPen;
            private set => _pocTextPen = value;
        }

        internal Pen MaxBackPen
        {
            get => _maxBackPen;
            private set => _maxBackPen = value;
        }

        internal Pen POCTextPen2
        {
            get => _pocTextPen2;
            private set => _pocTextPen2 = value;
        }

        internal Pen POCBackPen2
        {
            get => _pocBackPen2;
            private set => _pocBackPen2 = value;
        }

        internal SolidBrush POCBackBrush
        {
            get => _pocBackBrush;
            private set => _pocBackBrush = value;
        }

        internal SolidBrush POCBackBrush2
        {
            get => _pocBackBrush2;
            private set => _pocBackBrush2 = value;
        }

        internal Pen DeltaPositivePen
        {
            get => _deltaPositivePen;
            private set => _deltaPositivePen = value;
        }

        internal Pen DeltaNegativPen
        {
            get => _deltaNegativPen;
            private set => _deltaNegativPen = value;
        }

        internal Pen DeltaDefaultPen
        {
            get => _deltaDefaultPen;
            private set => _deltaDefaultPen = value;
        }

        internal Pen VolumePen
        {
            get => _volumePen;
            private set => _volumePen = value;
        }

        internal Pen TradePen
        {
            get => _tradePen;
            private set => _tradePen = value;
        }

        internal Pen ValueAreaVAHPen
        {
            get => _valueAreaVAHPen;
            private set => _valueAreaVAHPen = value;
        }

        internal Pen ValueAreaVALPen
        {
            get => _valueAreaVALPen;
            private set => _valueAreaVALPen = value;
        }

        internal Pen CustomPen
        {
            get => _customPen;
            private set => _customPen = value;
        }

        internal SolidBrush CustomBrush
        {
            get => _customBrush;
            private set => _customBrush = value;
        }

        internal SolidBrush ValueAreaVAHSolidBrush
        {
            get => _valueAreaVAHSolidBrush;
            private set => _valueAreaVAHSolidBrush = value;
        }

        internal Pen ValueAreaVAHBordersPen
        {
            get => _valueAreaVAHBordersPen;
            private set => _valueAreaVAHBordersPen = value;
        }

        internal SolidBrush ValueAreaVALSolidBrush
        {
            get => _valueAreaVALSolidBrush;
            private set => _valueAreaVALSolidBrush = value;
        }

        internal Pen ValueAreaVALBordersPen
        {
            get => _valueAreaVALBordersPen;
            private set => _valueAreaVALBordersPen = value;
        }

        internal Brush FontBrush
        {
            get => _fontBrush;
            private set => _fontBrush = value;
        }

        internal Pen BorderPen
        {
            get => _borderPen;
            private set => _borderPen = value;
        }

        internal Pen PocBorderPen
        {
            get => _pocBorderPen;
            private set => _pocBorderPen = value;
        }

        internal Pen PocBorderPen2
        {
            get => _pocBorderPen2;
            private set => _pocBorderPen2 = value;
        }

        /// <summary>
        /// The Allow flags decide which optional items the Settings getter creates. In
        /// ApplySettings only AllowUseScalingFont, AllowMisc and AllowCustomColoringManager also
        /// gate reading, so other items are applied whenever they are present in the list.
        /// </summary>
        public bool AllowValueSettings { get; set; }

        public bool AllowValueAlignment { get; set; }

        public bool AllowPositionSettings { get; set; }

        public bool AllowLabels { get; set; }

        public bool AllowTotal { get; set; }

        public bool AllowUseScalingFont { get; set; }

        public bool AllowBuySellVolumeField { get; set; }

        internal bool AllowCustomColoringManager { get; set; }

        public bool AllowMisc { get; set; }

        /// <summary>
        /// Virtual so a derived settings class can swap the localization key used for the Enabled
        /// switcher's caption.
        /// </summary>
        internal virtual string EnabledSettingItemText => StringsResources.ENABLED_SETTING_ITEM_TEXT;

        /// <summary>
        /// Constant setting-name strings grouped by area.
        /// </summary>
        public class SettingNames
        {
            public const string ENABLED = "Enabled";

            public const string POC_COLOR = "PocColor";

            public const string BORDER_LINE_OPTIONS = "BorderLineOptions";
            public const string POC_BORDER_LINE_OPTIONS = "MaxBorderLineOptions";

            //Visualization
            public const string VISUALIZATION_MODE = "VisualizationMode";
            public const string LABEL_POSITION = "LabelPosition";
            public const string WIDTH_OF_HISTOGRAM_PERCENT = "WidthOfHistogramPercent";
            public const string USE_SCALING_FONT = "UseScalingFont";

            //ValueArea
            public const string SHOW_VALUE_AREA_VIEW = "ShowValueAreaView";
            public const string VALUE_AREA_VIEW = "ValueAreaView";
            public const string VALUE_AREA_PERC = "ValueAreaPerc";
            public const string SHOW_VALUE_AREA_BORDERS = "ShowValueAreaBorders";
            public const string VALUE_AREA_VAH_LINE_OPTIONS = "ValueAreaVAHLineOptions";
            public const string VALUE_AREA_VAL_LINE_OPTIONS = "ValueAreaVALLineOptions";
            public const string HIGHTLIGHTMAXVALUE = "HighlightMaxValue";
            public const string HIGHTLIGHTMAXVALUE2 = "HighlightMaxValue2";
            public const string POC_COLOR2 = "PocColor2";
            public const string MAX_ALLOWED_DEVIATION_POC_PERCENT = "MaximumAllowedDeviationFromPOCPercent";
            public const string MIN_DEVIATION_POC_TICKS = "MinimumDeviationPOCTicks";
            public const string DRAW_VALUE_AREA_UNTIL_INTERSECTION = "DrawValueAreaUntilIntersection";
            public const string OUT_OF_VALUE_AREA_CUSTOM_COLORS = "OutOfValueAreaCustomColors";
            public const string OUT_OF_VALUE_AREA_COLORING_MODE = "OutOfValueAreaColoringMode";
            public const string SHOW_VA_RAYS = "ShowVARays";
        }

        /// <summary>
        /// Public entry with no misc settings; the internal overload takes a
        /// VolumeProfileMiscSettings that is then kept in step with Enabled and Field.
        /// </summary>
        public VolumeProfileContentSettings(int index) : this(index, null) { }

        internal VolumeProfileContentSettings(int index, VolumeProfileMiscSettings miscSettings)
        {
            // miscSettings and coloringManager must be assigned before Field below, because the
            // Field setter writes to both when the value changes.
            this.miscSettings = miscSettings;
            coloringManager = new();
            Index = index;
            Field = VolumeAnalysisField.Volume;
            LabelPosition = LabelPosition.Left;
            Position = HistogramPosition.Left;
            ValueAreaView = VolumeProfileValueAreaView.FullView;

            ColoringMode = VolumeProfileColoringMode.ByDataType;
            VisualizationMode = VolumeProfileVisualizationMode.Cluster;
            VisualizationFillType = VolumeProfileVisualizationFillType.Gradient;

            // Full width and no normalisation by default; the editor allows 5 to 100 per cent.
            WidthOfHistogramPercent = 100;
            IsRectangleNormalizedToWidthOfHistogramPercent = false;

            ShowValue = true;

            // Created before anything reads RawFont, since the Settings getter dereferences both
            // managers without a null check.
            valueFontManager = new();
            maxValueFontManager = new();

            // Assigning ValueAligment here also creates the initial StringFormat, which has no
            // other initializer.
            ValueAligment = NativeAlignment.Center;
            LabelOffset = 0f;
            UseScalingFont = true;
            ShowSideLine = true;

            ShowTotalInfo = false;
            HighlightPOCValue = true;
            HighlightPOCValue2 = false;

            ShowValueArea = true;
            ShowSideLine = false;
            // Default value area covers 70 per cent; the editor accepts 1 to 100.
            ValueAreaPerc = 70;

            ShowLabel = false;
            LabelPosition = LabelPosition.Right;

            DrawGrid = false;

            // Labels, buy/sell field types and the custom coloring manager are off unless a caller
            // enables them after construction.
            AllowValueSettings = true;
            AllowValueAlignment = true;
            AllowPositionSettings = true;
            AllowLabels = false;
            AllowTotal = true;
            AllowMisc = true;
            AllowUseScalingFont = true;
            AllowBuySellVolumeField = false;
            AllowCustomColoringManager = false;
            // Must run last: it assigns the theme colours and line options whose setters create
            // the pens, brushes and total font, all of which are null until this call. Later
            // ApplySettings calls may override these values.
            OnThemeChanged();
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // Each get builds a fresh list from the current property values, so edits to the
                // returned items change nothing until the list comes back through the setter or
                // ApplySettings.
                List<SettingItem> items = new();

                // Field choices for an unknown volume type; GetLocalizedSettings later swaps this
                // list for one built for a given volume type.
                List<SelectItem> fieldsGeneral = VolumeProfileUtils.GetLocalizedVAFieldTypes(SymbolVolumeType.Unknown, false, false, AllowBuySellVolumeField, false);

                // This item and the field selector carry
                // SettingItemValueChangingBehavior.AllSettings; they are also the only items whose
                // changes ApplySettings turns into reload flags.
                items.Add(new SettingItemBooleanSwitcher(StringsResources.ENABLED, Enabled)
                {
                    Text = loc._(EnabledSettingItemText),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.AllSettings
                });


                items.Add(new SettingItemSelectorLocalized(StringsResources.USER_DEFINED_DATA_TYPE, new(StringsResources.PRESELECTED, (int)Field),
                    fieldsGeneral)
                {
                    Text = loc._("LayerField"),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.AllSettings
                });

                items.Add(new SettingItemSelectorLocalized(StringsResources.VISUALIZATION_MODE, new(StringsResources.PRESELECTED, (int)VisualizationMode),
                    new List<SelectItem>()
                    {
                        new(VolumeProfileVisualizationMode.None.GetDescription(), (int)VolumeProfileVisualizationMode.None),
                        new(VolumeProfileVisualizationMode.Cluster.GetDescription(), (int)VolumeProfileVisualizationMode.Cluster),
                        new(VolumeProfileVisualizationMode.Histogram.GetDescription(), (int)VolumeProfileVisualizationMode.Histogram),
                    })
                {
                    Text = loc._("Mode"),
                });

                // Relation mode true drives visibility, so the width and position items appear
                // only while the visualization mode is Histogram; VISUALIZATION_MODE is named as
                // the parent item.
                SettingItemRelation srHistogram = GetSimpleRelation(() => VisualizationMode == VolumeProfileVisualizationMode.Histogram, true, StringsResources.VISUALIZATION_MODE);

                items.Add(new SettingItemInteger(StringsResources.WIDTH_OF_HISTOGRAM_PERCENT, WidthOfHistogramPercent)
                {
                    Text = loc._("WidthPercents"),
                    Maximum = 100,
                    Minimum = 5,
                    Increment = 1,
                    Relation = srHistogram,
                });

                items.Add(new SettingItemSelectorLocalized(StringsResources.VISUALIZATION_FILL_TYPE, new(StringsResources.PRESELECTED, (int)VisualizationFillType),
                    new List<SelectItem>()
                    {
                        new(VolumeProfileVisualizationFillType.Gradient.GetDescription(), (int)VolumeProfileVisualizationFillType.Gradient),
                        new(VolumeProfileVisualizationFillType.Solid.GetDescription(), (int)VolumeProfileVisualizationFillType.Solid),
                    })
                {
                    Text = loc._("Filling"),
                });

                // Only Right and Left are offered, and the selector shares srHistogram, so it is
                // visible only in Histogram mode.
                if (AllowPositionSettings)
                {
                    items.Add(new SettingItemSelectorLocalized(StringsResources.USER_DEFINED_MISC_POSITION, new(StringsResources.PRESELECTED, (int)Position),
                        new List<SelectItem>()
                        {
                           new(StringsResources.RIGHT, (int)HistogramPosition.Right),
                           new(StringsResources.LEFT, (int)HistogramPosition.Left),
                        })
                    {
                        Text = loc._("Position"),
                        Relation = srHistogram,
                    });
                }

                // The label selector is created only when AllowLabels is set, which the
                // constructor leaves false.
                if (AllowLabels)
                {
                    items.Add(new SettingItemSelectorLocalized(StringsResources.USER_DEFINED_MISC_LABEL, new(StringsResources.PRESELECTED, (int)LabelPosition),
                        new List<SelectItem>()
                        {
                            new(StringsResources.NONE, (int)LabelPosition.None),
                            new(StringsResources.LEFT, (int)LabelPosition.Left),
                            new(StringsResources.RIGHT, (int)LabelPosition.Right),
                        })
                    {
                        Text = loc._("LabelPosition"),
                    });
                }

                if (AllowUseScalingFont)
                {
                    items.Add(new SettingItemBoolean(StringsResources.USER_DEFINED_MISC_SCALING_FONT, UseScalingFont)
                    {
                        Text = loc._("ScaleValuesToFullSize"),
                    });
                }

                SettingItemSeparatorGroup gen = new(StringsResources.USER_DEFINED_MISC_COLORING, 300);

                // The entry shown as None maps to Abbreviate, so choosing None stores
                // VolumeProfileColoringMode.Abbreviate; the Custom entry is appended only when the
                // coloring manager is allowed.
                List<SelectItem> coloringModes = new()
                    {
                        new(loc._(StringsResources.NONE), (int)VolumeProfileColoringMode.Abbreviate),
                        new(loc._("ByVolume"), (int)VolumeProfileColoringMode.ByVolume),
                        new(loc._("ByTrades"), (int)VolumeProfileColoringMode.ByTrades),
                        new(loc._("ByDelta"), (int)VolumeProfileColoringMode.ByDelta),
                        new(loc._("ByDataType"), (int)VolumeProfileColoringMode.ByDataType),
                    };
                if (AllowCustomColoringManager)
                {
                    coloringModes.Add(new(loc._("Custom"), (int)VolumeProfileColoringMode.Custom));
                }

                items.Add(new SettingItemSelectorLocalized(StringsResources.COLORING_MODE, new(StringsResources.PRESELECTED, (int)ColoringMode),
                    coloringModes)
                {
                    Text = loc._("ColoringMode"),
                    SeparatorGroup = gen,
                });

                // A parent key with a null value list; Impl4 decides visibility on its own,
                // showing the abbreviate-filter option only while ColoringMode is Custom.
                SettingItemRelation srColoring = new(new Dictionary<string, IEnumerable<object>>
                { [StringsResources.COLORING_MODE] = null }, Impl4);

                items.Add(new SettingItemBoolean(StringsResources.APPLY_COLORING_FILTERS_FOR_ABBREVIATE_VALUES, ApplyColoringFiltersForAbbreviateValues)
                {
                    Text = loc._("ApplyColoringFiltersForAbbreviateValues"),
                    Relation = srColoring,
                    SeparatorGroup = gen,
                });

                // Both the coloring mode and the data type are named as parents because Impl needs
                // both to decide which of the volume, trade and delta colour items to show.
                SettingItemRelation relCol = new(new Dictionary<string, IEnumerable<object>>
                {
                    [StringsResources.COLORING_MODE] = null,
                    [StringsResources.USER_DEFINED_DATA_TYPE] = null
                }, Impl);

                items.Add(new SettingItemColor(StringsResources.VOLUME_COLOR, VolumeColor)
                {
                    Text = loc._("ColorVolume"),
                    ColorText = loc._(StringsResources.BACKGROUND),
                    Relation = relCol,
                    SeparatorGroup = gen,
                });
                items.Add(new SettingItemColor(StringsResources.TRADE_COLOR, TradeColor)
                {
                    Text = loc._("ColorTrade"),
                    ColorText = loc._(StringsResources.BACKGROUND),
                    Relation = relCol,
                    SeparatorGroup = gen,
                });
                items.Add(new SettingItemPairColor(StringsResources.DELTA_COLOR, new(DeltaPositiveColor, DeltaNegativeColor,
                    loc._("Positive"), loc._("Negative")))
                {
                    Text = loc._("ColorDelta"),
                    Relation = relCol,
                    SeparatorGroup = gen,
                });
                items.Add(new SettingItemLineOptions(StringsResources.BORDER_LINE_OPTIONS, BorderLineOptions)
                {
                    Text = loc._("CellBorderStyle"),
                    SeparatorGroup = gen,
                });

                // The toggler's state becomes UseCustomMaxValue on apply; the item is hidden for
                // Abbreviate and Custom coloring and shown for every other mode.
                items.Add(new SettingItemDouble(StringsResources.USE_CUSTOM_MAXIMUM_VALUE, CustomMaxValue)
                {
                    Text = loc._("MaximumValue"),
                    UseEnabilityToggler = true,
                    Enabled = UseCustomMaxValue,
                    Relation = GetSimpleRelation(() => ColoringMode != VolumeProfileColoringMode.Abbreviate && ColoringMode != VolumeProfileColoringMode.Custom,
                        true, StringsResources.COLORING_MODE),
                    SeparatorGroup = gen,
                });

                if (AllowCustomColoringManager)
                {
                    // rel0 uses Impl3 and shows its items only for a DeltaGroup field under Custom
                    // coloring; rel1 uses Impl2 and shows its items only for a non-delta field
                    // under Custom. The coloring manager receives both plus srColoring and the
                    // coloring group.
                    SettingItemRelation rel0 = new(new Dictionary<string, IEnumerable<object>>
                    {
                        [StringsResources.COLORING_MODE] = null,
                        [StringsResources.USER_DEFINED_DATA_TYPE] = null,
                    }, Impl3);
                    SettingItemRelation rel1 = new(new Dictionary<string, IEnumerable<object>>
                    {
                        [StringsResources.COLORING_MODE] = null,
                        [StringsResources.USER_DEFINED_DATA_TYPE] = null,
                    }, Impl2);
                    items.AddRange(coloringManager.CreateSettings(rel1, rel0, srColoring, gen));
                }

                if (AllowValueSettings)
                {
                    var gen1 = new SettingItemSeparatorGroup("Value", 301)
                        { ItemsEnabilitySettingName = StringsResources.USER_DEFINED_DATA_VALUE_SHOW };
                    // Mode false drives enability, so the font, alignment and colour items stay
                    // visible but are disabled while ShowValue is off.
                    SettingItemRelation srGen1 = GetSimpleRelation(() => ShowValue, false, StringsResources.USER_DEFINED_DATA_VALUE_SHOW);
                    items.Add(new SettingItemBoolean(StringsResources.USER_DEFINED_DATA_VALUE_SHOW, ShowValue)
                    {
                        Text = loc._("ShowValue"),
                        SeparatorGroup = gen1,
                    });

                    // Carries the manager's RawFont; applying writes the chosen font back into the
                    // same manager.
                    items.Add(new SettingItemFont(StringsResources.VALUE_FONT, valueFontManager.RawFont)
                    {
                        Text = loc._("Font"),
                        Relation = srGen1,
                        SeparatorGroup = gen1,
                    });

                    if (AllowValueAlignment)
                    {
                        items.Add(new SettingItemAlignment(StringsResources.VALUE_ALIGNMENT, ValueAligment)
                        {
                            Text = loc._("Alignment"),
                            Relation = srGen1,
                            SeparatorGroup = gen1,
                        });
                    }

                    items.Add(new SettingItemColor(StringsResources.VALUE_COLOR, ValueFontColor)
                    {
                        Text = loc._("Color"),
                        Relation = srGen1,
                        SeparatorGroup = gen1,
                    });
                }

                SettingItemSeparatorGroup generalPOC = new("POC", 302)
                {
                    ItemsEnabilitySettingName = StringsResources.HIGHTLIGHTMAXVALUE
                };
                items.Add(new SettingItemBoolean(StringsResources.HIGHTLIGHTMAXVALUE, HighlightPOCValue)
                {
                    Text = loc._("Highlight"),
                    SeparatorGroup = generalPOC,
                });

                // srPOC disables, rather than hides, the POC font and border items while
                // highlighting is off; the POC colour pair has no relation and stays editable.
                SettingItemRelation srPOC = GetSimpleRelation(() => HighlightPOCValue, false, StringsResources.HIGHTLIGHTMAXVALUE);

                items.Add(new SettingItemFont(StringsResources.MAX_VALUE_FONT, maxValueFontManager.RawFont)
                {
                    Text = loc._("Font"),
                    SeparatorGroup = generalPOC,
                    Relation = srPOC
                });
                // An empty colour coming back from this pair turns the matching highlight flag off
                // through the POCTextColor and POCBackColor setters.
                items.Add(new SettingItemPairColor(StringsResources.POC_COLOR, new(POCTextColor, POCBackColor, loc._(StringsResources.TEXT),
                    loc._(StringsResources.BACKGROUND)))
                {
                    Text = loc._("Color"),
                    WithCheckBox = false,
                    AllowDisableColor1 = true,
                    AllowDisableColor2 = true,
                    SeparatorGroup = generalPOC
                });
                items.Add(new SettingItemLineOptions(StringsResources.POC_BORDER_LINE_OPTIONS, POCBorderLineOptions)
                {
                    Text = loc._("CellBorderStyle"),
                    Relation = srPOC,
                    SeparatorGroup = generalPOC
                });

                // The misc settings receive srPOC and the POC group so their items can follow the
                // same highlight switch; they come back nested in an OTHER group, which
                // ApplySettings unpacks.
                if (miscSettings != null)
                {
                    items.Add(new SettingItemGroup(StringsResources.OTHER, miscSettings.CreateSettings(srPOC, generalPOC)));
                }

                SettingItemSeparatorGroup generalPOC2 = new("DynamicalPOCSearch", 303)
                {
                    ItemsEnabilitySettingName = StringsResources.HIGHTLIGHTMAXVALUE2,
                };
                // Same pattern for the dynamic POC block: every item except the switch and the
                // colour pair is disabled while HighlightPOCValue2 is false.
                SettingItemRelation srPOC2 = GetSimpleRelation(() => HighlightPOCValue2, false, StringsResources.HIGHTLIGHTMAXVALUE2);

                items.Add(new SettingItemBoolean(StringsResources.HIGHTLIGHTMAXVALUE2, HighlightPOCValue2)
                {
                    Text = loc._("AllowDynamicalCalculations"),
                    SeparatorGroup = generalPOC2
                });
                items.Add(new SettingItemPairColor(StringsResources.POC_COLOR2, new(POCTextColor2, POCBackColor2, loc._(StringsResources.TEXT),
                    loc._(StringsResources.BACKGROUND)))
                {
                    Text = loc._("Color"),
                    WithCheckBox = false,
                    AllowDisableColor1 = true,
                    AllowDisableColor2 = true,
                    SeparatorGroup = generalPOC2
                });
                items.Add(new SettingItemLineOptions(StringsResources.POC_BORDER_LINE_OPTIONS2, POCBorderLineOptions2)
                {
                    Text = loc._("CellBorderStyle"),
                    Relation = srPOC2,
                    SeparatorGroup = generalPOC2
                });

                // The percentage is bounded to 0 through 100; the tick count has only a lower
                // bound of 1, matching the field default.
                items.Add(new SettingItemInteger(StringsResources.MAX_ALLOWED_DEVIATION_POC_PERCENT, MaximumAllowedDeviationFromPOCPercent)
                {
                    Text = loc._("MaximumAllowedDistancePOC"),
                    Minimum = 0,
                    Maximum = 100,
                    Relation = srPOC2,
                    SeparatorGroup = generalPOC2
                });
                items.Add(new SettingItemInteger(StringsResources.MIN_DEVIATION_POC_TICKS, MinimumDeviationPOCTicks)
                {
                    Text = loc._("MinimumPOCShiftInTicks"),
                    Minimum = 1,
                    Relation = srPOC2,
                    SeparatorGroup = generalPOC2
                });

                SettingItemSeparatorGroup genVArea = new("ValueArea", 304)
                {
                    ItemsEnabilitySettingName = StringsResources.USER_DEFINED_VALUEAREA
                };

                items.Add(new SettingItemBoolean(StringsResources.USER_DEFINED_VALUEAREA, ShowValueArea)
                {
                    Text = loc._("AllowValueAreaCalculations"),
                    SeparatorGroup = genVArea,
                });

                var valueAreaTypes = new List<SelectItem>()
                {
                    new(loc._(VolumeProfileValueAreaView.BordersOnly.GetDescription()), (int)VolumeProfileValueAreaView.BordersOnly),
                    new(loc._(VolumeProfileValueAreaView.AreaOnly.GetDescription()), (int)VolumeProfileValueAreaView.AreaOnly),
                    new(loc._(VolumeProfileValueAreaView.FullView.GetDescription()), (int)VolumeProfileValueAreaView.FullView)
                };
                // simpleRelVA lists true for the value-area switch; simpleRelVALine lists the
                // AreaOnly and FullView selector entries and governs the out-of-area colour mode
                // item.
                SettingItemRelationVisibility simpleRelVA = new(StringsResources.USER_DEFINED_VALUEAREA, [true]);
                SettingItemRelationVisibility simpleRelVALine = new(StringsResources.USER_DEFINED_VALUEAREA_SELECTOR,
                    [valueAreaTypes[1], valueAreaTypes[2]]);

                items.Add(new SettingItemSelectorLocalized(StringsResources.USER_DEFINED_VALUEAREA_SELECTOR,
                    new(StringsResources.PRESELECTED, (int)ValueAreaView), valueAreaTypes)
                {
                    Text = loc._("ValueAreaOptions"),
                    SeparatorGroup = genVArea,
                });

                // Whole-number steps from 1 to 100, shown only while value area calculations are
                // switched on.
                items.Add(new SettingItemDouble(StringsResources.USER_DEFINED_VALENCE_VPOS, ValueAreaPerc)
                {
                    Minimum = 1,
                    Maximum = 100,
                    Increment = 1,
                    Text = loc._("ValueAreaPercent"),
                    Relation = simpleRelVA,
                    SeparatorGroup = genVArea,
                });

                // The VAH and VAL line items depend on two relations at once: the value-area
                // switch and a selector filter built from every listed view whose value is not 1.
                var simpleRelSpecialLines = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    simpleRelVA,
                    new SettingItemRelationVisibility(StringsResources.USER_DEFINED_VALUEAREA_SELECTOR,
                        valueAreaTypes.Where(o => !o.Value.Equals(1)).ToArray())
                });

                items.Add(new SettingItemLineOptions(StringsResources.VALUE_AREA_VAH_LINE_OPTIONS, ValueAreaVAHLineOptions)
                {
                    Text = loc._("VAHLineOptions"),
                    Relation = simpleRelSpecialLines,
                    SeparatorGroup = genVArea,
                });

                items.Add(new SettingItemLineOptions(StringsResources.VALUE_AREA_VAL_LINE_OPTIONS, ValueAreaVALLineOptions)
                {
                    Text = loc._("VALLineOptions"),
                    Relation = simpleRelSpecialLines,
                    SeparatorGroup = genVArea,
                });

                var coloringVariants = new List<SelectItem>()
                {
                    new(StringsResources.NONE, (int)VolumeProfileOutOfValueAreaColoringMode.Shadow),
                    new("Original", (int)VolumeProfileOutOfValueAreaColoringMode.Original),
                    new("Custom", (int)VolumeProfileOutOfValueAreaColoringMode.Custom),
                };

                // The preselected entry is looked up from the stored mode, so the current mode is
                // shown as None, Original or Custom.
                items.Add(new SettingItemSelectorLocalized(StringsResources.OUT_OF_VALUE_AREA_COLORING_MODE,
                    coloringVariants.GetItemByValue((int)OutOfValueAreaColoringMode), coloringVariants)
                {
                    Text = loc._("ColorMode"),
                    Relation = simpleRelVALine,
                    SeparatorGroup = genVArea,
                });

                var customColoringRel = new SettingItemRelationVisibility(StringsResources.OUT_OF_VALUE_AREA_COLORING_MODE, [valueAreaTypes[2]]);
                // The two colours come from the ColorResource objects, and ApplySettings writes
                // them back into those same objects.
                items.Add(new SettingItemPairColor(StringsResources.OUT_OF_VALUE_AREA_CUSTOM_COLORS, new(OutOfValueAreaCustomTextColor.Color,
                    OutOfValueAreaCustomBackColor.Color, StringsResources.TEXT, StringsResources.BACKGROUND))
                {
                    Text = loc._("Color"),
                    Relation = customColoringRel,
                    SeparatorGroup = genVArea,
                });

                if (AllowTotal)
                {
                    SettingItemSeparatorGroup genTotal = new("Total", 305)
                    {
                        ItemsEnabilitySettingName = StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO,
                    };
                    items.Add(new SettingItemBooleanSwitcher(StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO, ShowTotalInfo)
                    {
                        Text = loc._("ShowTotalVolumeInfo"),
                        SeparatorGroup = genTotal,
                    });

                    // srTotals disables the name and font items while totals are off; the colour
                    // pairs below use visibility relations keyed on the data type instead.
                    SettingItemRelation srTotals = GetSimpleRelation(() => ShowTotalInfo, false,
                        StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO);
                    items.Add(new SettingItemBoolean(StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO_NAME, ShowDataTypeLabel)
                    {
                        Text = loc._("ShowValueName"),
                        Relation = srTotals,
                        SeparatorGroup = genTotal,
                    });

                    items.Add(new SettingItemFont(StringsResources.TOTAL_FONT, TotalFont)
                    {
                        Text = loc._("Font"),
                        Relation = srTotals,
                        SeparatorGroup = genTotal,
                    });

                    // General total colours are shown for every field except Delta and
                    // AskBidSpread, and those two get the positive and negative pairs below, so
                    // for any field exactly one of the two colour sets is visible.
                    items.Add(new SettingItemPairColor(StringsResources.COLOR, new(TotalFontColor, TotalBackColor,
                        StringsResources.TEXT, StringsResources.BACKGROUND))
                    {
                        Text = loc._("TextTotal"),
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = GetSimpleRelation(() => Field != VolumeAnalysisField.Delta && Field != VolumeAnalysisField.AskBidSpread,
                            true, StringsResources.USER_DEFINED_DATA_TYPE),
                        SeparatorGroup = genTotal,
                    });

                    SettingItemRelation additionalCellRel = GetSimpleRelation(() => Field == VolumeAnalysisField.Delta || Field == VolumeAnalysisField.AskBidSpread,
                        true, StringsResources.USER_DEFINED_DATA_TYPE);
                    items.Add(new SettingItemPairColor(StringsResources.POSITIVE_COLOR, new(TotalPositiveFontColor, TotalPositiveBackColor,
                        StringsResources.TEXT, StringsResources.BACKGROUND))
                    {
                        Text = loc._("Positive"),
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = additionalCellRel,
                        SeparatorGroup = genTotal,
                    });
                    items.Add(new SettingItemPairColor(StringsResources.NEGATIVE_COLOR, new(TotalNegativeFontColor, TotalNegativeBackColor,
                        StringsResources.TEXT, StringsResources.BACKGROUND))
                    {
                        Text = loc._("Negative"),
                        AllowDisableColor1 = true,
                        AllowDisableColor2 = true,
                        Relation = additionalCellRel,
                        SeparatorGroup = genTotal,
                    });
                }

                if (AllowMisc)
                {
                    SettingItemSeparatorGroup genMisc = new SettingItemSeparatorGroup("Drawing", 306);
                    // Grid colour, style, width and on/off state travel in one LineOptions item
                    // whose checkbox holds DrawGrid; ApplySettings splits it back into the four
                    // properties.
                    items.Add(new SettingItemLineOptions(StringsResources.GRID_LINE_OPTIONS, new()
                    {
                        Color = GridColor,
                        LineStyle = GridStyle,
                        Width = GridWidth,
                        WithCheckBox = true,
                        Enabled = DrawGrid
                    })
                    {
                        Text = loc._("Grid"),
                        SeparatorGroup = genMisc,
                    });
                    items.Add(new SettingItemBoolean(StringsResources.SHOW_SIDE_LINE, ShowSideLine)
                    {
                        Text = loc._("ShowSideLine"),
                        SeparatorGroup = genMisc,
                    });
                }

                return items;
            }
            set
            {
                // Assigning through the property discards the three reload flags; callers that
                // must know whether sessions, painting variables or the chart need refreshing call
                // ApplySettings directly.
                bool _reloadSessions = false;
                bool _reconfigurePaintingVariablesForNewSettings = false;
                bool _reloadChart = false;

                ApplySettings(value, ref _reloadSessions,
                    ref _reconfigurePaintingVariablesForNewSettings, ref _reloadChart);
            }
        }

        /// <summary>
        /// Items are looked up by name, so any subset of the list can be applied and missing items
        /// leave their properties unchanged. The ref flags are only raised here, never cleared, so
        /// a caller can collect them over several calls; Enabled, Field, the misc settings and the
        /// coloring manager are the sources that raise them.
        /// </summary>
        internal void ApplySettings(IList<SettingItem> value, ref bool _reloadSessions,
                ref bool _reconfigurePaintingVariablesForNewSettings, ref bool _reloadChart)
        {
            SettingsHolder holder = new(value);

            if (holder.TryGetValue(StringsResources.ENABLED, out var itemEnabled))
            {
                bool newEnabled = (bool)itemEnabled.Value;
                if (Enabled != newEnabled)
                {
                    Enabled = newEnabled;
                    // A change counts toward reloading only when it came from user input; the same
                    // change made programmatically updates the property without raising any flag.
                    _reloadSessions |= itemEnabled.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    _reconfigurePaintingVariablesForNewSettings |= itemEnabled.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    _reloadChart |= itemEnabled.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                }
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_DATA_TYPE, out var itemField))
            {
                // Selector values are SelectItem objects whose Value holds a boxed int, hence the
                // cast to int before the enum; a boxed value of another type would throw when
                // unboxed.
                var newField = (VolumeAnalysisField)(int)((SelectItem)itemField.Value).Value;
                if (newField != Field)
                {
                    Field = newField;
                    _reloadSessions |= itemField.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    _reconfigurePaintingVariablesForNewSettings |= itemField.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    _reloadChart |= itemField.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                }
            }

            if (holder.TryGetValue(StringsResources.VISUALIZATION_MODE, out var itemVisualizationMode))
            {
                VisualizationMode = (VolumeProfileVisualizationMode)(int)((SelectItem)itemVisualizationMode.Value).Value;
            }

            if (holder.TryGetValue(StringsResources.VISUALIZATION_FILL_TYPE, out var itemVisualizationFillType))
            {
                VisualizationFillType = (VolumeProfileVisualizationFillType)(int)((SelectItem)itemVisualizationFillType.Value).Value;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_MISC_POSITION, out var itemPosition))
            {
                Position = (HistogramPosition)(int)((SelectItem)itemPosition.Value).Value;
            }

            if (holder.TryGetValue(StringsResources.WIDTH_OF_HISTOGRAM_PERCENT, out var itemWidthOfHistogramPercent))
            {
                WidthOfHistogramPercent = (int)itemWidthOfHistogramPercent.Value;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_MISC_LABEL, out var itemLabelPosition))
            {
                LabelPosition = (LabelPosition)(int)((SelectItem)itemLabelPosition.Value).Value;
            }

            if (holder.TryGetValue(StringsResources.COLORING_MODE, out var itemColoringMode))
            {
                ColoringMode = (VolumeProfileColoringMode)(int)((SelectItem)itemColoringMode.Value).Value;
            }

            // itemEnabled is reused as a scratch variable for several later lookups.
            if (holder.TryGetValue(StringsResources.APPLY_COLORING_FILTERS_FOR_ABBREVIATE_VALUES, out itemEnabled))
            {
                ApplyColoringFiltersForAbbreviateValues = (bool)itemEnabled.Value;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_VALUEAREA, out var itemShowVA))
            {
                ShowValueArea = (bool)itemShowVA.Value;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_VALUEAREA_SELECTOR, out var itemVAType))
            {
                ValueAreaView = (VolumeProfileValueAreaView)(int)((SelectItem)itemVAType.Value).Value;
            }

            if (holder.TryGetValue(StringsResources.OUT_OF_VALUE_AREA_COLORING_MODE, out var itemVAMode))
            {
                OutOfValueAreaColoringMode = (VolumeProfileOutOfValueAreaColoringMode)(int)((SelectItem)itemVAMode.Value).Value;
            }

            // Looked up with GetItemByName and a type test rather than the holder, so an item of
            // another type under this name is ignored; the colours are copied into the existing
            // ColorResource objects.
            if (SettingItemExtensions.GetItemByName(value, StringsResources.OUT_OF_VALUE_AREA_CUSTOM_COLORS) is SettingItemPairColor itemCOLBack)
            {
                OutOfValueAreaCustomTextColor.Color = ((PairColor)itemCOLBack.Value).Color1;
                OutOfValueAreaCustomBackColor.Color = ((PairColor)itemCOLBack.Value).Color2;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO, out var itemShowTotalInfo))
            {
                ShowTotalInfo = (bool)itemShowTotalInfo.Value;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_DATA_VALUE_SHOW_TOTALINFO_NAME, out var showDataTypeLabel))
            {
                ShowDataTypeLabel = (bool)showDataTypeLabel.Value;
            }

            if (holder.TryGetValue(StringsResources.TOTAL_FONT, out var totalFont))
            {
                TotalFont = (Font)totalFont.Value;
            }

            // COLOR, POSITIVE_COLOR and NEGATIVE_COLOR each carry a text and background pair, and
            // a non-empty colour switches on the matching custom flag. Example: an empty text
            // colour with a red background gives UseCustomTotalFontColor false and
            // UseCustomTotalBackColor true.
            if (holder.TryGetValue(StringsResources.COLOR, out itemEnabled))
            {
                if (itemEnabled is SettingItemPairColor itemPC)
                {
                    var totalColors = (PairColor)itemPC.Value;
                    TotalFontColor = totalColors.Color1;
                    TotalBackColor = totalColors.Color2;
                    UseCustomTotalFontColor = TotalFontColor != Color.Empty;
                    UseCustomTotalBackColor = TotalBackColor != Color.Empty;
                }
            }

            if (holder.TryGetValue(StringsResources.POSITIVE_COLOR, out itemEnabled))
            {
                if (itemEnabled is SettingItemPairColor itemPC)
                {
                    var totalColors = (PairColor)itemPC.Value;
                    TotalPositiveFontColor = totalColors.Color1;
                    TotalPositiveBackColor = totalColors.Color2;
                    UseCustomPositiveTotalFontColor = TotalPositiveFontColor != Color.Empty;
                    UseCustomPositiveTotalBackColor = TotalPositiveBackColor != Color.Empty;
                }
            }

            if (holder.TryGetValue(StringsResources.NEGATIVE_COLOR, out itemEnabled))
            {
                if (itemEnabled is SettingItemPairColor itemPC)
                {
                    var totalColors = (PairColor)itemPC.Value;
                    TotalNegativeFontColor = totalColors.Color1;
                    TotalNegativeBackColor = totalColors.Color2;
                    UseCustomNegativeTotalFontColor = TotalNegativeFontColor != Color.Empty;
                    UseCustomNegativeTotalBackColor = TotalNegativeBackColor != Color.Empty;
                }
            }

            // Delta colours arrive as one pair: Color1 is the positive colour and Color2 the
            // negative one.
            if (holder.TryGetValue(StringsResources.DELTA_COLOR, out var itemColor))
            {
                PairColor clr = (PairColor)itemColor.Value;
                DeltaPositiveColor = clr.Color1;
                DeltaNegativeColor = clr.Color2;
            }

            if (holder.TryGetValue(StringsResources.HIGHTLIGHTMAXVALUE, out var HighlightCursorValue))
            {
                HighlightPOCValue = (bool)HighlightCursorValue.Value;
            }

            if (holder.TryGetValue(StringsResources.POC_COLOR, out itemEnabled))
            {
                if (itemEnabled is SettingItemPairColor itemPC)
                {
                    var POCColors = (PairColor)itemPC.Value;
                    // Assigning through the setters also recomputes the POC highlight flags from
                    // whether each colour is empty.
                    POCTextColor = POCColors.Color1;
                    POCBackColor = POCColors.Color2;
                }
            }

            if (holder.TryGetValue(StringsResources.BORDER_LINE_OPTIONS, out var BORDER_LINE_OPTIONS))
            {
                BorderLineOptions = (LineOptions)BORDER_LINE_OPTIONS.Value;
            }

            if (holder.TryGetValue(StringsResources.POC_BORDER_LINE_OPTIONS, out var POC_BORDER_LINE_OPTIONS))
            {
                POCBorderLineOptions = (LineOptions)POC_BORDER_LINE_OPTIONS.Value;
            }
            if (holder.TryGetValue(StringsResources.POC_BORDER_LINE_OPTIONS2, out var POC_BORDER_LINE_OPTIONS2))
            {
                POCBorderLineOptions2 = (LineOptions)POC_BORDER_LINE_OPTIONS2.Value;
            }
            if (holder.TryGetValue(StringsResources.HIGHTLIGHTMAXVALUE2, out var HighlightCursorValue2))
            {
                HighlightPOCValue2 = (bool)HighlightCursorValue2.Value;
            }

            if (holder.TryGetValue(StringsResources.POC_COLOR2, out itemEnabled))
            {
                if (itemEnabled is SettingItemPairColor itemPC)
                {
                    var POCColors = (PairColor)itemPC.Value;
                    POCTextColor2 = POCColors.Color1;
                    POCBackColor2 = POCColors.Color2;
                }
            }

            if (holder.TryGetValue(StringsResources.MAX_ALLOWED_DEVIATION_POC_PERCENT, out var maxDeviationItem))
            {
                MaximumAllowedDeviationFromPOCPercent = (int)maxDeviationItem.Value;
            }

            if (holder.TryGetValue(StringsResources.MIN_DEVIATION_POC_TICKS, out var minDeviationItem))
            {
                MinimumDeviationPOCTicks = (int)minDeviationItem.Value;
            }

            if (holder.TryGetValue(StringsResources.VOLUME_COLOR, out var itemVol))
            {
                VolumeColor = (Color)itemVol.Value;
            }

            if (holder.TryGetValue(StringsResources.TRADE_COLOR, out var itemTrd))
            {
                TradeColor = (Color)itemTrd.Value;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_DATA_VALUE_SHOW, out var itemVIsible))
            {
                ShowValue = (bool)itemVIsible.Value;
            }

            // Scaling font is read only when the option is allowed, matching the getter, which
            // creates the item only in that case.
            if (AllowUseScalingFont && holder.TryGetValue(StringsResources.USER_DEFINED_MISC_SCALING_FONT, out var itemVIsible1))
            {
                UseScalingFont = (bool)itemVIsible1.Value;
            }

            // The chosen fonts replace the managers' RawFont; the manager objects themselves are
            // kept.
            if (holder.TryGetValue(StringsResources.VALUE_FONT, out var ValueFontManager))
            {
                valueFontManager.RawFont = (Font)ValueFontManager.Value;
            }

            if (holder.TryGetValue(StringsResources.MAX_VALUE_FONT, out var ValueFontManager2))
            {
                maxValueFontManager.RawFont = (Font)ValueFontManager2.Value;
            }

            if (holder.TryGetValue(StringsResources.VALUE_ALIGNMENT, out var itemAlignment))
            {
                ValueAligment = (NativeAlignment)itemAlignment.Value;
            }

            if (holder.TryGetValue(StringsResources.VALUE_COLOR, out var FontColor))
            {
                ValueFontColor = (Color)FontColor.Value;
            }

            if (holder.TryGetValue(StringsResources.OTHER, out var misc))
            {
                // The misc group is handed its own nested item list and may raise the chart reload
                // flag.
                if (misc is SettingItemGroup misc1 && miscSettings != null)
                    miscSettings?.ApplySettings((IList<SettingItem>)misc1.Value, ref _reloadChart);
            }

            if (holder.TryGetValue(StringsResources.USE_CUSTOM_MAXIMUM_VALUE, out var item))
            {
                // The custom maximum and its toggler arrive together in one item.
                CustomMaxValue = (double)item.Value;
                UseCustomMaxValue = item.Enabled;
            }

            if (holder.TryGetValue(StringsResources.USER_DEFINED_VALENCE_VPOS, out var item1))
            {
                ValueAreaPerc = (double)item1.Value;
            }

            // Matched by name and type like the out-of-area colours, so only
            // SettingItemLineOptions items set the VAH and VAL options and rebuild their pens and
            // brushes.
            if (SettingItemExtensions.GetItemByName(value, StringsResources.VALUE_AREA_VAH_LINE_OPTIONS) is SettingItemLineOptions itemCOL)
            {
                ValueAreaVAHLineOptions = (LineOptions)itemCOL.Value;
            }

            if (SettingItemExtensions.GetItemByName(value, StringsResources.VALUE_AREA_VAL_LINE_OPTIONS) is SettingItemLineOptions itemCOL1)
            {
                ValueAreaVALLineOptions = (LineOptions)itemCOL1.Value;
            }

            // Grid and side-line items are read only when AllowMisc is on, mirroring the getter.
            if (AllowMisc)
            {
                if (holder.TryGetValue(StringsResources.GRID_LINE_OPTIONS, out var gridCfg))
                {
                    var lo = (LineOptions)gridCfg.Value;
                    // Assigning colour, style and width in turn rebuilds gridPen three times; the
                    // final pen carries all three new values.
                    GridColor = lo.Color;
                    GridStyle = lo.LineStyle;
                    GridWidth = lo.Width;
                    DrawGrid = lo.Enabled;
                }

                if (holder.TryGetValue(StringsResources.SHOW_SIDE_LINE, out var item2))
                {
                    ShowSideLine = (bool)item2.Value;
                }
            }

            if (AllowCustomColoringManager)
            {
                // Custom coloring settings are applied last; rr reports whether painting variables
                // must be reconfigured and is merged into the caller's flag.
                coloringManager.ApplySettings(value, out bool rr);
                _reconfigurePaintingVariablesForNewSettings |= rr;
            }
        }

        /// <summary>
        /// Builds a relation that re-evaluates func for the dependent item: mode true shows or
        /// hides it, mode false enables or disables it. The relation returns true only when it
        /// changed that state. Duplicate parent names are dropped by TryAdd, and a null func counts
        /// as false.
        /// </summary>
        private SettingItemRelation GetSimpleRelation(Func<bool> func, bool mode, params string[] parentsSettingsNames)
        {
            Dictionary<string, IEnumerable<object>> names = new();
            foreach (var name in parentsSettingsNames)
            {
                // Each parent maps to a null value list; the outcome comes from func, not from
                // matching listed values.
                names.TryAdd(name, null);
            }
            return new(names, o =>
            {
                bool impl = false;
                try
                {
                    bool settingEnabled = func?.Invoke() ?? false;

                    if (mode)
                    {
                        impl = o.DependentItem.Visible != settingEnabled;
                        o.DependentItem.Visible = settingEnabled;
                    }
                    else
                    {
                        impl = o.DependentItem.Enabled != settingEnabled;
                        o.DependentItem.Enabled = settingEnabled;
                    }
                    // Update runs whenever the condition holds, even if the state did not change.
                    if (settingEnabled)
                    {
                        o.DependentItem.Update();
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and the relation returns whatever impl held at that
                    // point.
                    BusinessLayer.Core.Instance.Loggers.Log(ex);
                }
                return impl;
            });
        }

        /// <summary>
        /// Decides visibility of the three colour items by the dependent item's name. An item is
        /// shown when its own coloring mode is chosen, or when ByDataType is chosen and Field
        /// belongs to the matching group. Example: ByDelta shows the delta pair and hides the
        /// volume and trade colours whatever the field is.
        /// </summary>
        private bool Impl(SettingItemRelationParameters parameters)
        {
            bool impl = false;
            try
            {
                bool enabled = false;
                switch (parameters.DependentItem.Name)
                {
                    case StringsResources.VOLUME_COLOR:
                        enabled = ColoringMode == VolumeProfileColoringMode.ByVolume ||
                            (ColoringMode == VolumeProfileColoringMode.ByDataType && VolumeProfileUtils.VolumeGroup.Contains(Field));
                        break;
                    case StringsResources.TRADE_COLOR:
                        enabled = ColoringMode == VolumeProfileColoringMode.ByTrades ||
                            (ColoringMode == VolumeProfileColoringMode.ByDataType && VolumeProfileUtils.TradeGroup.Contains(Field));
                        break;
                    case StringsResources.DELTA_COLOR:
                        enabled = ColoringMode == VolumeProfileColoringMode.ByDelta ||
                            (ColoringMode == VolumeProfileColoringMode.ByDataType && VolumeProfileUtils.DeltaGroup.Contains(Field));
                        break;
                    default:
                        // Items this relation does not know are left untouched and reported as
                        // unchanged.
                        return false;
                }
                // Returns true only when visibility actually flipped.
                impl = parameters.DependentItem.Visible != enabled;
                parameters.DependentItem.Visible = enabled;
                if (enabled)
                {
                    parameters.DependentItem.Update();
                }
            }
            catch
            {
            }
            return impl;
        }

        /// <summary>
        /// Shows an item only under Custom coloring with a field outside DeltaGroup. Impl3 is its
        /// mirror for fields inside DeltaGroup, so under Custom exactly one of the two sets is
        /// visible, and under any other mode both are hidden.
        /// </summary>
        private bool Impl2(SettingItemRelationParameters parameters)
        {
            bool impl = false;
            try
            {
                bool enabled = !VolumeProfileUtils.DeltaGroup.Contains(Field) && ColoringMode == VolumeProfileColoringMode.Custom;
                impl = parameters.DependentItem.Visible != enabled;
                parameters.DependentItem.Visible = enabled;
                if (enabled)
                {
                    parameters.DependentItem.Update();
                }
            }
            catch
            {
            }
            return impl;
        }

        /// <summary>
        /// Mirror of Impl2 on the field test: Custom coloring and a DeltaGroup field.
        /// </summary>
        private bool Impl3(SettingItemRelationParameters parameters)
        {
            bool impl = false;
            try
            {
                bool enabled = VolumeProfileUtils.DeltaGroup.Contains(Field) && ColoringMode == VolumeProfileColoringMode.Custom;
                impl = parameters.DependentItem.Visible != enabled;
                parameters.DependentItem.Visible = enabled;
                if (enabled)
                {
                    parameters.DependentItem.Update();
                }
            }
            catch
            {
            }
            return impl;
        }

        /// <summary>
        /// Visible only under Custom coloring, whatever the field; this is the check behind
        /// srColoring.
        /// </summary>
        private bool Impl4(SettingItemRelationParameters parameters)
        {
            bool impl = false;
            try
            {
                bool enabled = ColoringMode == VolumeProfileColoringMode.Custom;
                impl = parameters.DependentItem.Visible != enabled;
                parameters.DependentItem.Visible = enabled;
                if (enabled)
                {
                    parameters.DependentItem.Update();
                }
            }
            catch
            {
            }
            return impl;
        }

        /// <summary>
        /// Apply localization for settings by volume type
        /// </summary>
        /// <param name="volumeType"></param>
        /// <returns></returns>
        public IList<SettingItem> GetLocalizedSettings(SymbolVolumeType volumeType)
        {
            // Starts from a fresh Settings list and adjusts items in it by name; items the Allow
            // flags left out are simply skipped by the type tests.
            var src = Settings;

            // A new relation with the same parents and Impl replaces the one the getter attached
            // to each of the three colour items.
            SettingItemRelation relCol = new(new Dictionary<string, IEnumerable<object>>
            {
                [StringsResources.COLORING_MODE] = null,
                [StringsResources.USER_DEFINED_DATA_TYPE] = null
            }, Impl);

            if (SettingItemExtensions.GetItemByName(src, StringsResources.USER_DEFINED_DATA_TYPE) is SettingItemSelectorLocalized itemField)
            {
                // Replaces the field choices with those for the given volume type, passing true
                // where the getter passes AllowBuySellVolumeField.
                itemField.Items = VolumeProfileUtils.GetLocalizedVAFieldTypes(volumeType, false, false, true, false);
            }

            if (SettingItemExtensions.GetItemByName(src, StringsResources.VOLUME_COLOR) is SettingItemColor itemVolumeColor)
            {
                itemVolumeColor.Relation = relCol;
                // The caption is the localized ColorDataType pattern filled with the localized
                // name of the Volume field for this volume type; the trade item below gets the
                // same treatment with Trades.
                itemVolumeColor.Text = string.Format(loc._("ColorDataType"), VolumeProfileUtils.GetLocalized(VolumeAnalysisField.Volume, volumeType));
            }
            if (SettingItemExtensions.GetItemByName(src, StringsResources.TRADE_COLOR) is SettingItemColor itemTradeColor)
            {
                itemTradeColor.Relation = relCol;
                itemTradeColor.Text = string.Format(loc._("ColorDataType"), VolumeProfileUtils.GetLocalized(VolumeAnalysisField.Trades, volumeType));
            }
            if (SettingItemExtensions.GetItemByName(src, StringsResources.DELTA_COLOR) is SettingItemPairColor itemDeltaColor)
            {
                itemDeltaColor.Relation = relCol;
            }

            return src;
        }

        /// <summary>
        /// Apply theme to settings
        /// </summary>
        public void OnThemeChanged()
        {
            // Resets the theme-dependent options to the selected theme, overwriting any
            // user-chosen POC, delta, volume, trade, value, value-area, grid, out-of-area, total
            // and border settings. Each assignment goes through a setter, which is what creates
            // the pens and brushes.
            POCTextColor = Color.Black;
            POCBackColor = Application.Instance.Themes.SelectedTheme.WarningColor;
            POCTextColor2 = Color.Black;
            POCBackColor2 = Application.Instance.Themes.SelectedTheme.SuccessColor;

            // FromArgb with 255 keeps the theme colour's RGB but forces full opacity.
            DeltaPositiveColor = Color.FromArgb(255, Application.Instance.Themes.SelectedTheme.SuccessColor);
            DeltaNegativeColor = Color.FromArgb(255, Application.Instance.Themes.SelectedTheme.DangerColor);
            TradeColor = Color.FromArgb(255, Application.Instance.Themes.SelectedTheme.WarningColor);
            VolumeColor = Color.FromArgb(255, Application.Instance.Themes.SelectedTheme.AccentColor);
            ValueFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            // Both value-area edges start as 1-pixel dashed lines in the accent colour.
            ValueAreaVAHLineOptions = new()
            {
                Width = 1,
                LineStyle = LineStyle.Dash,
                Color = Application.Instance.Themes.SelectedTheme.AccentColor,
                WithCheckBox = false
            };
            ValueAreaVALLineOptions = new()
            {
                Width = 1,
                LineStyle = LineStyle.Dash,
                Color = Application.Instance.Themes.SelectedTheme.AccentColor,
                WithCheckBox = false
            };
            GridColor = Application.Instance.Themes.SelectedTheme.DisabledTextColor;

            OutOfValueAreaCustomBackColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
            OutOfValueAreaCustomTextColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

            // Total colours are reset to Color.Empty, the value ApplySettings treats as no custom
            // colour; the UseCustom flags themselves are not touched here.
            TotalFontColor = Color.Empty;
            TotalPositiveFontColor = Color.Empty;
            TotalNegativeFontColor = Color.Empty;
            TotalBackColor = Color.Empty;
            TotalPositiveBackColor = Color.Empty;
            TotalNegativeBackColor = Color.Empty;
            // A new total font is created each time the theme changes.
            TotalFont = new("Arial", 10, FontStyle.Regular);

            // Border options are created with WithCheckBox true, while the VAH and VAL options
            // above use false.
            BorderLineOptions = new()
            {
                Color = Application.Instance.Themes.SelectedTheme.AccentTextColor,
                Width = 1,
                WithCheckBox = true
            };

            POCBorderLineOptions = new()
            {
                Color = Application.Instance.Themes.SelectedTheme.WarningColor,
                Width = 1,
                WithCheckBox = true
            };
            POCBorderLineOptions2 = new()
            {
                Color = Application.Instance.Themes.SelectedTheme.WarningColor,
                Width = 1,
                WithCheckBox = true
            };
            // CustomPen and CustomBrush start as empty-colour objects.
            CustomPen = new(Color.Empty);
            CustomBrush = new(Color.Empty);

            // The coloring manager refreshes its own theme colours after this class's colours have
            // been set.
            coloringManager?.OnThemeChanged();
        }
        /// <summary>
        /// Lot of binned rectangles
        /// </summary>
        internal IEnumerable<BinnedRectangle> GetBinnedRectangles() => coloringManager.GetBinnedRectangles();

        public void Dispose()
        {
            // Releases the misc settings passed to the constructor, the coloring manager created
            // there and both font managers.
            miscSettings?.Dispose();
            coloringManager?.Dispose();
            valueFontManager?.Dispose();
            maxValueFontManager?.Dispose();
        }
    }
}
